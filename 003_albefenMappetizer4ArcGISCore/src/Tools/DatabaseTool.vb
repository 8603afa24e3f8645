' Keeps, for each feature layer, the table join chosen for it, and uses those joins to write the
' web export's database files. All methods share one dictionary keyed by layer ID.
' AddTableRelationship or the per-layer DeSerialize fill it, and RemoveLayer and
' ResetTableRelationship empty it. The lookup properties, IsFieldAvailable and GetFieldList read
' from it. WriteAdditionalThings writes connection_data.php and then, for every layer in the
' dictionary, a legend JSON and a link-table XML template. Serialize and DeSerialize store the
' connection settings once per project and the join once per layer, so the per-layer ones must run
' with the matching layer.
Imports System.Text
Imports System.Xml
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports albefen.Mappetizer4ArcGIS.Core.Coretools
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Attributes
Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports ESRI.ArcGIS.Geodatabase

Namespace Tools
Public Class DatabaseTool
    Inherits BaseTool
    ''' <summary>
    ''' Set to True by AddTableRelationship when the added layer uses geometry access; RemoveLayer
    ''' and ResetTableRelationship leave it unchanged, so once True it stays True for this instance.
    ''' </summary>
    Friend ReadOnly Property UseGeometry() As Boolean
        Get
            Return _blnUseGeometrie
        End Get
    End Property
    Private _blnUseGeometrie As Boolean
    ''' <summary>
    ''' One TableRelationship per layer ID; whether a key is present is what the two IsActivated
    ''' properties report.
    ''' </summary>
    Private _lstLayerDatabaseSettings As New Dictionary(Of String, TableRelationship)
    Private _SQLiteSource As String
    Public Property SQLiteSource() As String
        Get
            Return _SQLiteSource
        End Get
        Set(ByVal value As String)
            _SQLiteSource = value
        End Set
    End Property

#Region "Defaults Properties"

    ''' <summary>
    ''' Returns False for Nothing or non-feature layers before the cast, so CType is only reached
    ''' for feature layers; a feature layer qualifies only if it offers at least one table join.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Default Public Overloads ReadOnly Property CanActivated(ByVal mvLayer As MVLayer) As Boolean
        Get
            If mvLayer Is Nothing OrElse mvLayer.LayerType <> LayerTypeEnum.LayerTypeFeature Then Return False
            Return CType(mvLayer, MVFeatureLayer).AvailableTableJoins.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Derived from the dictionary, so the setter does nothing; the tool counts as active while any
    ''' layer has a join.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public Overrides Property IsActivated() As Boolean
        Get
            Return _lstLayerDatabaseSettings.Count > 0
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' The getter reads layer.ID, so layer must not be Nothing; the setter does nothing, and a
    ''' layer is activated only through AddTableRelationship or DeSerialize.
    ''' </summary>
    Public Overloads Property IsActivated(ByVal layer As MVLayer) As Boolean
        Get
            Return _lstLayerDatabaseSettings.ContainsKey(layer.ID)
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    Private _DataSourceNamePrefix As String
    Public Property DataSourceNamePrefix() As String
        Get
            Return _DataSourceNamePrefix
        End Get
        Set(ByVal value As String)
            _DataSourceNamePrefix = value
        End Set
    End Property

    Private _DataSourceName As String
    Public Property DataSourceName() As String
        Get
            Return _DataSourceName
        End Get
        Set(ByVal value As String)
            _DataSourceName = value
        End Set
    End Property

    Private _UserName As String
    Public Property UserName() As String
        Get
            Return _UserName
        End Get
        Set(ByVal value As String)
            _UserName = value
        End Set
    End Property

    Private _Password As String
    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            _Password = value
        End Set
    End Property

    Private _Options As String
    Public Property Options() As String
        Get
            Return _Options
        End Get
        Set(ByVal value As String)
            _Options = value
        End Set
    End Property

    Private _BrowserUrl As String
    Public Property BrowserUrl() As String
        Get
            Return _BrowserUrl
        End Get
        Set(ByVal value As String)
            _BrowserUrl = value
        End Set
    End Property

    Private _DoDynamicLegendRendering As Boolean
    Public Property DoDynamicLegendRendering() As Boolean
        Get
            Return _DoDynamicLegendRendering
        End Get
        Set(ByVal value As Boolean)
            _DoDynamicLegendRendering = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Strings start empty so the Replace and IsNullOrEmpty calls during export and save never see
    ''' Nothing.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.UserName = String.Empty
        Me.Password = String.Empty
        Me.DataSourceName = String.Empty
        Me.DataSourceNamePrefix = String.Empty
        Me.Options = String.Empty
        Me.SQLiteSource = String.Empty
        Me.BrowserUrl = String.Empty
    End Sub
    ''' <summary>
    ''' The getter strips single quotes, so a stored 'roads' reads back as roads; the setter stores
    ''' the value as given and does nothing when the layer has no join.
    ''' </summary>
    Public Property TableName(ByVal mvLayer As MVLayer) As String
        Get
            Return If(_lstLayerDatabaseSettings.ContainsKey(mvLayer.ID), _lstLayerDatabaseSettings(mvLayer.ID).DatabaseTableName.Replace("'", String.Empty), String.Empty)
        End Get
        Set(ByVal value As String)
            If _lstLayerDatabaseSettings.ContainsKey(mvLayer.ID) Then _lstLayerDatabaseSettings(mvLayer.ID).DatabaseTableName = value
        End Set
    End Property

    ''' <summary>
    ''' Removes every "main." from the join name, so "main.parcels" becomes "parcels"; this is the
    ''' prefix in joined field names such as "parcels.OWNER".
    ''' </summary>
    Friend ReadOnly Property RelationshipPrefix(ByVal mvLayer As MVLayer) As String
        Get
            Dim ret As String = RelationshipName(mvLayer)
            If ret.Contains("main.") Then
                ret = ret.Replace("main.", String.Empty)
            End If
            Return ret
        End Get
    End Property

    Public ReadOnly Property RelationshipName(ByVal mvLayer As MVLayer) As String
        Get
            Return If(_lstLayerDatabaseSettings.ContainsKey(mvLayer.ID), _lstLayerDatabaseSettings(mvLayer.ID).Name, String.Empty)
        End Get
    End Property

    ''' <summary>
    ''' Tries "FieldPrefix.FieldOrigin" among the layer's fields first, then the bare FieldOrigin.
    ''' Failing both, it asks the ArcGIS feature class, whose FindField gives -1 when absent. A
    ''' layer without a join also gives -1.
    ''' </summary>
    Friend ReadOnly Property SourceFieldIndex(ByVal mvLayer As MVLayer) As Integer
        Get
            If _lstLayerDatabaseSettings.ContainsKey(mvLayer.ID) Then
                Dim mvFeatureLayer As MVFeatureLayer = CType(mvLayer, MVFeatureLayer)
                Dim fieldOrigin = _lstLayerDatabaseSettings(mvLayer.ID).FieldOrigin
                If Not String.IsNullOrEmpty(_lstLayerDatabaseSettings(mvLayer.ID).FieldPrefix) Then
                    fieldOrigin = _lstLayerDatabaseSettings(mvLayer.ID).FieldPrefix & "." & fieldOrigin
                End If
                Dim field As MVFieldInfo = mvFeatureLayer.GetField(fieldOrigin)
                If field Is Nothing Then
                    field = mvFeatureLayer.GetField(_lstLayerDatabaseSettings(mvLayer.ID).FieldOrigin)
                End If
                If field Is Nothing Then
                    Return CType(mvLayer.Layer, ESRI.ArcGIS.Carto.IFeatureLayer).FeatureClass.Fields.FindField(_lstLayerDatabaseSettings(mvLayer.ID).FieldOrigin)
                End If
                Return field.ID
            End If
            Return -1
        End Get
    End Property

    ''' <summary>
    ''' A Nothing layer gives an empty string instead of reaching mvLayer.ID.
    ''' </summary>
    Friend ReadOnly Property DestinationFieldName(ByVal mvLayer As MVLayer) As String
        Get
            If mvLayer Is Nothing Then Return String.Empty
            Return DestinationFieldName(mvLayer.ID)
        End Get
    End Property
    Friend ReadOnly Property DestinationFieldName(ByVal mvLayerID As String) As String
        Get
            Return If(_lstLayerDatabaseSettings.ContainsKey(mvLayerID), _lstLayerDatabaseSettings(mvLayerID).FieldDestination, String.Empty)
        End Get
    End Property

    ''' <summary>
    ''' The joined table as an ArcGIS class, or Nothing when the layer has no join; callers cast it
    ''' to ITable.
    ''' </summary>
    Friend ReadOnly Property DestinationTable(ByVal mvLayer As MVLayer) As ESRI.ArcGIS.Geodatabase.IClass
        Get
            Return If(_lstLayerDatabaseSettings.ContainsKey(mvLayer.ID), _lstLayerDatabaseSettings(mvLayer.ID).TableDestination, Nothing)
        End Get
    End Property

    Friend ReadOnly Property TableRelationship(ByVal mvLayer As MVLayer) As TableRelationship
        Get
            Return If(_lstLayerDatabaseSettings.ContainsKey(mvLayer.ID), _lstLayerDatabaseSettings(mvLayer.ID), Nothing)
        End Get
    End Property

    ''' <summary>
    ''' Only feature layers with at least one available join are accepted. Remove runs first because
    ''' Dictionary.Add throws on a duplicate key, so a second call replaces the layer's join.
    ''' </summary>
    Public Sub AddTableRelationship(ByVal mvLayer As MVLayer, ByVal destinationTable As String)
        If mvLayer Is Nothing OrElse mvLayer.LayerType <> LayerTypeEnum.LayerTypeFeature Then Exit Sub
        Dim tmpFl = CType(mvLayer, MVFeatureLayer)
        If tmpFl.AvailableTableJoins.Count <= 0 Then Exit Sub
        _lstLayerDatabaseSettings.Remove(mvLayer.ID)
        _lstLayerDatabaseSettings.Add(mvLayer.ID, tmpFl.GetTableJoin(destinationTable))
        If tmpFl.DatabaseAccess = DatabaseAccessEnum.DBAccessGeometry Then _blnUseGeometrie = True
    End Sub

    ''' <summary>
    ''' Besides dropping the join, this sets the layer's database access back to none.
    ''' </summary>
    Public Sub RemoveLayer(ByVal mvLayer As MVLayer)
        If mvLayer Is Nothing Then Return
        If _lstLayerDatabaseSettings.ContainsKey(mvLayer.ID) Then _lstLayerDatabaseSettings.Remove(mvLayer.ID)

        Dim tmpFl = CType(mvLayer, MVFeatureLayer)
        tmpFl.DatabaseAccess = DatabaseAccessEnum.DBAccessNone
    End Sub

    ''' <summary>
    ''' Clears every join, so IsActivated becomes False; the layers' DatabaseAccess values are not
    ''' touched here.
    ''' </summary>
    Friend Sub ResetTableRelationship()
        _lstLayerDatabaseSettings.Clear()
    End Sub

    ''' <summary>
    ''' Strips the join prefix before the lookup, so "parcels.OWNER" is looked up as "OWNER" in the
    ''' joined table; a layer without a join gives False.
    ''' </summary>
    Public Function IsFieldAvailable(ByVal mvLayer As MVLayer, ByVal fieldname As String) As Boolean
        If _lstLayerDatabaseSettings.ContainsKey(mvLayer.ID) Then
            fieldname = fieldname.Replace(String.Concat(Me.RelationshipPrefix(mvLayer), "."), String.Empty)
            Return (Me.DestinationTable(mvLayer).FindField(fieldname) <> -1)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' connection_data.php is written once per export folder; legend and template files follow per
    ''' joined layer.
    ''' </summary>
    Friend Sub WriteAdditionalThings(ByVal mvProject As MVProject)
        ' Write connection_data.php
        WriteConnectionDataPhp(mvProject)
        WriteLegendThings(mvProject.Layers)
    End Sub


    ''' <summary>
    ''' True as soon as one feature layer returned by the project asks for legend rendering.
    ''' </summary>
    Friend Function HasLegendRendering(ByVal mvProject As MVProject) As Boolean
        For Each objMVLayer In mvProject.Layers(LayerTypeEnum.LayerTypeFeature, True)
            If CType(objMVLayer, MVFeatureLayer).DatabaseAccessUseLegendRendering Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns Nothing when the joined table is not an ITable. Otherwise it reads the joined
    ''' table's fields and passes them to CombineFieldLists together with a copy of the layer's
    ''' fields and the join prefix, then returns that joined-table list.
    ''' </summary>
    Friend Function GetFieldList(ByVal featureLayer As MVFeatureLayer) As List(Of MVFieldInfo)
        Dim joinTable = TryCast(Me.DestinationTable(featureLayer), ITable)
        If joinTable Is Nothing Then Return Nothing

        Dim prefix = Me.RelationshipPrefix(featureLayer)

        'Aus Linkstable
        Dim joinFieldList = XMLExport.GetFieldList(joinTable)

        'Lese Feldliste
        XMLExport.CombineFieldLists(New List(Of MVFieldInfo)(featureLayer.Fields), joinFieldList, prefix)

        Return joinFieldList
    End Function

    ''' <summary>
    ''' Group layers are walked recursively; only leaf layers that have a join get a legend JSON and
    ''' a template.
    ''' </summary>
    Private Sub WriteLegendThings(ByVal lstLayers As Collections.ObjectModel.ReadOnlyCollection(Of MVLayer))
        For Each objMVLayer In lstLayers
            If objMVLayer.LayerType = LayerTypeEnum.LayerTypeGroup Then
                WriteLegendThings(CType(objMVLayer, MVGroupLayer).SubLayers)
            Else
                If _lstLayerDatabaseSettings.ContainsKey(objMVLayer.ID) Then
                    'Write Legend Symbol as Json
                    WriteSymbolAsJson(TryCast(objMVLayer, MVFeatureLayer))
                    'nucleusTemplate
                    WriteLinkTableNucleus(objMVLayer)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' An existing connection_data.php is left as it is, so values edited there survive later
    ''' exports.
    ''' </summary>
    Private Sub WriteConnectionDataPhp(ByVal objMVProject As MVProject)
        Dim strFile As String = System.IO.Path.Combine(objMVProject.ExportPath, "connection_data.php")

        If IO.File.Exists(strFile) Then Exit Sub

        Using objTextStream = New System.IO.StreamWriter(strFile, False, IOHelpers.GetEncoding(EncodingEnum.EncodingUTF8WithoutBOM))
            Try
                'now write the file first top
                objTextStream.WriteLine("<?php")
                objTextStream.WriteLine("/* Please change values */")
                Dim strSource As New StringBuilder
                ' Backslashes become forward slashes: prefix "sqlite:" and name
                ' "C:\data\db.sqlite" give "sqlite:C:/data/db.sqlite" as the first PDO argument.
                strSource.Append(String.Concat("""", Me.DataSourceNamePrefix, Me.DataSourceName.Replace("\", "/"), """"))

                ' User and password lines are written only when a user name is set, and then both
                ' are passed to PDO.
                If Not String.IsNullOrEmpty(Me.UserName) Then
                    objTextStream.WriteLine(String.Concat("$db_user = """, Me.UserName, """;           // User"))
                    objTextStream.WriteLine(String.Concat("$db_pwd = """, Me.Password, """;                // Password"))

                    strSource.Append(",$db_user,$db_pwd")
                End If

                'Is options not empty, Options ha to be added to the connectionstring
                If Not String.IsNullOrEmpty(Me.Options) Then
                    ' Options goes into the PHP source unquoted, so it must already be a valid PHP
                    ' expression.
                    objTextStream.WriteLine(String.Concat("$options = ", Me.Options, ";"))
                    strSource.Append(",$options")
                End If
                objTextStream.WriteLine("try {")
                objTextStream.WriteLine(String.Concat(vbTab, "$conn = new PDO(", strSource.ToString, ");"))
                ' The comparison ignores case, so "MySQL:" also gets the UTF-8 names statement.
                If Me.DataSourceNamePrefix.ToLower = "mysql:" Then objTextStream.WriteLine(vbTab & "$conn->exec(""set names utf8"");")
                objTextStream.WriteLine("}")
                objTextStream.WriteLine("catch(PDOException $e) {")
                objTextStream.WriteLine("    echo $e->getMessage();")
                objTextStream.WriteLine("}")
                objTextStream.WriteLine(String.Empty)

                ' The PHP variables hold interface texts looked up in the project language.
                objTextStream.WriteLine("//ZoomToObj")
                objTextStream.WriteLine(String.Concat("$txt_ZoomToObj = """, StringHelpers.GetLanguageText(objMVProject.Language, "IndexFile/ZoomToObj"), """;"))
                objTextStream.WriteLine(String.Concat("$txt_ClearSelection = """, StringHelpers.GetLanguageText(objMVProject.Language, "QueryBuilderResult/ClearSelection"), """;"))
                objTextStream.WriteLine(String.Empty)
                objTextStream.WriteLine("// AttributeTable")
                objTextStream.WriteLine(String.Concat("$txt_AttributeTable = """, StringHelpers.GetLanguageText(objMVProject.Language, "AttributeTable/Title"), """;"))
                objTextStream.WriteLine(String.Concat("$txt_AttributesOf = """, StringHelpers.GetLanguageText(objMVProject.Language, "AttributeTable/AttributesOf"), """;"))
                objTextStream.WriteLine(String.Concat("$txt_TableHelp = """, StringHelpers.GetLanguageText(objMVProject.Language, "AttributeTable/TableHelp"), """;"))
                objTextStream.WriteLine(String.Concat("$txt_SortDescending = """, StringHelpers.GetLanguageText(objMVProject.Language, "AttributeTable/SortDescending"), """;"))
                objTextStream.WriteLine(String.Concat("$txt_SortAscending = """, StringHelpers.GetLanguageText(objMVProject.Language, "AttributeTable/SortAscending"), """;"))
                objTextStream.WriteLine(String.Concat("$txt_Records = """, StringHelpers.GetLanguageText(objMVProject.Language, "AttributeTable/Records"), """;"))
                objTextStream.WriteLine(String.Concat("$txt_No = """, StringHelpers.GetLanguageText(objMVProject.Language, "AttributeTable/No"), """;"))
                objTextStream.WriteLine("?>")
            Catch ex As Exception
                ' A partial file is removed, so that the next export writes it again.
                objTextStream.Close()
                IO.File.Delete(strFile)
                Logging.TraceFunctions.TraceInformation("Error in DatabaseTool.WriteConnectionDataPhp: " & ex.Message)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Writes "&lt;layer ID&gt;link.xml" into the embfiles folder: a template table with
    ''' placeholder title and one placeholder field f0. Its element ids are the layer ID prefixed
    ''' with tab, tit and fie, and it points to styletable.xsl.
    ''' </summary>
    Private Sub WriteLinkTableNucleus(ByVal objMVLayer As MVLayer)
        Dim strFile As String = System.IO.Path.Combine(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathEmbfiles), objMVLayer.ID & "link.xml")
        Dim settings As New XmlWriterSettings()
        settings.Indent = True

        Dim objXmlWriter As XmlWriter = XmlWriter.Create(strFile, settings)
        objXmlWriter.WriteProcessingInstruction("xml-stylesheet", "type=""text/xsl"" href=""styletable.xsl""")

        objXmlWriter.WriteStartElement("table")
        objXmlWriter.WriteAttributeString("id", "tab" & objMVLayer.ID)
        ' Declares the dt prefix for the Microsoft datatypes namespace on the table element.
        objXmlWriter.WriteAttributeString("xmlns", "dt", Nothing, "urn:schemas-microsoft-com:datatypes")
        objXmlWriter.WriteStartElement("title")
        objXmlWriter.WriteAttributeString("id", "tit" & objMVLayer.ID)
        objXmlWriter.WriteString("TITLE")
        ' The With block ends title, then opens fs with f0 inside; the two WriteEndElement calls
        ' that follow close f0 and fs, and the one after the block closes table.
        With objXmlWriter
            .WriteEndElement()
            .WriteStartElement("fs")
            .WriteAttributeString("id", "fie" & objMVLayer.ID)
            objXmlWriter.WriteStartElement("f0")
            .WriteAttributeString("datatype", "TEXT / NUMBER")
            .WriteAttributeString("fname", "NAME")
            objXmlWriter.WriteString("ALIASNAME")
            objXmlWriter.WriteEndElement()
            .WriteEndElement()
        End With
        objXmlWriter.WriteEndElement()
        objXmlWriter.Flush()
        objXmlWriter.Close()
        objXmlWriter = Nothing
    End Sub

    ''' <summary>
    ''' Leaves when the layer is Nothing, uses neither map-rendering nor geometry access, shows
    ''' shared geometry as a combobox, grouped combobox or slider, or has no ITable join.
    ''' </summary>
    Private Sub WriteSymbolAsJson(ByVal objMVFeatureLayer As MVFeatureLayer)
        If objMVFeatureLayer Is Nothing OrElse _
            Not (objMVFeatureLayer.DatabaseAccess = DatabaseAccessEnum.DBAccessMapRendering Or _
            objMVFeatureLayer.DatabaseAccess = DatabaseAccessEnum.DBAccessGeometry) OrElse _
            (objMVFeatureLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomAsCombobox Or _
            objMVFeatureLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomGroupCombobox Or _
            objMVFeatureLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider) _
            OrElse Not TypeOf Me.DestinationTable(objMVFeatureLayer) Is ITable Then Exit Sub

        ' Write Id 
        Dim fieldName As String = String.Empty
        ' The legend field name loses its join prefix, so "parcels.LANDUSE" becomes "LANDUSE"
        ' before it is matched in the combined field list.
        Dim field = objMVFeatureLayer.GetField(objMVFeatureLayer.LegendFieldIndex)
        Dim relationPrefix = RelationshipPrefix(objMVFeatureLayer)
        If Not field Is Nothing Then fieldName = field.Name.Replace(String.Concat(relationPrefix, "."), String.Empty)
        ' "f-1" is passed on when the layer has no legend field.
        Dim strFieldNumber = "f-1"
        If Not String.IsNullOrEmpty(fieldName) Then strFieldNumber = XMLExport.GetXmlFieldNumber(GetFieldList(objMVFeatureLayer), fieldName)
        objMVFeatureLayer.Legend.WriteSymbolsAsJson(strFieldNumber, False)
    End Sub

    ''' <summary>
    ''' Does nothing when the project XML has no DatabaseTool element.
    ''' </summary>
    Friend Sub DeSerialize(ByVal rootEle As XElement)
        Dim eleTableRelations As XElement = rootEle.Element("DatabaseTool")
        If Not eleTableRelations Is Nothing Then
            IOHelpers.DoDeSerialize(Me, eleTableRelations)
        End If
    End Sub

    ''' <summary>
    ''' TableDestination holds the join name written by Serialize and is used to find the join
    ''' again. The table name first defaults to that name, then takes the TableName element if
    ''' present. Any exception is swallowed, so a missing TableDestination leaves the layer without
    ''' a join.
    ''' </summary>
    Friend Sub DeSerialize(ByVal rootEle As XElement, ByVal layer As MVLayer)
        Dim eleTableRelations As XElement = rootEle.Element("DatabaseTool")
        If Not eleTableRelations Is Nothing Then
            Dim objMVFeatureLayer = TryCast(layer, MVFeatureLayer)
            If Not objMVFeatureLayer Is Nothing Then
                Try
                    Dim strDestinationTable = eleTableRelations.Element("TableDestination").Value.ToString
                    Dim relationship = objMVFeatureLayer.GetTableJoin(strDestinationTable)
                    If Not relationship Is Nothing Then
                        If _lstLayerDatabaseSettings.ContainsKey(layer.ID) Then _lstLayerDatabaseSettings.Remove(layer.ID)
                        _lstLayerDatabaseSettings.Add(layer.ID, relationship)
                        TableName(layer) = strDestinationTable
                    End If

                    Dim eleTableName = eleTableRelations.Element("TableName")
                    If Not eleTableName Is Nothing Then
                        TableName(layer) = eleTableName.Value.ToString
                    End If
                Catch
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' The DatabaseTool element is always written, but it is empty while no data source name is
    ''' set.
    ''' </summary>
    Friend Sub Serialize(ByVal xmlWriter As System.Xml.XmlWriter)
        xmlWriter.WriteStartElement("DatabaseTool")
        With xmlWriter
            If Not String.IsNullOrEmpty(Me.DataSourceName) Then
                IOHelpers.DoSerialize(Me, xmlWriter)
            End If
            .WriteEndElement()
        End With
        xmlWriter.Flush()
    End Sub

    ''' <summary>
    ''' Writes the layer's join only when a data source name is set, storing the raw table name with
    ''' any quotes that the TableName getter would strip.
    ''' </summary>
    Friend Sub Serialize(ByVal xmlWriter As System.Xml.XmlWriter, ByVal layer As MVLayer)
        With xmlWriter
            .WriteStartElement("DatabaseTool")
            If Not String.IsNullOrEmpty(Me.DataSourceName) AndAlso _lstLayerDatabaseSettings.ContainsKey(layer.ID) Then
                .WriteElementString("TableDestination", _lstLayerDatabaseSettings(layer.ID).Name)
                .WriteElementString("TableName", _lstLayerDatabaseSettings(layer.ID).DatabaseTableName)
            End If
            .WriteEndElement()
        End With
        xmlWriter.Flush()
    End Sub

End Class
End Namespace

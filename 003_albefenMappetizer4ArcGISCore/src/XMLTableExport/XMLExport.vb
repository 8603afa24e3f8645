Imports System.Globalization
Imports System.IO
Imports System.Xml
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports albefen.Mappetizer4ArcGIS.Core.Coretools
Imports albefen.Mappetizer4ArcGIS.Core.Datagraphs
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports albefen.Mappetizer4ArcGIS.Core.Logging
Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports albefen.Mappetizer4ArcGIS.Core.XMLTableExport

Namespace Attributes
    ''' <summary>
    ''' Writes the attribute table of a feature layer to embfiles/&lt;layer ID&gt;.xml, which the page
    ''' reads for identify, tables, queries and graphs. Its layout follows the link table of the
    ''' database tool: table (id tab&lt;ID&gt;) with title, fs (field fN: datatype, fname, alias as
    ''' text), gs (the layer's graphs) and rs, one r per feature (id rec&lt;record ID&gt;, as in the
    ''' map's element ids "&lt;ID&gt;rec&lt;record ID&gt;"), holding the values as fN. Column N is
    ''' the position in the layer's field list, see GetXmlFieldNumber.
    ''' </summary>
    Friend Class XMLExport
        Private ReadOnly _objProject As MVProject
        Private _objLayer As MVFeatureLayer
        Private _lstFields As List(Of MVFieldInfo)
        Private _objSubtypes As ISubtypes
        Private _objWriter As XmlWriter
        Private _intCount As Integer

        Friend Sub New(ByVal project As MVProject)
            _objProject = project
        End Sub

        ''' <summary>
        ''' Starts the table. With closeTable the features of the filter (Nothing: all) are written
        ''' and the table is closed; otherwise the rows come from ExportRow and ExportTable(WriteStop)
        ''' closes it.
        ''' </summary>
        Friend Sub Save(ByVal layer As MVFeatureLayer, ByVal spatialFilter As ISpatialFilter, ByVal closeTable As Boolean)
            _objLayer = layer
            ' Kept only for zoom to object, the columns are the zoom fields ("f0" on), as ZoomToTool reads them.
            _lstFields = If(layer.NeedXmlTable(True) Or Not layer.DoZoomToObject, New List(Of MVFieldInfo)(layer.Fields), layer.ZoomtoFieldIndex.ConvertAll(Function(id) layer.GetField(id)))
            _objSubtypes = TryCast(CType(layer.Layer, IFeatureLayer).FeatureClass, ISubtypes)
            _intCount = -1
            SaveLayerDescription(layer)
            ExportTable(WriteStartStop.WriteStart)
            If Not closeTable Then Return
            Dim objCursor As IFeatureCursor = layer.GetFeatureCursor(spatialFilter)
            Dim objFeature As IFeature = objCursor.NextFeature
            While objFeature IsNot Nothing
                Dim objShape As IGeometry = objFeature.ShapeCopy
                ' Empty geometries are left out, as in the map, so the running record count agrees.
                If objShape IsNot Nothing AndAlso Not objShape.IsEmpty Then
                    objShape.Project(_objProject.SpatialReference)
                    ExportRow(objFeature, objShape.Envelope, Nothing)
                End If
                objFeature = objCursor.NextFeature
            End While
            ExportTable(WriteStartStop.WriteStop)
        End Sub

        ''' <summary>
        ''' Attribute t holds the tiles of the feature where the layer needs them; attribute e the
        ''' shifted envelope "xmin,xmax,ymax,ymin" for zoom to object and clustering.
        ''' </summary>
        Friend Sub ExportRow(ByVal feature As IFeature, ByVal envelope As IEnvelope, ByVal tileNumbers As List(Of String))
            If _objWriter Is Nothing Then Return
            _intCount += 1
            _objWriter.WriteStartElement("r")
            _objWriter.WriteAttributeString("id", "rec" & GetRecordID(feature))
            If tileNumbers IsNot Nothing AndAlso tileNumbers.Count > 0 AndAlso _objLayer.NeedsTilesInXMLTable Then
                _objWriter.WriteAttributeString("t", String.Join(",", tileNumbers))
            End If
            If envelope IsNot Nothing AndAlso (_objLayer.DoZoomToObject Or _objLayer.PointClusterSettings.IsActivated) Then
                With _objProject
                    _objWriter.WriteAttributeString("e", String.Join(",",
                        MVParser.ShiftXPoint(.MapOffset.Width, .Precision, envelope.XMin).ToXmlString,
                        MVParser.ShiftXPoint(.MapOffset.Width, .Precision, envelope.XMax).ToXmlString,
                        MVParser.ShiftyPoint(.MapOffset.Height, .Precision, envelope.YMax).ToXmlString,
                        MVParser.ShiftyPoint(.MapOffset.Height, .Precision, envelope.YMin).ToXmlString))
                End With
            End If
            For intIndex As Integer = 0 To _lstFields.Count - 1
                _objWriter.WriteElementString("f" & intIndex.ToString, GetValue(feature, _lstFields(intIndex)).RemoveInvalidXmlChars)
            Next
            _objWriter.WriteEndElement()
        End Sub

        ''' <summary>
        ''' WriteStart opens the file and writes the head, WriteStop closes rows and file,
        ''' WriteEmpty writes a table without rows.
        ''' </summary>
        Friend Sub ExportTable(ByVal startStop As WriteStartStop)
            If startStop <> WriteStartStop.WriteStop Then
                Dim objSettings As New XmlWriterSettings With {.Indent = False, .Encoding = New Text.UTF8Encoding(False)}
                _objWriter = XmlWriter.Create(Path.Combine(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathEmbfiles), _objLayer.ID & ".xml"), objSettings)
                With _objWriter
                    .WriteStartDocument()
                    .WriteProcessingInstruction("xml-stylesheet", "type=""text/xsl"" href=""styletable.xsl""")
                    .WriteStartElement("table")
                    .WriteAttributeString("id", "tab" & _objLayer.ID)
                    .WriteAttributeString("xmlns", "dt", Nothing, "urn:schemas-microsoft-com:datatypes")
                    .WriteStartElement("title")
                    .WriteAttributeString("id", "tit" & _objLayer.ID)
                    .WriteString(_objLayer.Name)
                    .WriteEndElement()
                    .WriteStartElement("fs")
                    .WriteAttributeString("id", "fie" & _objLayer.ID)
                    For intIndex As Integer = 0 To _lstFields.Count - 1
                        .WriteStartElement("f" & intIndex.ToString)
                        .WriteAttributeString("datatype", If(IsNumber(_lstFields(intIndex)), "NUMBER", "TEXT"))
                        .WriteAttributeString("fname", _lstFields(intIndex).Name)
                        If Not _lstFields(intIndex).IsVisible Then .WriteAttributeString("visible", "false")
                        .WriteString(_lstFields(intIndex).AliasName)
                        .WriteEndElement()
                    Next
                    .WriteEndElement()
                    WriteGraphs()
                    .WriteStartElement("rs")
                End With
            End If
            If startStop <> WriteStartStop.WriteStart AndAlso _objWriter IsNot Nothing Then
                _objWriter.WriteEndDocument()
                _objWriter.Close()
                _objWriter = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Writes a non-empty layer description to embfiles/&lt;layer ID&gt;desc.html, the text
        ''' behind the legend's info button, and marks the project as having descriptions.
        ''' </summary>
        Friend Shared Sub SaveLayerDescription(ByVal layer As MVLayer)
            Dim strDescription As String = layer.Description
            If String.IsNullOrEmpty(strDescription) Then Return
            Dim strFile As String = Path.Combine(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathEmbfiles), layer.ID & "desc.html")
            File.WriteAllText(strFile, System.Net.WebUtility.HtmlEncode(strDescription).Replace(vbCrLf, "<br>").Replace(vbLf, "<br>"), New Text.UTF8Encoding(False))
            ProjectFactory.GetProject.HasDescriptions = True
        End Sub

        ''' <summary>
        ''' The column key "fN" of the field with layer field index fieldID, or "f-1".
        ''' </summary>
        Friend Shared Function GetXmlFieldNumber(ByVal fields As IList(Of MVFieldInfo), ByVal fieldID As Integer) As String
            If fields IsNot Nothing Then
                For intIndex As Integer = 0 To fields.Count - 1
                    If fields(intIndex).ID = fieldID Then Return "f" & intIndex.ToString
                Next
            End If
            TraceFunctions.TraceGetXmlFieldNumber(fields, fieldID)
            Return "f-1"
        End Function

        ''' <summary>
        ''' As above, by field name, ignoring case.
        ''' </summary>
        Friend Shared Function GetXmlFieldNumber(ByVal fields As IList(Of MVFieldInfo), ByVal fieldName As String) As String
            If fields IsNot Nothing Then
                For intIndex As Integer = 0 To fields.Count - 1
                    If String.Equals(fields(intIndex).Name, fieldName, StringComparison.OrdinalIgnoreCase) Then Return "f" & intIndex.ToString
                Next
            End If
            Return "f-1"
        End Function

        ''' <summary>
        ''' The fields of a table in table order, without geometry and blob fields; ID is the
        ''' table's field index.
        ''' </summary>
        Friend Shared Function GetFieldList(ByVal table As ITable) As List(Of MVFieldInfo)
            Dim lstFields As New List(Of MVFieldInfo)
            For intIndex As Integer = 0 To table.Fields.FieldCount - 1
                Dim objField As IField = table.Fields.Field(intIndex)
                If objField.Type = esriFieldType.esriFieldTypeGeometry Or objField.Type = esriFieldType.esriFieldTypeBlob Then Continue For
                Dim objInfo As New MVFieldInfo With {.ID = intIndex, .Name = objField.Name, .AliasName = objField.AliasName, .Length = objField.Length}
                objInfo.SetValueType(objField.Type, Nothing)
                lstFields.Add(objInfo)
            Next
            Return lstFields
        End Function

        ''' <summary>
        ''' Gives each field of the joined table the ID, alias and visibility of the layer field
        ''' "prefix.name"; a table field without such a layer field gets ID -1.
        ''' </summary>
        Friend Shared Sub CombineFieldLists(ByVal layerFields As List(Of MVFieldInfo), ByVal joinFields As List(Of MVFieldInfo), ByVal prefix As String)
            For Each objJoinField As MVFieldInfo In joinFields
                Dim strName As String = prefix & "." & objJoinField.Name
                Dim objLayerField As MVFieldInfo = layerFields.Find(Function(l) String.Equals(l.Name, strName, StringComparison.OrdinalIgnoreCase))
                If objLayerField Is Nothing Then
                    objJoinField.ID = -1
                Else
                    objJoinField.ID = objLayerField.ID
                    objJoinField.AliasName = objLayerField.AliasName
                    objJoinField.IsVisible = objLayerField.IsVisible
                End If
            Next
        End Sub

        ''' <summary>
        ''' The same record ID as the map element: the database source field, the OID, the value of
        ''' the OID field index, or the running count.
        ''' </summary>
        Private Function GetRecordID(ByVal feature As IFeature) As String
            If _objLayer.DatabaseAccess <> DatabaseAccessEnum.DBAccessNone Then
                Dim intKey As Integer = _objProject.DatabaseSettings.SourceFieldIndex(_objLayer)
                If intKey <> -1 Then Return Convert.ToString(feature.Value(intKey), CultureInfo.InvariantCulture)
            End If
            If _objLayer.OidFieldIndex = -1 And feature.HasOID Then Return feature.OID.ToString
            If _objLayer.OidFieldIndex <> -1 Then Return Convert.ToString(feature.Value(_objLayer.OidFieldIndex), CultureInfo.InvariantCulture)
            Return _intCount.ToString
        End Function

        ''' <summary>
        ''' Coded values and subtype codes are replaced by their names; doubles use the field's
        ''' format string. All numbers are written with a point.
        ''' </summary>
        Private Function GetValue(ByVal feature As IFeature, ByVal field As MVFieldInfo) As String
            ' A combination field (parcel number "%4%/%5%") joins the values of the fields it names.
            If Not String.IsNullOrEmpty(field.CombinationValueString) Then Return Text.RegularExpressions.Regex.Replace(field.CombinationValueString, "%(\d+)%", Function(m) Convert.ToString(feature.Value(CInt(m.Groups(1).Value)), CultureInfo.InvariantCulture))
            Dim objValue As Object = feature.Value(field.ID)
            If objValue Is Nothing OrElse IsDBNull(objValue) Then Return String.Empty
            If field.IsDomain Then objValue = AOHelpers.GetDomainValue(feature.Fields.Field(field.ID), objValue)
            If field.IsSubtype AndAlso _objSubtypes IsNot Nothing Then objValue = _objSubtypes.SubtypeName(CInt(objValue))
            If field.ValueType = FieldValueTypeEnum.ValueTypeDouble AndAlso TypeOf objValue IsNot String Then
                Return CDbl(objValue).ToString(field.FormatString, CultureInfo.InvariantCulture)
            End If
            Return Convert.ToString(objValue, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function IsNumber(ByVal field As MVFieldInfo) As Boolean
            Return field.ValueType = FieldValueTypeEnum.ValueTypeDouble Or field.ValueType = FieldValueTypeEnum.ValueTypeInteger Or field.ValueType = FieldValueTypeEnum.ValueTypeLong
        End Function

        ''' <summary>
        ''' One g per active graph of the layer (id gN, as the page's graph list uses), with one s
        ''' per series: its columns and its symbology as attributes.
        ''' </summary>
        Private Sub WriteGraphs()
            If Not _objLayer.IsPartOfDatagraph Then Return
            _objWriter.WriteStartElement("gs")
            For intGraph As Integer = 0 To _objLayer.Datagraphs.Count - 1
                Dim objGraph As MVGraph = _objLayer.Datagraphs(intGraph)
                _objWriter.WriteStartElement("g")
                _objWriter.WriteAttributeString("id", "g" & intGraph.ToString)
                _objWriter.WriteAttributeString("name", objGraph.Name)
                _objWriter.WriteAttributeString("hilight", objGraph.DoLayerHilight.ToString.ToLower)
                _objWriter.WriteAttributeString("selection", objGraph.UseSelection.ToString.ToLower)
                For intSeries As Integer = 0 To objGraph.Count - 1
                    Dim objSeries As MVGraphSeries = objGraph.Item(intSeries)
                    _objWriter.WriteStartElement("s")
                    _objWriter.WriteAttributeString("type", objSeries.GraphType.ToString)
                    _objWriter.WriteAttributeString("label", GetXmlFieldNumber(_lstFields, objSeries.LabelFieldIndex))
                    _objWriter.WriteAttributeString("value", GetXmlFieldNumber(_lstFields, objSeries.ValueFieldIndex))
                    _objWriter.WriteAttributeString("color", objSeries.GetColor(-1))
                    For Each objEntry As DictionaryEntry In objSeries.GetSymbology()
                        _objWriter.WriteAttributeString(objEntry.Key.ToString, objEntry.Value.ToString)
                    Next
                    _objWriter.WriteEndElement()
                Next
                _objWriter.WriteEndElement()
            Next
            _objWriter.WriteEndElement()
        End Sub
    End Class
End Namespace

' Sets up a parcel search on one feature layer and exports it for a web map as dependent dropdowns
' in HTML, a JSON value file and a JavaScript settings block. SetSearchLayer chooses the layer and
' detects the city, district, name, numerator and denominator fields from their aliases.
' DeSerialize can instead restore the layer by name or ID, and then drops any stored field index
' the layer no longer has. CheckParcelNumberField has to run before Save and GetJSSettings,
' because both read the parcel-number index that it sets. A field index of -1 means the field is
' not set.
Imports System.IO
Imports albefen.Mappetizer4ArcGIS.Core.Attributes
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Xml.Linq

Namespace Tools
Public Class ParcelSearchTool
    Inherits BaseTool

#Region "Properties"

    ''' <summary>
    ''' Holds the ID of the search layer. Empty means no layer, and then IsActivated is False.
    ''' </summary>
    Private _strSearchLayerID As String = String.Empty
    ''' <summary>
    ''' Holds the index of the field that the parcel-number dropdown lists. CheckParcelNumberField
    ''' sets it to either the added combination field or the numerator, and it stays -1 until that
    ''' call.
    ''' </summary>
    Private _intParcelNumberFieldIndex As Int32 = -1
    Private _ParcelCityFieldIndex As Integer
    Private _ParcelDistrictFieldIndex As Integer
    Private _ParcelNameFieldIndex As Integer
    Private _ParcelNumeratorFieldIndex As Integer
    Private _ParcelDemoniatorFieldIndex As Integer
    Private _ShowAttributes As Boolean
    Private _HighlightResults As Boolean

    ''' <summary>
    ''' Every field index starts at -1, the "not set" value that Save, GetJSSettings and IsActivated
    ''' test for.
    ''' </summary>
    Public Sub New()
        Me.ParcelCityFieldIndex = -1
        Me.ParcelDistrictFieldIndex = -1
        Me.ParcelNameFieldIndex = -1
        Me.ParcelNumeratorFieldIndex = -1
        Me.ParcelDemoniatorFieldIndex = -1
        Me.HighlightResults = True
        Me.ShowAttributes = False
    End Sub

    Public ReadOnly Property SearchLayerID() As String
        Get
            Return Me._strSearchLayerID
        End Get
    End Property

    Public Property ParcelCityFieldIndex() As Integer
        Get
            Return Me._ParcelCityFieldIndex
        End Get
        Set(ByVal value As Integer)
            Me._ParcelCityFieldIndex = value
        End Set
    End Property

    Public Property ParcelDistrictFieldIndex() As Integer
        Get
            Return Me._ParcelDistrictFieldIndex
        End Get
        Set(ByVal value As Integer)
            Me._ParcelDistrictFieldIndex = value
        End Set
    End Property

    Public Property ParcelNameFieldIndex() As Integer
        Get
            Return Me._ParcelNameFieldIndex
        End Get
        Set(ByVal value As Integer)
            Me._ParcelNameFieldIndex = value
        End Set
    End Property

    Public Property ParcelNumeratorFieldIndex() As Integer
        Get
            Return Me._ParcelNumeratorFieldIndex
        End Get
        Set(ByVal value As Integer)
            Me._ParcelNumeratorFieldIndex = value
        End Set
    End Property

    Public Property ParcelDemoniatorFieldIndex() As Integer
        Get
            Return Me._ParcelDemoniatorFieldIndex
        End Get
        Set(ByVal value As Integer)
            Me._ParcelDemoniatorFieldIndex = value
        End Set
    End Property

    Public Property ShowAttributes As Boolean
        Get
            Return _ShowAttributes
        End Get
        Set(value As Boolean)
            _ShowAttributes = value
        End Set
    End Property

    Public Property HighlightResults As Boolean
        Get
            Return _HighlightResults
        End Get
        Set(value As Boolean)
            _HighlightResults = value
        End Set
    End Property
#End Region 'Properties

#Region "Public functions"


    Public Overrides Property IsActivated() As Boolean
        Get
            ' The tool counts as active only when it has a search layer and a numerator field. The
            ' setter discards any value given to it, so activation cannot be forced.
            If Not String.IsNullOrEmpty(SearchLayerID) And ParcelNumeratorFieldIndex <> -1 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property

    Friend Sub CheckParcelNumberField(ByVal exportProject As MVProject)
        ' Defaults to the numerator. If the layer or either field is missing, the parcel-number
        ' dropdown then lists the numerator values alone.
        Me._intParcelNumberFieldIndex = Me.ParcelNumeratorFieldIndex
        Dim tempLayer As MVFeatureLayer = TryCast(exportProject.GetLayerById(Me._strSearchLayerID), MVFeatureLayer)
        If Not tempLayer Is Nothing Then
            If tempLayer.GetField(ParcelNumeratorFieldIndex) Is Nothing Then
                Exit Sub
            End If

            If tempLayer.GetField(ParcelDemoniatorFieldIndex) Is Nothing Then
                Exit Sub
            End If

            Dim newField As New MVFieldInfo
            newField.AliasName = StringHelpers.GetLanguageText(exportProject.Language, "ParcelSearch/ParcelNo")
            newField.Name = "_Pno"
            ' The template puts a slash between the numerator and denominator field IDs and wraps
            ' each ID in %.
            newField.CombinationValueString = "%" & tempLayer.GetField(ParcelNumeratorFieldIndex).ID & "%/%" & tempLayer.GetField(ParcelDemoniatorFieldIndex).ID & "%"
            newField.SetValueType(FieldValueTypeEnum.ValueTypeString)
            ' Later export steps reach the new field through the index that AddCombinationField
            ' returns.
            Me._intParcelNumberFieldIndex = tempLayer.AddCombinationField(newField)
        End If
    End Sub

    Friend Sub Save(ByVal objWrite As System.IO.StreamWriter, ByVal exportProject As MVProject)
        Dim tempLayer As MVFeatureLayer = TryCast(exportProject.GetLayerById(Me.SearchLayerID), MVFeatureLayer)
        If tempLayer Is Nothing Then
            Exit Sub
        End If

        ' Only the first configured dropdown is bound to the data store. Every later dropdown is
        ' written disabled instead.
        Dim blnFirst As Boolean = True
        Dim strCurrentStore As String = Me.SearchLayerID & "Parcel_Store"
        Dim strNotFirstFilter As String = ",store: " & strCurrentStore
        Dim strOnChangeFunction As String = "function() { mv_selectDependent(this,0); }"

        Dim strLabels() As String = {StringHelpers.GetLanguageText(exportProject.Language, "ParcelSearch/ParcelCity"), StringHelpers.GetLanguageText(exportProject.Language, "ParcelSearch/ParcelDistrict"), StringHelpers.GetLanguageText(exportProject.Language, "ParcelSearch/ParcelName"), StringHelpers.GetLanguageText(exportProject.Language, "ParcelSearch/ParcelNo")}
        Dim labelCount As Integer = -1
        Dim intAlias As Integer = -1
        Dim strClearText As String = StringHelpers.GetLanguageText(exportProject.Language, "ZoomTo/Select")

        ' The order city, district, name, parcel number sets both the order of the dropdowns and
        ' which label each one gets from strLabels.
        For Each tempField As Integer In New Integer() {ParcelCityFieldIndex, ParcelDistrictFieldIndex, ParcelNameFieldIndex, _intParcelNumberFieldIndex}
            ' intAlias advances before the -1 skip so that it stays aligned with strLabels, while
            ' labelCount counts only the dropdowns actually written. Example: if only district and
            ' parcel number are set, the district dropdown gets id MVselectDependent0_0 and the
            ' parcel-number dropdown gets MVselectDependent0_1.
            intAlias += 1
            If tempField = -1 Then
                Continue For
            End If

            If blnFirst Then
                ' The store and its JSON value file are built from the first configured field
                ' only.
                Me.WriteStore(objWrite, exportProject, tempLayer, tempField, strCurrentStore)
                blnFirst = False
            Else
                ' Once this is set, the filter text stays ",disabled:true" for every remaining
                ' dropdown.
                strNotFirstFilter = ",disabled:true"
            End If

            labelCount += 1
            Dim tempLabelName As String = strLabels(intAlias)
            objWrite.WriteLine(tempLabelName & ":<br/><select class=""MVselect MVselLabel"" data-dojo-type=""dijit/form/FilteringSelect"" data-dojo-props=""required:false, value:'', placeHolder:'" & strClearText & "', searchAttr: 'name'" & strNotFirstFilter & ", onChange:" & strOnChangeFunction & """ id=""MVselectDependent0_" & labelCount & """, class=""formElem"" style=""margin-bottom:5px""></select><br/>")
        Next


    End Sub

    ''' <summary>
    ''' Nothing clears the ID. In both cases the field indexes are reset and detected again from the
    ''' layer's aliases.
    ''' </summary>
    Public Sub SetSearchLayer(ByVal searchLayer As MVFeatureLayer)
        If searchLayer Is Nothing Then
            Me._strSearchLayerID = String.Empty
        Else
            Me._strSearchLayerID = searchLayer.ID
        End If
        Me.SetSearchFields(searchLayer)
    End Sub

    Friend Function GetJSSettings(ByVal objProject As MVProject) As String
        ' Returns empty text when no layer is set or the ID no longer resolves to a feature layer,
        ' so no SelectDependent declaration is emitted.
        If String.IsNullOrEmpty(Me.SearchLayerID) Then
            Return String.Empty
        End If
        Dim objMVFeaturelayer As MVFeatureLayer = TryCast(objProject.GetLayerById(Me.SearchLayerID), MVFeatureLayer)
        If objMVFeaturelayer Is Nothing Then
            Return String.Empty
        End If
        Dim objFields As IList(Of MVFieldInfo) = objMVFeaturelayer.Fields()

        Dim sbFields As New Text.StringBuilder
        Dim sbStringValues As New Text.StringBuilder
        sbFields.Append("[")
        sbStringValues.Append("[")
        ' Optional fields are appended with a trailing comma, and the parcel-number field goes
        ' last without one. Both arrays therefore stay well-formed whichever optional fields are
        ' -1. With only city set, each array holds two entries, city first.
        If Me.ParcelCityFieldIndex <> -1 Then
            sbFields.Append(Chr(34) & XMLExport.GetXmlFieldNumber(objFields, Me.ParcelCityFieldIndex) & Chr(34) & ",")
            sbStringValues.Append(Me.IsString(objMVFeaturelayer.GetField(Me.ParcelCityFieldIndex)).ToString.ToLower & ",")
        End If
        If Me.ParcelDistrictFieldIndex <> -1 Then
            sbFields.Append(Chr(34) & XMLExport.GetXmlFieldNumber(objFields, Me.ParcelDistrictFieldIndex) & Chr(34) & ",")
            sbStringValues.Append(Me.IsString(objMVFeaturelayer.GetField(Me.ParcelDistrictFieldIndex)).ToString.ToLower & ",")
        End If
        If Me.ParcelNameFieldIndex <> -1 Then
            sbFields.Append(Chr(34) & XMLExport.GetXmlFieldNumber(objFields, Me.ParcelNameFieldIndex) & Chr(34) & ",")
            sbStringValues.Append(Me.IsString(objMVFeaturelayer.GetField(Me.ParcelNameFieldIndex)).ToString.ToLower & ",")
        End If
        sbFields.Append(Chr(34) & XMLExport.GetXmlFieldNumber(objFields, Me._intParcelNumberFieldIndex) & Chr(34))
        ' ValueArray holds a lowercase true or false for each field, telling whether that field is
        ' text. Its order matches FieldArray.
        sbStringValues.Append(Me.IsString(objMVFeaturelayer.GetField(Me._intParcelNumberFieldIndex)).ToString.ToLower)
        sbFields.Append("]")
        sbStringValues.Append("]")

        Dim sb As New Text.StringBuilder

        sb.AppendLine("  mv_declareClassSelectDependent();")
        sb.AppendLine("  var depArray = new Array(")
        sb.Append("   new MV.SelectDependent({")
        ' The layer ID becomes the id of the SelectDependent, and ShowAttributes sets the Identify
        ' flag.
        sb.Append("id:""" & Me.SearchLayerID & """,")
        sb.Append("FieldArray:" & sbFields.ToString & ",")
        sb.Append("ValueArray:" & sbStringValues.ToString & ",")
        sb.Append("AutoComplete:true,")
        sb.Append("Identify:" & Me.ShowAttributes.ToString.ToLower)
        sb.AppendLine("})")
        sb.AppendLine("  );")
        sb.AppendLine("  mv_Doc.SelectDependents = depArray;")
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Date and numeric fields count as non-string. Every other value type,
    ''' including ones added later, counts as string.
    ''' </summary>
    Private Function IsString(ByVal objMVFieldinfo As MVFieldInfo) As Boolean
        ' The result ends up lowercased as the "true" or "false" entries of ValueArray.
        Select Case objMVFieldinfo.ValueType
            Case FieldValueTypeEnum.ValueTypeDate, FieldValueTypeEnum.ValueTypeDouble, FieldValueTypeEnum.ValueTypeInteger, FieldValueTypeEnum.ValueTypeLong
                Return False
            Case Else
                Return True
        End Select

    End Function

#End Region 'Public functions

#Region "Private functions"


    ''' <summary>
    ''' Writes the store element whose Data-dojo-id is the store name that Save gives the first
    ''' dropdown. It then writes the static value file.
    ''' </summary>
    Private Sub WriteStore(ByVal objWrite As System.IO.StreamWriter, ByVal objMVProject As MVProject, ByVal objMVFeatureLayer As MVFeatureLayer, ByVal intFieldIndex As Integer, ByVal strStoreName As String)
        Dim strFileName As String
        With objWrite
            ' Without database access, the store reads the static JSON file from embfiles.
            ' Otherwise it reads from a PHP script in dbfiles.
            If objMVFeatureLayer.DatabaseAccess = DatabaseAccessEnum.DBAccessNone Then
                strFileName = "./embfiles/" & objMVFeatureLayer.ID & "Parcel_json.js"
                .WriteLine("<div data-dojo-type=""dojo.data.ItemFileReadStore"" Data-dojo-id=""" & strStoreName & """ data-dojo-props=""url:'" & strFileName & "'""></div>")
            Else

                Dim strTables As String = String.Empty
                ' The zoom-to field name is added only when the layer zooms to objects. Otherwise
                ' that slot stays empty, but its separator is still written.
                If objMVFeatureLayer.DoZoomToObject Then
                    strTables = objMVFeatureLayer.GetField(objMVFeatureLayer.ZoomtoFieldIndex(0)).Name
                End If

                ' The variables are separated by semicolons: the relationship prefix, the zoom-to
                ' field name and, unless the zoom type is plain zoom, the clear-selection text.
                Dim strVariables As String = objMVProject.DatabaseSettings.RelationshipPrefix(objMVFeatureLayer) & ";" & strTables
                If Not objMVFeatureLayer.ZoomToType = ZoomToTypeEnum.ZoomToTypeZoom Then
                    strVariables &= ";" & StringHelpers.GetLanguageText(objMVProject.Language, "QueryBuilderResult/ClearSelection")
                End If
                strFileName = "./dbfiles/zoomobj.php?variables=" & strVariables
                .WriteLine("<div data-dojo-type=""dojo.data.ItemFileReadStore"" Data-dojo-id = """ & strStoreName & """ data-dojo-props=""url:'" & strFileName & "'""></div>")
            End If
        End With
        Dim strClearText As String = StringHelpers.GetLanguageText(objMVProject.Language, "QueryBuilderResult/ClearSelection")
        ' The JSON file is written in both branches, even when the store reads from the database.
        Me.WriteJsonFile(objMVFeatureLayer, intFieldIndex, strClearText)
    End Sub

    Private Function WriteJsonFile(ByVal objMVFeatureLayer As MVFeatureLayer, ByVal intFieldId As Integer, ByVal strClearText As String) As ESRI.ArcGIS.Geodatabase.esriFieldType
        ' As a Static local, fldType keeps its value between calls on this instance, and the early
        ' return hands back that kept value.
        Static fldType As ESRI.ArcGIS.Geodatabase.esriFieldType
        Dim strFileName As String = Path.Combine(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathEmbfiles), objMVFeatureLayer.ID & "Parcel_json.js")

        ' An existing file is left as it is, so each layer's value file is written only once per
        ' export path.
        If File.Exists(strFileName) Then
            Return fldType
        End If

        ' fldType is passed to GetUniqueValues together with the field index, and the same
        ' variable is returned at the end.
        Dim lst As List(Of String) = objMVFeatureLayer.GetUniqueValues(intFieldId, fldType)
        Using objFile As TextWriter = New StreamWriter(strFileName, False, IOHelpers.GetEncoding(EncodingEnum.EncodingUTf8))
            With objFile
                .Write("{")
                ' The output is an ItemFileReadStore data object: "identifier" names the key
                ' property, and "items" holds one object per value.
                .Write("""identifier"": ""name"",")
                .Write("""items"" : [")

                ' When clear text is given, the first item carries it with the fixed value
                ' MVClearSelection.
                If Not String.IsNullOrEmpty(strClearText) Then
                    .Write("{")
                    .Write("""name"":""" & strClearText & """,")
                    .Write("""value"":""MVClearSelection""")
                    .Write("},")
                End If

                Dim counter As Integer = 0
                For Each strValue As String In lst
                    ' Backslashes are doubled before quotes are escaped. In the reverse order the
                    ' backslash added for a quote would also be doubled, so a"b would become a\\"b
                    ' instead of a\"b.
                    strValue = strValue.Replace("\", "\\")
                    strValue = strValue.Replace("""", "\""")
                    counter += 1
                    .Write("{")
                    .Write("""name"":""" & strValue.Trim & """")

                    ' Only the last value leaves out the trailing comma, which keeps the items
                    ' array well-formed.
                    If counter = lst.Count Then
                        .Write("}")
                    Else
                        .Write("},")
                    End If

                Next

                .Write("]}")
            End With
        End Using
        Return fldType
    End Function

    ''' <summary>
    ''' Every index is reset first, so fields that a new layer lacks do not keep values from the
    ''' previous layer.
    ''' </summary>
    Private Sub SetSearchFields(ByVal objMvLayer As MVFeatureLayer)
        Me.ParcelCityFieldIndex = -1
        Me.ParcelDistrictFieldIndex = -1
        Me.ParcelNameFieldIndex = -1
        Me.ParcelNumeratorFieldIndex = -1
        Me.ParcelDemoniatorFieldIndex = -1
        If Not objMvLayer Is Nothing Then
            For Each fld As MVFieldInfo In objMvLayer.Fields
                ' Aliases are compared in lowercase. If several fields match the same role, the
                ' last one in field order wins.
                If fld.AliasName.ToLower = "gdz" Then
                    Me.ParcelCityFieldIndex = fld.ID
                End If
                If fld.AliasName.ToLower = "gmk" Then
                    Me.ParcelDistrictFieldIndex = fld.ID
                End If
                If fld.AliasName.ToLower = "flr" Then
                    Me.ParcelNameFieldIndex = fld.ID
                End If
                ' The numerator and the denominator each accept two alias spellings.
                If fld.AliasName.ToLower = "zaehler" Or fld.AliasName.ToLower = "flstnrz" Then
                    Me.ParcelNumeratorFieldIndex = fld.ID
                End If
                If fld.AliasName.ToLower = "nenner" Or fld.AliasName.ToLower = "flstnrn" Then
                    Me.ParcelDemoniatorFieldIndex = fld.ID
                End If
            Next
        End If
    End Sub

    Friend Sub DeSerialize(rootEle As XElement, project As MVProject)
        ' If the element is missing, all settings stay unchanged.
        Dim toolEle As XElement = rootEle.Element("ParcelSearchTool")
        If Not toolEle Is Nothing Then
            Dim searchEle As XElement = Nothing
            Try
                searchEle = toolEle.Element("SearchLayerName")
                If Not searchEle Is Nothing Then
                    'Alt version with SearchLayerName element
                    Dim arLayerInfo() As String = searchEle.Value.Split("_"c)

                    ' The stored value has the form "ID_name". Everything after the first
                    ' underscore is joined back together, so a layer name that contains
                    ' underscores survives: "L1_parcel_map" gives "parcel_map".
                    Dim strLayerName As String = String.Join("_", arLayerInfo, 1, arLayerInfo.Count - 1)
                    ' The name lookup is tried first, with the ID from the first part as a
                    ' fallback. If neither gives an active, valid layer, the rest of the settings
                    ' are not read.
                    Dim objMvLayer As MVFeatureLayer = project.GetLayerByName(strLayerName.ToLower, LayerTypeEnum.LayerTypeFeature)

                    If Not objMvLayer Is Nothing AndAlso objMvLayer.IsActiveAndValid Then
                        Me._strSearchLayerID = objMvLayer.ID
                    Else
                        'ORG Version
                        objMvLayer = TryCast(project.GetLayerById(arLayerInfo(0)), MVFeatureLayer)
                        If Not objMvLayer Is Nothing AndAlso objMvLayer.IsActiveAndValid Then
                            Me._strSearchLayerID = objMvLayer.ID
                        Else
                            Exit Sub
                        End If
                    End If
                Else
                    ' Without a SearchLayerName element, the SearchLayerID element is used
                    ' instead.
                    If GetLayerWithID(toolEle, project) = False Then
                        Exit Sub
                    End If
                End If
            Catch ex As Exception
                ' Any exception while resolving the layer by name also falls back to the
                ' SearchLayerID element.
                If GetLayerWithID(toolEle, project) = False Then
                    Exit Sub
                End If
            End Try

            ' The stored properties, field indexes included, are applied only after a layer has
            ' been resolved.
            albefen.Mappetizer4ArcGIS.Core.Helpers.IOHelpers.DoDeSerialize(Me, toolEle)
            Dim layer As MVFeatureLayer = TryCast(project.GetLayerById(Me._strSearchLayerID), MVFeatureLayer)
            ' Each restored index that the layer no longer has is reset to -1. All indexes are
            ' reset if the ID does not resolve to a feature layer.
            If Not layer Is Nothing Then
                If layer.GetField(ParcelCityFieldIndex) Is Nothing Then
                    ParcelCityFieldIndex = -1
                End If

                If layer.GetField(ParcelDemoniatorFieldIndex) Is Nothing Then
                    ParcelDemoniatorFieldIndex = -1
                End If

                If layer.GetField(ParcelDistrictFieldIndex) Is Nothing Then
                    ParcelDistrictFieldIndex = -1
                End If

                If layer.GetField(ParcelNameFieldIndex) Is Nothing Then
                    ParcelNameFieldIndex = -1
                End If

                If layer.GetField(ParcelNumeratorFieldIndex) Is Nothing Then
                    ParcelNumeratorFieldIndex = -1
                End If
            Else
                ParcelCityFieldIndex = -1
                ParcelDemoniatorFieldIndex = -1
                ParcelDistrictFieldIndex = -1
                ParcelNameFieldIndex = -1
                ParcelNumeratorFieldIndex = -1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when SearchLayerID names an active, valid feature layer, and stores that
    ''' layer's ID. A missing element or any exception gives False.
    ''' </summary>
    Private Function GetLayerWithID(ByVal objTemplateEle As XElement, ByVal objProject As MVProject) As Boolean
        Try
            Dim searchEle As XElement = Nothing
            searchEle = objTemplateEle.Element("SearchLayerID")
            If Not searchEle Is Nothing Then
                Dim objMvLayer As MVFeatureLayer = TryCast(objProject.GetLayerById(searchEle.Value), MVFeatureLayer)
                If Not objMvLayer Is Nothing AndAlso objMvLayer.IsActiveAndValid Then
                    Me._strSearchLayerID = objMvLayer.ID
                    Return True
                End If
            End If
        Catch ex As Exception

        End Try
        Return False
    End Function

    Friend Sub Serialize(xmlWriter As System.Xml.XmlWriter, project As MVProject)
        With xmlWriter
            .WriteStartElement("ParcelSearchTool")
            Dim layer As MVFeatureLayer = TryCast(project.GetLayerById(Me.SearchLayerID), MVFeatureLayer)
            If Not layer Is Nothing Then
                ' Written as "ID_name", the format that DeSerialize splits. Left out when the ID
                ' no longer resolves to a feature layer.
                .WriteElementString("SearchLayerName", Me.SearchLayerID & "_" & layer.Name)
            End If

            albefen.Mappetizer4ArcGIS.Core.Helpers.IOHelpers.DoSerialize(Me, xmlWriter)
            .WriteEndElement()
        End With
        xmlWriter.Flush()
    End Sub

#End Region 'Private functions


End Class
End Namespace

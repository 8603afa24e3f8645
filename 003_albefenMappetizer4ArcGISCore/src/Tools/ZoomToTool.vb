' Writes the HTML and script for a tool that lets users pick a feature from a dropdown and then
' zoom to it, highlight it, or both. Layer ids registered through AddToZoomtoLayers form an
' ordered list, and every writer method walks that list in the same order. ShowInToolbar chooses
' the layout. SaveInToolbar puts single-field dropdowns into the toolbar, while Save wraps them in
' a title pane and hands layers with several zoom fields to SaveAdvanced as chained panes.
' WriteHtmlStoreDiv declares the data stores these dropdowns name, fed by JSON files from
' WriteJsonFile or by a PHP script. GetJSSettings emits MV.SelectDependent objects whose indexes
' must match the pane numbers Save assigns.
Imports System.IO
Imports System.Text
Imports albefen.Mappetizer4ArcGIS.Core.Attributes
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports ESRI.ArcGIS.Geodatabase

Namespace Tools
''' <summary>
''' Each writer re-reads the layer list and skips ids that do not resolve to an MVFeatureLayer, so
''' an unknown id produces no markup in any of them.
''' </summary>
Friend Class ZoomToTool
    Inherits BaseTool

    Private Const MaxWidth As Integer = 300

    ''' <summary>
    ''' Ordered layer ids: the order decides the order of the dropdowns and the numbering of
    ''' dependent panes, and AddToZoomtoLayers keeps each id at most once.
    ''' </summary>
    Private _lstZoomToLayers As List(Of String) = New List(Of String)()
    ''' <summary>
    ''' When True, ShowInToolbar returns False and GetJSSettings produces the dependent-select
    ''' script; Reset sets it back to False.
    ''' </summary>
    Friend Property Advanced As Boolean = False
    Private _Width As Integer

    Public Sub New()
    End Sub


    ''' <summary>
    ''' Activation depends on the list alone and is True once one id is registered; assigning a
    ''' value has no effect.
    ''' </summary>
    Public Overrides Property IsActivated As Boolean
        Get
            Return Me._lstZoomToLayers.Count() > 0
        End Get
        Set(value As Boolean)
        End Set
    End Property

    Public Property Width As Integer
        Get
            Return Me._Width
        End Get
        Set(value As Integer)
            Me._Width = value
        End Set
    End Property

    ''' <summary>
    ''' Toolbar placement needs at most two layers and Advanced off. With three layers, Save writes
    ''' the title pane; with two layers and Advanced False, Save writes no per-layer markup.
    ''' </summary>
    Friend Function ShowInToolbar(exportProject As MVProject) As Boolean
        If Me._lstZoomToLayers.Count > 2 Or Advanced Then Return False Else Return True
    End Function

    ''' <summary>
    ''' An id that is already present is removed first, so it moves to the end instead of appearing
    ''' twice: registering "a", "b", then "a" again leaves the order "b", "a".
    ''' </summary>
    Public Sub AddToZoomtoLayers(layerIndex As String)
        If Me._lstZoomToLayers.Contains(layerIndex) Then Me._lstZoomToLayers.Remove(layerIndex)
        Me._lstZoomToLayers.Add(layerIndex)
    End Sub

    ''' <summary>
    ''' Replaces the list and turns Advanced off, which makes IsActivated False.
    ''' </summary>
    Public Sub Reset()
        _lstZoomToLayers = New List(Of String)()
        Advanced = False
    End Sub

    ''' <summary>
    ''' Writes nothing when no layer is registered. The first loop writes one FilteringSelect per
    ''' single-field layer and collects the multi-field ones, and the second loop writes their
    ''' dependent panes after all the simple dropdowns.
    ''' </summary>
    Public Sub Save(objWrite As IO.StreamWriter, exportProject As MVProject)

        If Not IsActivated Then Return
        exportProject.DoMessaging("Write data for object selection tool", False)
        Dim blnShowInToolbar As Boolean = ShowInToolbar(exportProject)

        Dim strTitle As String = StringHelpers.GetLanguageText(exportProject.Language, "ZoomTo/Title")
        ' The title pane opened here is closed at the end of the method under the same condition,
        ' so the two checks must stay in step.
        If Not blnShowInToolbar Then objWrite.WriteLine("<div id=""MVzoomObjects"" data-dojo-type=""dijit/TitlePane"" data-dojo-props=""title:'" & strTitle & "',open:false"">")

        ' Counts the simple dropdowns written so far. When WriteJsonFile creates a file, this
        ' number becomes the suffix of the clear-selection value, e.g. MVClearSelection1 for the
        ' second dropdown.
        Dim intQuery As Integer = 0

        Dim lstAdvanced As List(Of MVFeatureLayer) = New List(Of MVFeatureLayer)()

        For Each strItem As String In Me._lstZoomToLayers
            Dim objMVFeatureLayer As MVFeatureLayer = TryCast(exportProject.GetLayerById(strItem), MVFeatureLayer)

            If objMVFeatureLayer Is Nothing Then Continue For
            ' Test if we have an zoomtofied specified
            If objMVFeatureLayer.ZoomtoFieldIndex.Count() = 0 Then Continue For

            ' Multi-field layers are deferred to the pane list only in title-pane mode; in toolbar
            ' mode the next check skips every layer.
            If objMVFeatureLayer.ZoomtoFieldIndex.Count() > 1 And Not blnShowInToolbar Then
                lstAdvanced.Add(objMVFeatureLayer)
                Continue For
            End If

            If blnShowInToolbar Then Continue For

            Dim intMaxWidth As Integer = Me.Width
            Dim strZoomTo As String = "false"

            Dim strHighlight As String = "false"
            Dim strClearText As String = StringHelpers.GetLanguageText(exportProject.Language, "QueryBuilderResult/ClearSelection")

            ' Highlight turns highlighting on, Zoom turns zooming on and drops the clear-selection
            ' entry, and ZoomAndHighlight turns both on; any other value leaves both flags
            ' "false".
            Select Case objMVFeatureLayer.ZoomToType
                Case ZoomToTypeEnum.ZoomToTypeHighlight
                    strHighlight = "true"
                    intMaxWidth += 20
                Case ZoomToTypeEnum.ZoomToTypeZoom
                    strZoomTo = "true"
                    strClearText = String.Empty
                Case ZoomToTypeEnum.ZoomToTypeZoomAndHighlight
                    strZoomTo = "true"
                    strHighlight = "true"
                    intMaxWidth += 20
            End Select

            ' Get the Field Type
            Dim FeldTyp As esriFieldType = esriFieldType.esriFieldTypeString

            ' Without database access, the JSON value file is written or reused and supplies the
            ' field type. With database access, the type comes from the layer field only when
            ' DoZoomToObject is set; otherwise it stays String.
            Select Case objMVFeatureLayer.DatabaseAccess
                Case DatabaseAccessEnum.DBAccessNone
                    FeldTyp = WriteJsonFile(objMVFeatureLayer, strItem, strClearText, intQuery)
                Case Else
                    If objMVFeatureLayer.DoZoomToObject Then
                        Dim objField As IField = AOHelpers.GetField(objMVFeatureLayer.Layer, objMVFeatureLayer.ZoomtoFieldIndex(0))
                        FeldTyp = AOHelpers.GetFieldType(objMVFeatureLayer.Layer, objMVFeatureLayer.ZoomtoFieldIndex(0))
                    End If
            End Select

            Dim strNumberString As String = "true"

            ' The four numeric types Double, Single, SmallInteger and Integer pass "false" as the
            ' fourth argument of mv_zoomObjectDojo; every other type, Date included, passes
            ' "true".
            Select Case FeldTyp
                Case esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeSmallInteger, esriFieldType.esriFieldTypeInteger
                    strNumberString = "false"
                Case Else
                    strNumberString = "true"
            End Select

            Dim strLayerID As String = String.Empty
            ' "f0" is the default column reference. GetLayerInformation replaces it with the XML
            ' field number when the layer needs an XML table, and for combobox-shared geometry it
            ' substitutes the shared layer id.
            Dim strZoomObjectFieldVerweis As String = "f0"

            GetLayerInformation(exportProject, objMVFeatureLayer, strLayerID, strZoomObjectFieldVerweis)
            ' With database access, the reference is the real field name with the relationship
            ' prefix and its dot removed: with prefix T1, a field named T1.NAME becomes NAME.
            If objMVFeatureLayer.DatabaseAccess <> DatabaseAccessEnum.DBAccessNone Then
                strZoomObjectFieldVerweis = objMVFeatureLayer.GetField(objMVFeatureLayer.ZoomtoFieldIndex(0)).Name
                strZoomObjectFieldVerweis = strZoomObjectFieldVerweis.Replace(exportProject.DatabaseSettings.RelationshipPrefix(objMVFeatureLayer) + ".", String.Empty)
            End If

            ' A text field NAME on layer L1 with type Zoom gives
            ' mv_zoomObjectDojo(this.item,'NAME','L1',true,true,false,false);
            Dim strFirstAction As String = "mv_zoomObjectDojo(this.item,'" & strZoomObjectFieldVerweis & "','" & strLayerID & "'," & strNumberString & "," & strZoomTo & ",false," & strHighlight & ");"

            Dim strWidth As String = Math.Min(intMaxWidth, MaxWidth).ToString()

            ' Backslashes are doubled before single quotes are escaped so the added escape
            ' characters are not doubled again; double quotes become &quot; because the text sits
            ' inside the double-quoted data-dojo-props attribute.
            Dim strPlaceHolder As String = objMVFeatureLayer.GetField(objMVFeatureLayer.ZoomtoFieldIndex(0)).AliasName.Replace("\", "\\").Replace("'", "\'").Replace("""", "&quot;")
            Dim strChangeAction As String = "function() { " & strFirstAction & " }"
            ' Hyphens become underscores so the store id works as a JavaScript identifier, e.g.
            ' layer-2 gives layer_2Store, the name WriteHtmlStoreDiv declares.
            Dim strStoreName As String = strItem.Replace("-", "_") & "Store"
            ' onBlur returns the widget to its empty initial value when focus leaves, and onChange
            ' runs the zoom action on the chosen store item.
            objWrite.WriteLine("<select class=""MVselect"" style=""width:100%;margin-bottom:5px;"" data-dojo-type=""dijit/form/FilteringSelect"" data-dojo-props=""required:false, value:'', placeHolder:'" & strPlaceHolder & "', searchAttr: 'name', store: " & strStoreName & ", onBlur:function() {this.reset();}, onChange:" & strChangeAction & """></select>")
            intQuery += 1
        Next

        ' Dependent panes are numbered in their own sequence, from 1 when parcel search holds 0.
        ' That number is the index mv_selectDependent receives and the Index GetJSSettings writes
        ' for the same layer. Both walk the list in order and skip the same layers.
        intQuery = If(exportProject.ParcelSearch.IsActivated, 1, 0)
        For Each objMVFeatureLayer As MVFeatureLayer In lstAdvanced
            SaveAdvanced(objWrite, exportProject, objMVFeatureLayer, intQuery)
            intQuery += 1
        Next

        If Not blnShowInToolbar Then objWrite.WriteLine("</div>")
        exportProject.DoMessaging(String.Empty, False)
    End Sub

    ''' <summary>
    ''' Toolbar variant using the same flag and field-type logic as Save, but it writes a dropdown
    ''' only for layers with exactly one zoom field.
    ''' </summary>
    Friend Sub SaveInToolbar(objWrite As IO.StreamWriter, exportProject As MVProject)
        If Not IsActivated Then Return

        exportProject.DoMessaging("Write data for object selection tool", False)

        Dim intQuery As Integer = 0

        For Each strItem As String In Me._lstZoomToLayers
            Dim objMVFeatureLayer As MVFeatureLayer = TryCast(exportProject.GetLayerById(strItem), MVFeatureLayer)

            If objMVFeatureLayer Is Nothing Then Continue For
            If objMVFeatureLayer.ZoomtoFieldIndex.Count() <> 1 Then Continue For

            Dim strAdvanced As String = String.Empty

            ' intQuery counts only written dropdowns, so the separator precedes the first dropdown
            ' even when earlier layers were skipped.
            If intQuery = 0 Then objWrite.WriteLine("<span class=""MVtoolbarSeparator""></span>")

            Dim intMaxWidth As Integer = Me.Width
            Dim strZoomTo As String = "false"
            Dim strHighlight As String = "false"
            Dim strClearText As String = StringHelpers.GetLanguageText(exportProject.Language, "QueryBuilderResult/ClearSelection")

            Select Case objMVFeatureLayer.ZoomToType
                Case ZoomToTypeEnum.ZoomToTypeHighlight
                    strHighlight = "true"
                    intMaxWidth += 20
                Case ZoomToTypeEnum.ZoomToTypeZoom
                    strZoomTo = "true"
                    strClearText = String.Empty
                Case ZoomToTypeEnum.ZoomToTypeZoomAndHighlight
                    strZoomTo = "true"
                    strHighlight = "true"
                    intMaxWidth += 20
            End Select

            Dim strFreie As String = "true"

            ' Get the Field Type
            Dim FeldTyp As esriFieldType = esriFieldType.esriFieldTypeString
            Select Case objMVFeatureLayer.DatabaseAccess
                Case DatabaseAccessEnum.DBAccessNone
                    FeldTyp = WriteJsonFile(objMVFeatureLayer, strItem, strClearText, intQuery)
                Case Else
                    If objMVFeatureLayer.DoZoomToObject Then
                        Dim objField As IField = AOHelpers.GetField(objMVFeatureLayer.Layer, objMVFeatureLayer.ZoomtoFieldIndex(0))
                        FeldTyp = AOHelpers.GetFieldType(objMVFeatureLayer.Layer, objMVFeatureLayer.ZoomtoFieldIndex(0))
                    End If
            End Select

            ' Same rule as strNumberString in Save: "false" for the four numeric types and "true"
            ' otherwise.
            Select Case FeldTyp
                Case esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeSmallInteger, esriFieldType.esriFieldTypeInteger
                    strFreie = "false"
                Case Else
                    strFreie = "true"
            End Select

            Dim strLayerID As String = String.Empty
            Dim strZoomObjectFieldVerweis As String = "f0"
            GetLayerInformation(exportProject, objMVFeatureLayer, strLayerID, strZoomObjectFieldVerweis)

            If objMVFeatureLayer.DatabaseAccess <> DatabaseAccessEnum.DBAccessNone Then
                strZoomObjectFieldVerweis = objMVFeatureLayer.GetField(objMVFeatureLayer.ZoomtoFieldIndex(0)).Name
                strZoomObjectFieldVerweis = strZoomObjectFieldVerweis.Replace(exportProject.DatabaseSettings.RelationshipPrefix(objMVFeatureLayer) + ".", String.Empty)
            End If

            Dim strFirstAction As String = "mv_zoomObjectDojo(this.item,'" & strZoomObjectFieldVerweis & "','" & strLayerID & "'," & strFreie & "," & strZoomTo & ",false," & strHighlight & ");"
            Dim strPlaceHolder As String = objMVFeatureLayer.GetField(objMVFeatureLayer.ZoomtoFieldIndex(0)).AliasName.Replace("\", "\\").Replace("'", "\'").Replace("""", "&quot;")
            Dim strChangeAction As String = "function() { " & strFirstAction & " }"
            objWrite.WriteLine("<select class=""MVselect MVselToolbar"" " & strAdvanced & "data-dojo-type=""dijit/form/FilteringSelect"" data-dojo-props=""required:false, value:'', placeHolder:'" & strPlaceHolder & "', searchAttr: 'name', store: " & GetStoreName(strItem) & ", onBlur:function() {this.reset();}, onChange:" & strChangeAction & """></select>")
            intQuery += 1
        Next

        exportProject.DoMessaging(String.Empty, False)
    End Sub

    ''' <summary>
    ''' Returns an empty string unless Advanced is set. The script declares the MV.SelectDependent
    ''' class, then either pushes onto the depArray already started for parcel search or creates
    ''' that array, adds one object per multi-field layer, and assigns the array to
    ''' mv_Doc.SelectDependents.
    ''' </summary>
    Friend Function GetJSSettings(exportProject As MVProject) As String
        If Not Advanced Then Return String.Empty

        Dim strFinalResult As New StringBuilder()

        strFinalResult.AppendLine("  mv_declareClassSelectDependent();")
        ' With parcel search its entry is index 0 of depArray, and the zoom-to entries join it.
        strFinalResult.AppendLine(If(exportProject.ParcelSearch.IsActivated, "  depArray.push(", "  var depArray = new Array("))

        ' Each entry after the first closes the previous one with "}),", and the last is closed
        ' after the loop, so layers A and B give new MV.SelectDependent({...A}), then new
        ' MV.SelectDependent({...B}), then the closing parenthesis.
        Dim FirstTime As Boolean = True

        Dim intQuery As Integer = If(exportProject.ParcelSearch.IsActivated, 1, 0)

        For Each strItem As String In Me._lstZoomToLayers
            Dim objMVFeatureLayer As MVFeatureLayer = TryCast(exportProject.GetLayerById(strItem), MVFeatureLayer)
            If objMVFeatureLayer Is Nothing Then Continue For
            ' Test if we have an zoomtofied specified
            If objMVFeatureLayer.ZoomtoFieldIndex.Count() = 0 Then Continue For

            ' Single-field layers use simple dropdowns and are left out; this is the same count
            ' filter that fills lstAdvanced in Save.
            If objMVFeatureLayer.ZoomtoFieldIndex.Count() = 1 Then Continue For

            If Not FirstTime Then strFinalResult.AppendLine("}),")
            FirstTime = False

            Dim strID As String = String.Empty
            Dim objFields As IList(Of MVFieldInfo) = Nothing

            GetLayerInformation(exportProject, objMVFeatureLayer, strID, objFields)

            Dim j As Integer = 0
            Dim strFieldArray As New StringBuilder()
            Dim strValueArray As New StringBuilder()
            ' j counts every position, including -1 entries, so fallback names keep their list
            ' positions: indexes 4, -1, 7 without an XML table give "f0","f2".
            For Each i As Integer In objMVFeatureLayer.ZoomtoFieldIndex
                If i <> -1 Then
                    If objFields IsNot Nothing Then
                        strFieldArray.Append("""" & XMLExport.GetXmlFieldNumber(objFields, i) & """" & ",")
                    Else
                        strFieldArray.Append("""f" + j.ToString() & """" & ",")
                    End If
                    ' IsString decides each flag: a String field 4 and a Long field 7 give
                    ' ValueArray true,false.
                    strValueArray.Append(Me.IsString(objMVFeatureLayer.GetField(i)).ToString().ToLower() & ",")
                End If
                j += 1
            Next

            strFinalResult.Append("    new MV.SelectDependent({")

            strFinalResult.Append("id:""" & strID & """,")
            strFinalResult.Append("FieldArray:[" & strFieldArray.ToString().TrimEnd(","c) & "],")
            strFinalResult.Append("ValueArray:[" & strValueArray.ToString().TrimEnd(","c) & "],")
            strFinalResult.Append("AutoComplete:true,")
            strFinalResult.Append("Identify:false,")

            Dim strNumberString As String = "true"
            Dim strZoomTo As String = "true"

            ' Highlight gives ShowRec true and ZoomTo false, Zoom gives ShowRec false and ZoomTo
            ' true, and every other type keeps both true.
            Select Case objMVFeatureLayer.ZoomToType
                Case ZoomToTypeEnum.ZoomToTypeHighlight
                    strZoomTo = "false"
                Case ZoomToTypeEnum.ZoomToTypeZoom
                    strNumberString = "false"
            End Select

            strFinalResult.Append("ShowRec:" & strNumberString & ",")
            strFinalResult.Append("ZoomTo:" & strZoomTo)

            ' FirstFName and Index are added only while the project's zoom-to tool is active and
            ' advanced; Index starts at 1 behind a parcel search entry.
            If exportProject.ZoomTo.IsActivated And exportProject.ZoomTo.Advanced Then
                Dim strTitle As String = StringHelpers.GetLanguageText(exportProject.Language, "ZoomTo/Title")
                strFinalResult.Append(",FirstFName:""" & strTitle & """")
                strFinalResult.Append(",Index:""" & intQuery & """")
            End If

            intQuery += 1
        Next

        ' When no multi-field layer qualifies, no object is written and the array is created
        ' empty, or push is called with no arguments.
        If Not FirstTime Then strFinalResult.AppendLine("})")
        strFinalResult.AppendLine("  );")
        strFinalResult.AppendLine("  mv_Doc.SelectDependents = depArray;")

        Return strFinalResult.ToString()
    End Function

    ''' <summary>
    ''' Path of the first registered layer's JSON file, the same name WriteJsonFile creates; with an
    ''' empty list the index access throws.
    ''' </summary>
    Friend Function GetStorePath() As String
        Return "./embfiles/" & _lstZoomToLayers(0) & "_json.js"
    End Function

    ''' <summary>
    ''' Declares an ItemFileReadStore for every resolved layer, under the name the dropdowns
    ''' reference. Layers without database access read their JSON file. The others call zoomobj.php
    ''' with table;field, plus the clear-selection text unless the type is Zoom, matching Save
    ''' dropping that entry for Zoom.
    ''' </summary>
    Friend Sub WriteHtmlStoreDiv(objWrite As StreamWriter, exportProject As MVProject)
        For Each strItem As String In Me._lstZoomToLayers
            Dim objMVFeatureLayer As MVFeatureLayer = TryCast(exportProject.GetLayerById(strItem), MVFeatureLayer)
            If objMVFeatureLayer Is Nothing Then Continue For

            If objMVFeatureLayer.DatabaseAccess = DatabaseAccessEnum.DBAccessNone Then
                Dim strJsonFileName As String = "./embfiles/" + strItem + "_json.js"
                objWrite.WriteLine("<div data-dojo-type=""dojo.data.ItemFileReadStore"" Data-dojo-id=""" & GetStoreName(strItem) & """ data-dojo-props=""url:'" & strJsonFileName & "'""" & "></div>")
            Else
                Dim strField As String = objMVFeatureLayer.GetField(objMVFeatureLayer.ZoomtoFieldIndex(0)).Name
                strField = strField.Replace(exportProject.DatabaseSettings.RelationshipPrefix(objMVFeatureLayer) & ".", String.Empty)
                Dim strVariables As String = exportProject.DatabaseSettings.TableName(objMVFeatureLayer) & ";" & strField

                If objMVFeatureLayer.ZoomToType <> ZoomToTypeEnum.ZoomToTypeZoom Then
                    strVariables &= ";" & StringHelpers.GetLanguageText(exportProject.Language, "QueryBuilderResult/ClearSelection")
                End If

                Dim strZoomObjScriptFileName As String = "./dbfiles/zoomobj.php?variables=" & strVariables
                objWrite.WriteLine("<div data-dojo-type=""dojo.data.ItemFileReadStore"" Data-dojo-id = """ + GetStoreName(strItem) + """" & " data-dojo-props=""url:'" & strZoomObjScriptFileName & "'"" ></div>")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the layer id and the column reference for the first zoom field. For combobox-shared
    ''' geometry, the id becomes the shared layer's id, falling back to the layer's own id when none
    ''' is found, and the reference is recomputed when that shared layer needs an XML table.
    ''' </summary>
    Private Sub GetLayerInformation(objProject As MVProject, objMVFeatureLayer As MVFeatureLayer, ByRef strID As String, ByRef strZoomObjectFieldVerweis As String)
        strID = objMVFeatureLayer.ID
        strZoomObjectFieldVerweis = "f0"
        If objMVFeatureLayer.NeedXmlTable(True) Then
            Dim intID As Integer = objMVFeatureLayer.GetField(objMVFeatureLayer.ZoomtoFieldIndex(0)).ID
            strZoomObjectFieldVerweis = XMLExport.GetXmlFieldNumber(objMVFeatureLayer.Fields, intID)
        End If

        If objMVFeatureLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomAsCombobox Or objMVFeatureLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomGroupCombobox Then
            strID = objProject.SharedLayers.GetSharedLayerIDForLayer(objMVFeatureLayer)
            If String.IsNullOrEmpty(strID) Then
                strID = objMVFeatureLayer.ID
            End If
            Dim lyrShared As MVFeatureLayer = DirectCast(objProject.GetLayerById(strID), MVFeatureLayer)
            If lyrShared IsNot Nothing Then
                If lyrShared.NeedXmlTable(True) Then
                    Dim intID As Integer = lyrShared.GetField(objMVFeatureLayer.ZoomtoFieldIndex(0)).ID
                    strZoomObjectFieldVerweis = XMLExport.GetXmlFieldNumber(objMVFeatureLayer.Fields, intID)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' GetJSSettings variant that returns the field list used to map field indexes to XML numbers,
    ''' or Nothing so that positional fN names are used. For combobox-shared layers the shared layer
    ''' decides, and with database access its list comes from DatabaseSettings.GetFieldList.
    ''' </summary>
    Private Sub GetLayerInformation(objProject As MVProject, objMVFeatureLayer As MVFeatureLayer, ByRef strID As String, ByRef objFields As IList(Of MVFieldInfo))
        strID = objMVFeatureLayer.ID

        If objMVFeatureLayer.NeedXmlTable(True) Then
            objFields = objMVFeatureLayer.Fields
        Else
            objFields = Nothing
        End If

        If objMVFeatureLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomAsCombobox Or objMVFeatureLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomGroupCombobox Then
            strID = objProject.SharedLayers.GetSharedLayerIDForLayer(objMVFeatureLayer)
            If String.IsNullOrEmpty(strID) Then
                strID = objMVFeatureLayer.ID
            End If
            Dim lyrShared As MVFeatureLayer = DirectCast(objProject.GetLayerById(strID), MVFeatureLayer)
            If lyrShared.NeedXmlTable(True) Then
                Dim intID As Integer = lyrShared.GetField(objMVFeatureLayer.ZoomtoFieldIndex(0)).ID
                objFields = lyrShared.Fields
                If objMVFeatureLayer.DatabaseAccess <> DatabaseAccessEnum.DBAccessNone Then
                    objFields = objProject.DatabaseSettings.GetFieldList(lyrShared)
                End If
            Else
                objFields = Nothing
            End If
        End If
    End Sub

    Private Function GetStoreName(strLayerId As String) As String
        Return strLayerId.Replace("-", "_") + "Store"
    End Function


    ''' <summary>
    ''' Only Double, Integer and Long count as numeric; Date, Link, Raster, Unknown and String all
    ''' return True.
    ''' </summary>
    Private Function IsString(objMVFieldinfo As MVFieldInfo) As Boolean
        Select Case objMVFieldinfo.ValueType
            Case FieldValueTypeEnum.ValueTypeDouble, FieldValueTypeEnum.ValueTypeInteger, FieldValueTypeEnum.ValueTypeLong
                Return False
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Writes one non-collapsible title pane per multi-field layer, numbered by intCount, with a
    ''' chained FilteringSelect per zoom field. Every select calls mv_selectDependent with that
    ''' number, which must equal the Index GetJSSettings gives the same layer.
    ''' </summary>
    Private Sub SaveAdvanced(objWrite As StreamWriter, objProject As MVProject, objMVFeatureLayer As MVFeatureLayer, intCount As Integer)
        Dim strLayerId As String = objMVFeatureLayer.ID
        Dim strClearText As String = StringHelpers.GetLanguageText(objProject.Language, "QueryBuilderResult/ClearSelection")
        Select Case objMVFeatureLayer.DatabaseAccess
            Case DatabaseAccessEnum.DBAccessNone
                ' The suffix 0 means a newly written file gets MVClearSelection0 as its clear
                ' value, whatever the pane number is.
                WriteJsonFile(objMVFeatureLayer, strLayerId, strClearText, 0)
            Case Else
        End Select

        Dim strTitle As String = StringHelpers.GetLanguageText(objProject.Language, "ZoomTo/Title") + " " + objMVFeatureLayer.Name

        objWrite.WriteLine("<div id=""MVzoomObjects" & intCount & """ style=""margin-bottom:5px"" data-dojo-type=""dijit/TitlePane"" data-dojo-props=""title:'" & objMVFeatureLayer.Name & "',toggleable:false"">")


        Dim strStoreName As String = strLayerId.Replace("-", "_") & "Store"
        Dim strStore As String = ",store: " & strStoreName
        Dim strChangeAction As String = "function() { mv_selectDependent(this," & intCount & "); }"

        Dim intThemeNumber As Integer = -1
        Dim intFieldCount As Integer = -1
        Dim strSelectString As String = StringHelpers.GetLanguageText(objProject.Language, "ZoomTo/Select")

        ' Only the select at list position 0 gets the store, and every later select is written
        ' disabled. A -1 entry writes nothing but still advances the position, so indexes 4, -1, 7
        ' in pane 2 give MVselectDependent2_0 with the store and MVselectDependent2_1 disabled.
        For Each intID As Integer In objMVFeatureLayer.ZoomtoFieldIndex
            intFieldCount = intFieldCount + 1
            If intID <> -1 Then
                If intFieldCount > 0 Then strStore = ",disabled:true"
                Dim strAliasName As String = objMVFeatureLayer.GetField(intID).AliasName
                intThemeNumber += 1
                objWrite.WriteLine(strAliasName & ":<br/><select class=""MVselect"" data-dojo-type=""dijit/form/FilteringSelect"" data-dojo-props=""required:false, value:'', placeHolder:'" & strSelectString & "', searchAttr: 'name'" + strStore + ", onChange:" + strChangeAction + """ id=""MVselectDependent" & intCount & "_" & intThemeNumber & """, style=""width:100%;margin-bottom:5px""></select><br/>")
            End If
        Next
        objWrite.WriteLine("</div>")
    End Sub

    ''' <summary>
    ''' Writes the store data for the first zoom field and returns that field's type. An existing
    ''' file is kept unread and only the type is taken from the layer, falling back to String when
    ''' the field is not found.
    ''' </summary>
    Private Function WriteJsonFile(objMVFeatureLayer As MVFeatureLayer, strLayerID As String, strClearText As String, intID As Integer) As esriFieldType
        ' Static, so it keeps its value between calls on this instance; it is passed to
        ' GetUniqueValues and returned when the file is newly written.
        Static FieldType As esriFieldType = esriFieldType.esriFieldTypeString
        Dim strFileName As String = Path.Combine(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathEmbfiles), strLayerID & "_json.js")
        If File.Exists(strFileName) Then
            Dim objField As IField = AOHelpers.GetField(objMVFeatureLayer.Layer, objMVFeatureLayer.ZoomtoFieldIndex(0))
            If Not objField Is Nothing Then
                FieldType = objField.Type
                Return FieldType
            End If
            FieldType = esriFieldType.esriFieldTypeString
            Return FieldType
        End If

        Dim blnHyperlink As Boolean = False
        Dim strHyperlink As String = String.Empty
        ' When the zoom field is also the hyperlink field, each item gets a value of the form
        ' url:text;caption, where the caption is the language text for hyperlinks.
        If objMVFeatureLayer.HyperlinkFieldIndex = objMVFeatureLayer.ZoomtoFieldIndex(0) Then
            blnHyperlink = True
            Dim objDefinition As MVProject = ProjectFactory.GetProject()
            strHyperlink = ";" & StringHelpers.GetLanguageText(objDefinition.Language, "ObjectInformation/Hyperlink")
        End If

        Dim lstValues As List(Of String) = objMVFeatureLayer.GetUniqueValues(objMVFeatureLayer.ZoomtoFieldIndex(0), FieldType)

        Using swNew As StreamWriter = New StreamWriter(strFileName, False, IOHelpers.GetEncoding(EncodingEnum.EncodingUTf8))
            With swNew
                .Write("{")
                .Write("""identifier"": ""name"",")
                .Write("""items"" : [")
                ' The optional clear entry comes first; without clear text the list starts
                ' directly with the values.
                If Not String.IsNullOrEmpty(strClearText) Then
                    .Write("{")
                    .Write("""name"":""" & strClearText & """,")
                    .Write("""value"":""" & "MVClearSelection" + intID.ToString() & """")
                    .Write("}")
                End If

                Dim intMax = 0
                For Each strItem In lstValues
                    ' Blank values are skipped and do not count toward intMax, so commas fall only
                    ' between written items: clear text with values A, blank and B gives the items
                    ' clear, A and B.
                    If Not String.IsNullOrEmpty(strItem.Trim()) Then
                        ' Backslashes are escaped before quotes so the backslashes added for
                        ' quotes are not doubled.
                        strItem = strItem.Replace("\", "\\")
                        strItem = strItem.Replace("""", "\""")
                        intMax = intMax + 1
                        If intMax > 1 Or Not String.IsNullOrEmpty(strClearText) Then .Write(",")
                        .Write("{")


                        If blnHyperlink Then
                            .Write("""name"":""" & strItem.Trim() & """,")
                            Dim strValue As String = "url:" + strItem.Trim() + strHyperlink
                            .Write("""value"": """ & strValue & """")

                        Else
                            .Write("""name"":""" & strItem.Trim() & """")
                        End If

                        .Write("}")
                    End If
                Next
                .Write("]}")
            End With
            swNew.Close()
        End Using
        Return FieldType
    End Function


End Class

End Namespace

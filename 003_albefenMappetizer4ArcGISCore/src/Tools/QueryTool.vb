' Collects the feature layers to be queried and writes a browser query builder for them, with the
' controls wired to mv_Query JavaScript functions. Save first calls WriteUniqueValues, which
' writes a fields file and a values file of HTML fragments per layer into the embedded-files
' folder. Save then writes the query form to the page writer. SaveSingleLayer adds a script call
' that preselects the layer when the project has exactly one query layer, and SaveCss writes the
' matching styles. A shared-geometry layer is identified by its shared layer ID, falling back to
' its own ID, and Save, SaveSingleLayer and WriteUniqueValues all resolve it the same way. Reset
' and AddLayer fill the list that IsActivated and the writers read.
Imports ESRI.ArcGIS.Geodatabase
Imports System.IO
Imports System.Text

Imports albefen.Mappetizer4ArcGIS.Core.ConvertExtensions
Imports albefen.Mappetizer4ArcGIS.Core.Attributes
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Management

Namespace Tools
''' <summary>
''' Its activation state is derived from the layer list rather than stored.
''' </summary>
Friend Class QueryTool
    Inherits BaseTool

    ''' <summary>
    ''' Holds the layers in the order added, which is the order of the selector options and of file
    ''' writing; AddLayer does not filter duplicates.
    ''' </summary>
    Private _lstQueryLayers As New List(Of MVFeatureLayer)

    ''' <summary>
    ''' Rebuilt on every read, and each build fetches the current project from ProjectFactory for
    ''' its language.
    ''' </summary>
    Public ReadOnly Property HelpString As String
        Get
            HelpString = CreateHelpString()
        End Get
    End Property

    ''' <summary>
    ''' True as soon as one layer is added; the setter discards the value, so only AddLayer and
    ''' Reset change it.
    ''' </summary>
    Public Overrides Property IsActivated As Boolean
        Get
            IsActivated = Me._lstQueryLayers.Count > 0
        End Get
        Set(value As Boolean)

        End Set
    End Property

    ''' <summary>
    ''' Call before collecting layers for a new export, otherwise the previous export's layers are
    ''' still written.
    ''' </summary>
    Friend Sub Reset()
        _lstQueryLayers.Clear()
    End Sub

    Friend Sub AddLayer(ByVal objMVFLayer As MVFeatureLayer)
        _lstQueryLayers.Add(objMVFLayer)
    End Sub

    ''' <summary>
    ''' Does nothing when no layer was added. Otherwise the fragment files are written before any
    ''' HTML reaches htmlWriter.
    ''' </summary>
    Public Sub Save(ByVal htmlWriter As StreamWriter, ByVal exportProject As MVProject)
        Dim write As StreamWriter
        Dim margin As String

        If IsActivated Then
            exportProject.DoMessaging("Write data for query tool", False)
            Me.WriteUniqueValues(exportProject)
            exportProject.DoMessaging("Write data for query tool", False)

            ' Aliases the caller's writer; setting it to Nothing at the end only drops this
            ' reference and leaves the stream open for the caller.
            write = htmlWriter
            ' The layer dropdown appears only for two or more layers. A single layer is shown as a
            ' caption row instead, and SaveSingleLayer selects it by script.
            If _lstQueryLayers.Count > 1 Then
                margin = String.Empty
                margin = "style=""margin-top:10px;margin-right:3px;"""
                write.WriteLine("<form name=""MVqueryLayer"" " & margin & ">")
                write.WriteLine("<select data-dojo-type=""dijit/form/Select"" class=""MVselect MVselLabel"" style=""width:100%;"" data-dojo-props=""name:'MVlistQueryLayer', onChange:function(){ mv_Query.layerSelect(this.value);}"">")
                ' A disabled, preselected placeholder means no layer is active until the user
                ' picks one, so onChange fires on the first real choice.
                write.WriteLine("<option disabled=""disabled"" value="""" selected>Layer...</option>")

                For Each objLayer As MVFeatureLayer In _lstQueryLayers
                    Dim layerId = objLayer.ID
                    ' Shared-geometry layers use the shared layer's ID when the project has shared
                    ' layers. An empty lookup result falls back to the layer's own ID.
                    If objLayer.SharedGeometryType <> SharedGeometryEnum.SharedGeomNothing And exportProject.SharedLayers IsNot Nothing Then
                        layerId = exportProject.SharedLayers.GetSharedLayerIDForLayer(objLayer)

                        If String.IsNullOrEmpty(layerId) Then layerId = objLayer.ID
                    End If

                    ' The option value is the ID that mv_Query.layerSelect receives through the
                    ' select's onChange.
                    write.WriteLine("<option value=""" & layerId & """>" & objLayer.Name & "</option>")

                Next objLayer

                write.WriteLine("</select>")
                write.WriteLine("</form>")
            End If

            ' Submitting the form, for example with Enter in the expression box, runs the same
            ' non-zooming query as the Select button, and the handler's return value is returned
            ' to the browser.
            write.WriteLine("<form name=""MVquery"" onsubmit=""return mv_Query.doQuery(false);"">")
            write.WriteLine("<table class=""query"" style=""width:100%"">")
            ' The caption row replaces the dropdown for the one-layer case.
            If _lstQueryLayers.Count = 1 Then
                write.WriteLine("<tr class=""query"">")
                write.WriteLine("<td colspan=""3"" class=""query"">")
                write.WriteLine(_lstQueryLayers(0).Name)
                write.WriteLine("</td>")
                write.WriteLine("</tr>")
            End If
            write.WriteLine("<tr class=""query"">")
            write.WriteLine("<td class=""query"" style=""width:33.33%"">" & StringHelpers.GetLanguageText(exportProject.Language, "QueryBuilder/Fields") & "</td>")
            write.WriteLine("<td class=""query"" style=""width:135px"">" & StringHelpers.GetLanguageText(exportProject.Language, "QueryBuilder/Operators") & "</td>")
            write.WriteLine("<td class=""query"" style=""width:*"">" & StringHelpers.GetLanguageText(exportProject.Language, "QueryBuilder/Values") & "</td>")
            write.WriteLine("</tr>")
            write.WriteLine("<tr class=""query"">")
            write.WriteLine("<td class=""query"">")
            ' Empty containers in the page; the field and value select lists are written
            ' separately to the fragment files by WriteUniqueValues.
            write.WriteLine("<div id=""MVqueryFields""></div>")
            write.WriteLine("</td>")
            write.WriteLine("<td class=""query"">")
            write.WriteLine("<nobr>")
            ' Each button passes its SQL token padded with spaces to mv_Query.sqlOperator. Labels
            ' use entities such as &lt; because they are element content, while the tokens sit
            ' inside a quoted attribute.
            write.WriteLine("<span class=""query0""><button data-dojo-type=""dijit/form/Button"" data-dojo-props=""onClick:function(){ mv_Query.sqlOperator(' = '); }"">" + "=" + "</button></span>")
            write.WriteLine("<span class=""query0""><button data-dojo-type=""dijit/form/Button"" data-dojo-props=""onClick:function(){ mv_Query.sqlOperator(' <> '); }"">" + "&lt;&gt;" + "</button></span>")
            write.WriteLine("<span class=""query0""><button data-dojo-type=""dijit/form/Button"" data-dojo-props=""onClick:function(){ mv_Query.sqlOperator(' like '); }"">" + "like" + "</button></span>")
            write.WriteLine("</nobr><br>")
            write.WriteLine("<nobr>")
            write.WriteLine("<span class=""query0""><button data-dojo-type=""dijit/form/Button"" data-dojo-props=""onClick:function(){ mv_Query.sqlOperator(' > '); }"">" + "&gt;" + "</button></span>")
            write.WriteLine("<span class=""query0""><button data-dojo-type=""dijit/form/Button"" data-dojo-props=""onClick:function(){ mv_Query.sqlOperator(' >= '); }"">" + "&gt;=" + "</button></span>")
            write.WriteLine("<span class=""query0""><button data-dojo-type=""dijit/form/Button"" data-dojo-props=""onClick:function(){ mv_Query.sqlOperator(' and '); }"">" + "and" + "</button></span>")
            write.WriteLine("</nobr><br>")
            write.WriteLine("<nobr>")
            write.WriteLine("<span class=""query0""><button data-dojo-type=""dijit/form/Button"" data-dojo-props=""onClick:function(){ mv_Query.sqlOperator(' < '); }"">" + "&lt;" + "</button></span>")
            write.WriteLine("<span class=""query0""><button data-dojo-type=""dijit/form/Button"" data-dojo-props=""onClick:function(){ mv_Query.sqlOperator(' <= '); }"">" + "&lt;=" + "</button></span>")
            write.WriteLine("<span class=""query0""><button data-dojo-type=""dijit/form/Button"" data-dojo-props=""onClick:function(){ mv_Query.sqlOperator(' or '); }"">" + "or" + "</button></span>")
            write.WriteLine("</nobr><br>")
            write.WriteLine("<nobr>")
            write.WriteLine("<span class=""query0""><button data-dojo-type=""dijit/form/Button"" data-dojo-props=""onClick:function(){ mv_Query.sqlOperator(' ( '); }"">" + "(" + "</button></span>")
            write.WriteLine("<span class=""query0""><button data-dojo-type=""dijit/form/Button"" data-dojo-props=""onClick:function(){ mv_Query.sqlOperator(' ) '); }"">" + ")" + "</button></span>")
            write.WriteLine("<span class=""query0""><button data-dojo-type=""dijit/form/Button"" data-dojo-props=""onClick:function(){ mv_Query.sqlOperator(' % '); }"">" + "%" + "</button></span>")
            write.WriteLine("</nobr>")
            write.WriteLine("</td>")
            write.WriteLine("<td class=""query"">")
            write.WriteLine("<div id=""MVqueryValues""></div>")
            write.WriteLine("</td>")
            write.WriteLine("</tr>")
            write.WriteLine("<tr class=""query"">")
            write.WriteLine("<td colspan=""3"" class=""query"" style=""vertical-align:bottom"">" & "&nbsp;<br />")
            write.WriteLine("")
            write.WriteLine(StringHelpers.GetLanguageText(exportProject.Language, "QueryBuilder/QueryExpression") & "&nbsp;&nbsp;<a href=""javascript:mv_Query.help();""><i class=""fa fa-question MVfa-but""></i></a></td>")
            write.WriteLine("</tr>")
            write.WriteLine("<tr class=""query"">")
            write.WriteLine("<td colspan=""3"" class=""query"">")
            ' The visible expression box runs mv_Query.test on change and mv_Query.writeStatus on
            ' click; the hidden SQLEingabe field starts empty.
            write.WriteLine("<input class=""MVqInput"" data-dojo-type=""dijit/form/TextBox"" data-dojo-props=""name:'TextEingabe', onChange:function(){ mv_Query.test(); }, onClick:function(){ mv_Query.writeStatus(); }"">")
            write.WriteLine("<input type=""hidden"" name=""SQLEingabe"" value="""">" & "<br />&nbsp;<br />")
            write.WriteLine("<nobr>")
            ' doQuery(true) is the zooming variant and doQuery(false) only selects; Clear calls
            ' mv_Query.clear.
            write.WriteLine("<button data-dojo-type=""dijit/form/Button"" data-dojo-props=""onClick:function(){ mv_Query.doQuery(true); }"">" & StringHelpers.GetLanguageText(exportProject.Language, "QueryBuilder/ZoomToSelect") & "</button>")
            write.WriteLine("<button data-dojo-type=""dijit/form/Button"" data-dojo-props=""onClick:function(){ mv_Query.doQuery(false); }"" >" & StringHelpers.GetLanguageText(exportProject.Language, "QueryBuilder/Select") & "</button>")
            write.WriteLine("<button data-dojo-type=""dijit/form/Button"" data-dojo-props=""onClick:function(){ mv_Query.clear(); }"" >" & StringHelpers.GetLanguageText(exportProject.Language, "QueryBuilder/Clear") & "</button>")
            write.WriteLine("</nobr>")
            write.WriteLine("</td>")
            write.WriteLine("</tr>")
            write.WriteLine("</table>")
            write.WriteLine("</form>")
            write = Nothing

            ' An empty message clears the status text set at the start.
            exportProject.DoMessaging(String.Empty, False)
        End If
    End Sub

    ''' <summary>
    ''' Counts the project's feature layers flagged HasQuery rather than _lstQueryLayers. It writes
    ''' a layerSelect call only when exactly one is found: one query layer gives a call with its ID,
    ''' two give nothing.
    ''' </summary>
    Public Sub SaveSingleLayer(ByVal htmlWriter As StreamWriter, ByVal exportProject As MVProject)
        Dim layerID As String = String.Empty
        Dim count As Integer = 0
        For Each objLayer As MVFeatureLayer In exportProject.Layers(LayerTypeEnum.LayerTypeFeature, True, True)
            If objLayer.HasQuery Then
                ' Only the first query layer's ID is resolved; later layers are only counted.
                If String.IsNullOrEmpty(layerID) Then
                    If objLayer.SharedGeometryType <> SharedGeometryEnum.SharedGeomNothing And exportProject.SharedLayers IsNot Nothing Then
                        layerID = exportProject.SharedLayers.GetSharedLayerIDForLayer(objLayer)
                        If String.IsNullOrEmpty(layerID) Then layerID = objLayer.ID
                    Else
                        layerID = objLayer.ID
                    End If
                End If
                count = count + 1
            End If
        Next objLayer

        If count = 1 Then htmlWriter.WriteLine("  mv_Query.layerSelect(""" & layerID & """);")
    End Sub

    ''' <summary>
    ''' The dojoTheme prefix applies only to the first rule, scoping MVqInput under the theme class.
    ''' The query table border takes its color from the main template. The writer is flushed but not
    ''' closed, so the caller still owns it.
    ''' </summary>
    Friend Sub SaveCss(ByVal write As StreamWriter, ByVal dojoTheme As String, ByVal mvProject As MVProject)
        write.WriteLine(dojoTheme & " .MVqInput { width:100%; padding-top:2px; padding-bottom:2px;}")
        write.WriteLine("#MVrectableContent {")
        write.WriteLine("  margin: 0 25px 5px 5px;")
        write.WriteLine("}")
        write.WriteLine("table.query  {")
        write.WriteLine("  border:" & mvProject.MainTemplate.BorderColor & " 2px solid;")
        write.WriteLine("  padding:6px;")
        write.WriteLine("  margin-top:10px;")
        write.WriteLine("  border-spacing:5px;")
        write.WriteLine("}")
        write.WriteLine("td.query { padding:0px;border:none }")
        write.WriteLine(".query0 .dijitButtonNode { width:2.6em }")
        write.WriteLine("tr.query { vertical-align:top }")
        write.WriteLine("select.query { width:100%; min-width:130px; font-size:1em; }")
        write.Flush()
    End Sub

    ''' <summary>
    ''' Builds localized help text in which "\n" stays a literal backslash-n, because Visual Basic
    ''' string literals have no escapes. Examples are interleaved with the language texts.
    ''' </summary>
    Private Function CreateHelpString() As String
        Dim mvProject As MVProject = ProjectFactory.GetProject()

        Dim sbHelp As New Text.StringBuilder()
        sbHelp.Append(StringHelpers.GetLanguageText(mvProject.Language, "QueryBuilder/QueryHelp1"))
        sbHelp.Append("\n")

        ' Accumulates one combined example across both field samples and is appended last, giving
        ' roughly [NumericField] >= 123.45 or [TextField] = "This is a text".
        Dim sbHelpHighlight As New Text.StringBuilder()
        Dim fieldName As String

        fieldName = "NumericField"
        Dim number As Double = 123.45
        sbHelp.Append("\n[" & fieldName & "] = " & number.ToXmlString(False) & "\n\n")
        sbHelpHighlight.Append("[" & fieldName & "] >= " & number.ToXmlString(False))

        fieldName = "TextField"
        Dim value As String = "This is a text"
        sbHelp.Append(StringHelpers.GetLanguageText(mvProject.Language, "QueryBuilder/QueryHelp2"))
        sbHelp.Append("\n\n[" & fieldName & "] = """ & value & """" & "\n\n")
        sbHelp.Append(StringHelpers.GetLanguageText(mvProject.Language, "QueryBuilder/QueryHelp3"))
        sbHelp.Append("\n" & StringHelpers.GetLanguageText(mvProject.Language, "QueryBuilder/QueryHelp4"))
        ' Substring(0, 7) of "This is a text" is "This is", so the wildcard example reads
        ' [TextField] like "This is%".
        sbHelp.Append("\n\n[" & fieldName & "] like """ & value.Substring(0, 7) & "%""" & "\n\n")

        sbHelp.Append(StringHelpers.GetLanguageText(mvProject.Language, "QueryBuilder/QueryHelp6"))
        sbHelpHighlight.Append(" or [" & fieldName & "] = """ & value & """")
        sbHelp.Append("\n\n" & sbHelpHighlight.ToString)

        Return sbHelp.ToString
    End Function

    ''' <summary>
    ''' For each layer without database access, writes two files named from the layer ID, each
    ''' opened with append False so reruns overwrite them. The fields file holds one option per
    ''' qualifying field, and the values file holds one hidden list per such field, keyed by the
    ''' same "f" plus index.
    ''' </summary>
    Private Sub WriteUniqueValues(ByVal objExportProject As MVProject)
        Dim sPath As String = ExportFactory.GetProjectPath(ExportPathEnum.ExportPathEmbfiles)
        ' Declared outside the layer loop and set only when a layer reports a hyperlink field; -1
        ' matches no field ID.
        Dim hyperlinkFieldIndex As Integer = -1
        Dim sEinstellungID As String
        Dim fieldType As esriFieldType
        For Each objLayer As MVFeatureLayer In _lstQueryLayers
            objExportProject.DoChangeProgressbar(objLayer.Name & ": Write data for query tool", 0)
            ' Database layers get no fields or values files.
            If objLayer.DatabaseAccess = DatabaseAccessEnum.DBAccessNone Then
                If objLayer.HyperlinkFieldIndex <> -1 Then hyperlinkFieldIndex = objLayer.HyperlinkFieldIndex
                Dim alField As New List(Of Integer)
                Dim alNoKeys As New List(Of Integer)

                Dim strLayerID As String = objLayer.ID
                If objLayer.SharedGeometryType <> SharedGeometryEnum.SharedGeomNothing And objExportProject.SharedLayers IsNot Nothing Then
                    strLayerID = objExportProject.SharedLayers.GetSharedLayerIDForLayer(objLayer)
                    If String.IsNullOrEmpty(strLayerID) Then strLayerID = objLayer.ID
                End If

                ' A layer ID of L3 gives L3queryfields.html and L3queryvalues.html.
                sEinstellungID = strLayerID & "query"
                Dim lstUniques As New Dictionary(Of String, List(Of String))
                Dim strWriteFile As String = Path.Combine(sPath, sEinstellungID & "fields.html")
                Using objWrite As New StreamWriter(strWriteFile, False, IOHelpers.GetEncoding(EncodingEnum.EncodingUTF8WithoutBOM))
                    objWrite.WriteLine("<select name=""fields"" size=""6"" class=""query"" onclick=""mv_Query.sqlField(this)"">")
                    ' Counts every field, skipped ones included, so keys follow the position in
                    ' objLayer.Fields rather than objField.ID and may have gaps such as f0, f2.
                    Dim fieldIndex As Integer = 0
                    Dim strFieldName As String = String.Empty
                    For Each objField As MVFieldInfo In objLayer.Fields

                        ' Progress is index*100/count minus 1: with 10 fields, index 0 reports -1
                        ' and index 5 reports 49. An empty field list skips the loop, so there is
                        ' no division by zero.
                        objExportProject.DoChangeProgressbar(objLayer.Name & ": Write data for query tool", CInt(((fieldIndex * 100) / objLayer.Fields.Count) - 1))
                        ' Fields are excluded if hidden or if they are the hyperlink field.
                        If objField.ID <> hyperlinkFieldIndex And objField.IsVisible Then
                            Dim lstUniqueValues As List(Of String) = objLayer.GetUniqueValues(objField.ID, fieldType)
                            ' A field with no unique values gets neither an option nor a values
                            ' list.
                            If lstUniqueValues.Count > 0 Then
                                strFieldName = objField.AliasName
                                objWrite.WriteLine("<option value=""f" & fieldIndex & """>[" & strFieldName & "]</option>")

                                ' Keys cannot collide because fieldIndex rises every pass, and
                                ' each layer gets a fresh dictionary.
                                lstUniques.Add("f" & fieldIndex, lstUniqueValues)
                            End If
                        End If
                        fieldIndex = fieldIndex + 1
                    Next objField

                    objWrite.WriteLine("</select>")
                    objWrite.Flush()
                    objWrite.Close()
                End Using

                strWriteFile = Path.Combine(sPath, sEinstellungID & "values.html")
                Using objWrite As New StreamWriter(strWriteFile, False, IOHelpers.GetEncoding(EncodingEnum.EncodingUTF8WithoutBOM))
                    ' A visible empty list with id f-1, shown before any field is chosen.
                    objWrite.WriteLine("<div id=""f-1"" style=""display:inline"">")
                    objWrite.WriteLine("<select size=""6"" class=""query"">")
                    objWrite.WriteLine("</select>")
                    objWrite.WriteLine("</div>")

                    For Each kvp As KeyValuePair(Of String, List(Of String)) In lstUniques
                        Dim lstValues As List(Of String) = kvp.Value
                        Dim uniqueValuesCount As Integer = lstValues.Count
                        ' Each div id equals an option value in the fields file, so option f2
                        ' pairs with div f2, hidden until selected.
                        objWrite.WriteLine("<div id=""" & kvp.Key & """ style=""display:none"">")
                        objWrite.WriteLine("<select size=""6"" class=""query"" onclick=""mv_Query.sqlValue(this)"">")
                        For index As Integer = 0 To uniqueValuesCount - 1
                            Dim sUniqueValue As String = lstValues(index)
                            ' Numeric values are written bare. Text goes through
                            ' CheckQuerySonderzeichen and is then quoted: abc becomes "abc", and a
                            ' value still containing a double quote, such as a"b, becomes
                            ' 'a&quot;b'.
                            If Not ConvertHelpers.IsNumeric(sUniqueValue) Then
                                sUniqueValue = StringHelpers.CheckQuerySonderzeichen(sUniqueValue)
                                Dim sAnf As String = Chr(34)
                                If sUniqueValue.Contains(Chr(34)) Then
                                    sAnf = "'"
                                End If
                                ' The quote check comes before encoding because encoding turns a
                                ' double quote into &quot;. The quotes are added after encoding so
                                ' they stay literal.
                                sUniqueValue = System.Web.HttpUtility.HtmlEncode(sUniqueValue)
                                sUniqueValue = sAnf & sUniqueValue & sAnf
                            End If

                            ' Options follow the order in which GetUniqueValues returned the
                            ' values.
                            objWrite.WriteLine("<option>" & sUniqueValue & "</option>")
                        Next index
                        objWrite.WriteLine("</select>")
                        objWrite.WriteLine("</div>")
                    Next

                    objWrite.Flush()
                    objWrite.Close()
                End Using
            End If
        Next objLayer
    End Sub
End Class

End Namespace

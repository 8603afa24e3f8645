' Generates a JavaScript file for an exported web map from the settings of an MVProject: either
' the main page's variables.js or the print page's print.js. Save opens the file and calls the
' private writers in a fixed order: global variables, Dojo requires, the dojo.addOnLoad body, then
' the definitions of mv_DocSettings, mv_MapSettings, mv_initializeLegend, mv_ScalebarSettings,
' mv_initializeSettings, mv_initializeSettings2 and two user hook functions. Every writer shares
' one StreamWriter and reads Project, branching on blnPrintPage so the print variant leaves out
' toolbars, searches, event connects and the require error wrapper. Some pieces are split across
' writers and must stay in step, such as hideLoader, which is defined among the requires and
' called from mv_initializeSettings2. GetOpacityLayers and GetRadioLayers walk group layers
' recursively and collect layer IDs as JSON fragments.
Imports albefen.Mappetizer4ArcGIS.Core.Coretools
Imports albefen.Mappetizer4ArcGIS.Core.Helpers.AOHelpers
Imports albefen.Mappetizer4ArcGIS.Core.Helpers.StringHelpers
Imports albefen.Mappetizer4ArcGIS.Core.Helpers.IOHelpers
Imports albefen.Mappetizer4ArcGIS.Core.Layers

Namespace Html
    ''' <summary>
    ''' Turns one project into one script file; holds no state beyond the two properties, so the
    ''' same instance can write both the main and the print variant by calling Save twice.
    ''' </summary>
    Friend Class JavascriptExport

        ''' <summary>
        ''' Target directory for the script; Save combines it with a fixed file name, so both
        ''' variants land side by side in the same folder.
        ''' </summary>
        Friend Property ExportFolder As String
        ''' <summary>
        ''' Source of every setting written; each writer dereferences it directly, so it must be
        ''' assigned before Save is called.
        ''' </summary>
        Friend Property Project As MVProject

        ''' <summary>
        ''' Saves the variables js file.
        ''' </summary>
        ''' <param name="blnPrintPage">If set to <c>true</c> will be a btn link with print.js, otherwise variables.js.</param>
        Friend Sub Save(blnPrintPage As Boolean)
            ' Only the file name depends on blnPrintPage; the content differences come from the
            ' flag being passed on to the individual writers.
            Dim strFilePath As String

            If blnPrintPage Then
                strFilePath = IO.Path.Combine(ExportFolder, "print.js")
            Else
                strFilePath = IO.Path.Combine(ExportFolder, "variables.js")
            End If

            ' The second argument False makes the writer overwrite any earlier export instead of
            ' appending to it; the encoding comes from the shared GetEncoding helper.
            Using objWrite As New IO.StreamWriter(strFilePath, False, GetEncoding(EncodingEnum.EncodingUTf8))
                Dim strText As String
                ' The first line of the output is a JavaScript comment built from the license
                ' author, the product name, the short version and the local time of the export.
                strText = "// Author: " & My.Settings.LicenseAuthor & "/Creator: " & My.Application.Info.ProductName & " " & CurrentSoftwareVersionShort()
                strText = strText & " by albefen (http://www.mapvendor.example); " & My.Computer.Clock.LocalTime.ToString
                objWrite.WriteLine(strText)

                'Objectes we need global in this file
                WriteGlobalJSObects(objWrite)

                'Dojo:
                WriteDijitRequire(objWrite, blnPrintPage)      'Wir brauchen für die Visualisierung
                ' Requires must be emitted before the addOnLoad block so that the Dojo modules are
                ' requested before the onload callback is registered.
                WriteAddOnLoad(objWrite, blnPrintPage)

                'Doc-, Map-, Scalebar- and Toolbarsettings
                WriteDocSettings(objWrite, blnPrintPage)
                ' The remaining writers only define named functions, so their order in the file
                ' does not decide when they run; the page's scripts call them by name.
                WriteMapSettings(objWrite)
                WriteInitializeLegend(objWrite)
                WriteScalebarSettings(objWrite)

                'Internals
                WriteInitializeSettings(objWrite, blnPrintPage)
                WriteInitializeSettings2(objWrite, blnPrintPage)

                ' User hooks are written last so that the part meant for hand editing sits at the
                ' end of the file.
                WriteUserFunctions(objWrite)

                objWrite.Flush()
                objWrite.Close()
            End Using
        End Sub

        ''' <summary>
        ''' Emits dojo.require calls for exactly the widgets the project uses; on main pages the
        ''' calls are wrapped in a try/catch so that a failing require shows a help text instead of
        ''' stopping the script.
        ''' </summary>
        Private Sub WriteDijitRequire(objWrite As IO.StreamWriter, blnPrintPage As Boolean)
            ' Records whether dojox.gfx was already required for legend shapes, so the chart block
            ' below does not request it a second time.
            Dim blnChartDone As Boolean

            ' Opens the try block; the matching catch is written near the end of the main-page
            ' branch, so both depend on the same blnPrintPage condition and must be changed
            ' together.
            If Not blnPrintPage Then objWrite.WriteLine("try {")

            'TitlePane always included
            objWrite.WriteLine("dojo.require(""dijit/TitlePane"");")

            'Shapeforms by legends
            blnChartDone = False
            ' Legend shape rendering from database settings needs dojox.gfx on both main and print
            ' pages, which is why this check sits outside the main-page branch.
            If Project.DatabaseSettings.IsActivated And Project.DatabaseSettings.HasLegendRendering(Project) Then
                objWrite.WriteLine("dojo.require(""dojox.gfx"");")
                blnChartDone = True
            End If

            'only for main pages!
            If Not blnPrintPage Then
                With objWrite
                    'in Toolbar:
                    .WriteLine("dojo.require(""dijit/form/TextBox"");")
                    .WriteLine("dojo.require(""dijit/form/Textarea"");")

                    .WriteLine("dojo.require(""dojo.parser"");")
                    .WriteLine("dojo.require(""dijit/layout/BorderContainer"");")
                    .WriteLine("dojo.require(""dijit/layout/ContentPane"");")
                    .WriteLine("dojo.require(""dijit/layout/TabContainer"");")

                    ' The accordion theme also needs a menu widget; addOnLoad later parses the
                    ' page and calls mv_mobileInit for the same theme.
                    If Project.MainTemplate.ContainerTheme = ContainerThemeEnum.AccordionContainer Then
                        .WriteLine("dojo.require(""dijit/layout/AccordionContainer"");")
                        .WriteLine("dojo.require(""dijit/Menu"");")
                    End If

                    .WriteLine("dojo.require(""dijit/form/Button"");")
                    .WriteLine("dojo.require(""dijit/form/Select"");")
                    .WriteLine("dojo.require(""dijit/Toolbar"");")

                    'Autocomplete functionality
                    If Project.ZoomTo.IsActivated Or Project.ParcelSearch.IsActivated Then
                        .WriteLine("dojo.require(""dojo.data.ItemFileReadStore"");")
                        .WriteLine("dojo.require(""dijit/form/FilteringSelect"");")
                    End If

                    ' Routing also needs the item store, so with autocomplete and routing both
                    ' active the same module is required twice.
                    If Project.HasWebService(WebServiceTypeEnum.WebServiceTypeRouting) Then
                        .WriteLine("dojo.require(""dijit/form/RadioButton"");")
                        .WriteLine("dojo.require(""dojo.data.ItemFileReadStore"");")
                    End If

                    ' A combo box is only needed when the user can type a new map scale.
                    If Project.ScalingTool.MapscaleChangeable Then
                        .WriteLine("dojo.require(""dijit/form/ComboBox"");")
                    End If

                    'Charts components
                    If Project.HasDatagraphs Or Project.HasIdentifiesAsChart Then
                        .WriteLine(String.Empty)
                        .WriteLine("dojo.require(""dojox.charting.Chart2D"");")
                        .WriteLine("dojo.require(""dojox.charting.Theme"");")
                        .WriteLine("dojo.require(""dojox.color.Palette"");")
                        .WriteLine("dojo.require(""dojox.charting.action2d.Tooltip"");")
                        .WriteLine("dojo.require(""dojox.charting.action2d.Highlight"");")
                        .WriteLine("dojo.require(""dojox.charting.action2d.MoveSlice"");")
                        .WriteLine("dojo.require(""dojox.charting.action2d.Magnify"");")
                        If Not blnChartDone Then .WriteLine("dojo.require(""dojox.gfx"");")
                    End If

                    If Project.LegendTemplate.IsActivated Then
                        .WriteLine("dojo.require(""dijit/form/CheckBox"");")
                    End If

                    'There are widgets for the opacity-sliders
                    If Project.SharedLayers.IsActivated And Project.SharedLayers.HasSliders Then
                        .WriteLine("dojo.require(""dijit/form/Slider"");")
                    End If

                    'If TOC:
                    If Not String.IsNullOrEmpty(Project.SiteInfo.LegendTextPath) Then
                        .WriteLine("dojo.require(""dijit/layout/LinkPane"");")
                    End If

                    'Zoom-To
                    If Project.ZoomTo.IsActivated And Project.ZoomTo.Advanced Then
                        .WriteLine("dojo.require(""dijit/DropDownMenu"");")
                        .WriteLine("dojo.require(""dijit/PopupMenuItem"");")
                    End If

                    'error handling for every IE
                    If Not blnPrintPage Then
                        objWrite.WriteLine("} catch (e) {")
                        ' Only this one error number produces a message, which is the localized
                        ' local-start help; any other exception is caught and ignored, so the rest
                        ' of the script still runs.
                        objWrite.WriteLine("  if (e.number == -2146827850) {")
                        objWrite.WriteLine("    aText = """ & GetLanguageText(Project.Language, "Help/LocalStartHelp") & """;")
                        objWrite.WriteLine("    try {")
                        ' mv_alert is tried first, and the browser's alert is the fallback if that
                        ' call throws.
                        objWrite.WriteLine("      mv_alert(aText);")
                        objWrite.WriteLine("    } catch (e) {")
                        objWrite.WriteLine("      alert(aText);")
                        objWrite.WriteLine("    }")
                        objWrite.WriteLine("  }")
                        objWrite.WriteLine("}")
                    End If

                    ' hideLoader is defined only on main pages with a preloader, matching the
                    ' condition under which mv_initializeSettings2 calls it.
                    If Project.MainTemplate.UsePreloader Then
                        objWrite.WriteLine("// our fancy preloader-hider-function:")
                        objWrite.WriteLine("var hideLoader = function(){")
                        objWrite.WriteLine("  dojo.fadeOut({")
                        ' The node id must match the preloader element in the page; after the 1500
                        ' ms fade the node is also hidden with display none so it stops covering
                        ' the map.
                        objWrite.WriteLine("    node:""MVpreloader"",")
                        objWrite.WriteLine("    duration:1500,")
                        objWrite.WriteLine("    onEnd: function(){")
                        objWrite.WriteLine("      dojo.style(""MVpreloader"", ""display"", ""none"");")
                        objWrite.WriteLine("    }")
                        objWrite.WriteLine("  }).play();")
                        objWrite.WriteLine("}")
                    End If

                    objWrite.WriteLine(String.Empty)
                End With
            End If
        End Sub

        ''' <summary>
        ''' Declares page-wide variables at the top of the file so later functions can assign them;
        ''' mv_initializeSettings fills mv_Query with a new QueryBuilder.
        ''' </summary>
        Private Sub WriteGlobalJSObects(objWrite As IO.StreamWriter)
            If Project.Query.IsActivated Then objWrite.WriteLine("var mv_Query = null;")
            If Project.Gazetteer.IsActivated Then objWrite.WriteLine("var mv_Gazetteer = null;")
        End Sub

        ''' <summary>
        ''' Writes the dojo.addOnLoad callback, which embeds the overview and map SVG documents,
        ''' writes legend settings and event connections, and finally calls mv_checkLoaded.
        ''' </summary>
        Private Sub WriteAddOnLoad(objWrite As IO.StreamWriter, blnPrintPage As Boolean)
            With objWrite
                .WriteLine("dojo.addOnLoad(function() {")
                .WriteLine("  //Do not delete or change this function")

                ' For the accordion theme the mobile setup runs first and dojo.parser.parse builds
                ' the declared widgets before anything else in the callback uses them.
                If Project.MainTemplate.ContainerTheme = ContainerThemeEnum.AccordionContainer Then
                    .WriteLine("  mv_mobileInit();")
                    .WriteLine("  dojo.parser.parse();")
                End If

                'For browsers, not a Firefox:
                If Not blnPrintPage Then
                    ' Browser check runs only outside Firefox and only when the page is opened
                    ' locally; IE below 9, IE or Edge, and Chrome each get their own localized
                    ' help text, and other browsers leave aText undefined so no message is shown.
                    .WriteLine("  if (!dojo.isFF) {")
                    .WriteLine("    var aText;")
                    .WriteLine("    if (mv_localUsage()) {")
                    .WriteLine("      if (mv_oExists(dojo.isIE) && dojo.isIE < 9) {")
                    .WriteLine("          aText = """ & GetLanguageText(Project.Language, "Help/IE8Support") & """;")
                    .WriteLine("      } else if (mv_isIE() || mv_isEdge()) {")
                    .WriteLine("          aText = """ & GetLanguageText(Project.Language, "Help/LocalStartHelp") & """;")
                    .WriteLine("      } else if (dojo.isChrome) {")
                    .WriteLine("          aText = """ & GetLanguageText(Project.Language, "Help/LocalStartHelpChrome") & """;")
                    .WriteLine("      }")
                    .WriteLine("    }")
                    .WriteLine("    if (aText) {")
                    .WriteLine("      try {")
                    .WriteLine("        mv_alert(aText);")
                    .WriteLine("      } catch (e) {")
                    .WriteLine("        alert(aText);")
                    .WriteLine("      }")
                    .WriteLine("    }")
                    .WriteLine("  }")
                End If

                'Legend
                If Project.LegendTemplate.IsActivated Then
                    .WriteLine("  var leg;")

                    ' Walks every layer type; groups, inactive or invalid layers, graphics layers
                    ' and layers without a legend are skipped, and on the print page only legends
                    ' that can be expanded are written.
                    For Each objLay As MVLayer In Project.Layers(LayerTypeEnum.LayerTypeAllTypes, True, True)
                        If objLay.LayerType <> LayerTypeEnum.LayerTypeGroup AndAlso
                           (objLay.IsActiveAndValid And
                           objLay.LayerType <> LayerTypeEnum.LayerTypeGraphics And
                           objLay.Legend IsNot Nothing) AndAlso
                           (objLay.Legend.CanExpanded Or Not blnPrintPage) Then

                            ' Rasters set to the shared slider (even without slider capability) write no legend settings
                            ' here.
                            If Not (objLay.LayerType = LayerTypeEnum.LayerTypeRaster AndAlso CType(objLay, MVRasterLayer).SharedGeometryType(True) = SharedGeometryEnum.SharedGeomAsSlider) Then
                                ' Write rather than WriteLine is used, so any line breaks in the
                                ' output come from the legend's own settings string.
                                objWrite.Write(objLay.Legend.GetJSSettings)
                            End If
                        End If
                    Next

                    .WriteLine(String.Empty)
                End If

                ' By default a second argument names the tools container; any search or routing
                ' tool clears it, so only the tab title is passed, e.g.
                ' mv_mobileHandleWidgets("Map") instead of
                ' mv_mobileHandleWidgets("Map","MVtoolsContainer").
                Dim strToolJSON As String = ",""MVtoolsContainer"""
                ' A zoom-to counts here only if it is not shown in the toolbar or is in advanced
                ' mode; a simple toolbar zoom-to keeps the tools container.
                If (Project.ZoomTo.IsActivated And (Not Project.ZoomTo.ShowInToolbar(Project) Or Project.ZoomTo.Advanced)) _
                 Or Project.Gazetteer.IsActivated _
                 Or Project.ParcelSearch.IsActivated _
                 Or Project.HasWebService(WebServiceTypeEnum.WebServiceTypeRouting) Then
                    strToolJSON = String.Empty
                End If
                If Not blnPrintPage Then
                    .WriteLine("  mv_mobileHandleWidgets(""" & GetLanguageText(Project.Language, "DojoDijit/TabMap") & """" & strToolJSON & ");")
                End If
                If Project.Overview.IsActivated Then
                    ' The overview SVG is embedded only when the page actually contains the
                    ' MVoverview element, so a template without it does not fail here.
                    .WriteLine("  if (dojo.byId(""MVoverview"") != null) {")
                    .WriteLine("    var over = mv_embedSVGNode(dojo.doc,""MVoverviewDoc"",""" & Project.Overview.Width.ToString & "px"",""" & Project.Overview.Height.ToString & "px"",""embfiles/overview.svg"");")
                    .WriteLine("    dojo.byId(""MVoverview"").appendChild(over);")
                    ' On main pages the frame's size is reset to auto so it follows the embedded
                    ' SVG of the configured width and height.
                    If Not blnPrintPage Then
                        .WriteLine("    var overFrame = dojo.byId(""MVoverviewFrame"");")
                        .WriteLine("    overFrame.setAttribute(""style"",""width:auto;height:auto;"");")
                    End If
                    .WriteLine("  }")
                    .WriteLine(String.Empty)
                End If
                ' Main pages let the map SVG size itself, while the print page stretches it to
                ' 100% of its container.
                Dim strSVGMapWidth As String = "auto"
                Dim strSVGMapHeight As String = "auto"
                If blnPrintPage Then
                    strSVGMapWidth = "100%"
                    strSVGMapHeight = "100%"
                End If
                .WriteLine("  var map = mv_embedSVGNode(dojo.doc,""MVmapDoc"",""" & strSVGMapWidth & """,""" & strSVGMapHeight & """,""embfiles/map.svg"");")
                .WriteLine("  dojo.byId(""MVmap"").appendChild(map);")
                .WriteLine(String.Empty)


                'DOJO connects
                If Not blnPrintPage Then WriteDojoConnect(objWrite)

                ' mv_checkLoaded is the last step, after both SVG documents have been appended.
                .WriteLine("  mv_checkLoaded();")
                ' Only the simple zoom-to, when IE runs the page locally, gets the local store
                ' setup.
                If Project.ZoomTo.IsActivated And Not Project.ZoomTo.Advanced Then
                    .WriteLine("  if (mv_isIE() && mv_localUsage()) {")
                    .WriteLine("    _mv_setIELocalStore();")
                    .WriteLine("  }")
                End If

                .WriteLine("});")
                .WriteLine(String.Empty)
            End With
        End Sub

        ''' <summary>
        ''' Writes the toolbar's own settings and the dojo.connect calls into the addOnLoad body; it
        ''' is called only for main pages.
        ''' </summary>
        Private Sub WriteDojoConnect(objWrite As IO.StreamWriter)
            Project.ToolbarTemplate.WriteJSDocSettings(objWrite, Project)

            With objWrite
                ' Datagraphs that are not always visible are built when their container is shown;
                ' the always-visible case is handled in mv_initializeSettings2 instead.
                If Project.HasDatagraphs And Not Project.MainTemplate.DatagraphsAlwaysVisible Then
                    ' With several graphs the container swaps between them, but only when shared
                    ' layers offer a combobox; otherwise nothing is connected.
                    If Project.DataGraphs(False).Count > 1 Then
                        If Project.SharedLayers.HasLayersInCombobox Then
                            .WriteLine("  dojo.connect(dijit.byId(""MVgraphContainer""),""onShow"",mv_swapDatagraph);")
                        End If
                    Else
                        ' With a single graph the hash is its layer ID followed by ",g0", e.g.
                        ' layer "L7" gives mv_makeDatagraph('L7,g0') on every onShow.
                        Dim strHash As String = Project.DataGraphs(False)(0).LayerID & ",g0"
                        .WriteLine("  dojo.connect(dijit.byId(""MVgraphContainer""),""onShow"",function() {mv_makeDatagraph('" & strHash & "');});")
                    End If
                End If
                ' Map resizing connects the body resize event and also watches the border
                ' container's splitter, so dragging the splitter resizes the map too.
                If Project.MapTemplate.ResizeMap Then
                    .WriteLine("  dojo.connect(dojo.byId(""body""),""onresize"",mv_resizeMap);")
                    .WriteLine("  mv_watchSplitter(dijit.byId(""MVborderContainer""));")
                End If
                .WriteLine(String.Empty)
            End With
        End Sub

        ''' <summary>
        ''' Writes mv_DocSettings, which sets the document language, colors, localized texts and the
        ''' CheckStatus string; texts are emitted only for the features the project uses.
        ''' </summary>
        Private Sub WriteDocSettings(objWrite As IO.StreamWriter, blnPrintPage As Boolean)
            Dim objSBr As New Text.StringBuilder
            ' Stays "false," on the print page even when the template resizes the map, so print
            ' output keeps a fixed map size.
            Dim strResizeMap As String = "false,"

            With objWrite
                .WriteLine("function mv_DocSettings() {")
                .WriteLine("  //Do not delete or change this function;")
                .WriteLine("  mv_Doc.Language = """ & Project.Language(True) & """;")

                'Toolbar- And other HTML Coulors
                objSBr.Append("  mv_Doc.userSettings(")
                ' The arguments are positional: background color, element background, highlight
                ' color, a second highlight color, toolbar color, resize flag and fullscreen
                ' toolbar flag, so their order must not change.
                objSBr.Append("""" & Project.MainTemplate.BackgroundColor & """,""" & Project.MainTemplate.BackgroundColorElements & """,""" & Project.MainTemplate.HighlightColor & """,")
                ' The second highlight color is orangered when the highlight is exactly "yellow"
                ' and yellow otherwise, so the two never carry the same color name.
                If (Project.MainTemplate.HighlightColor = "yellow") Then
                    objSBr.Append("""orangered"",")
                Else
                    objSBr.Append("""yellow"",")
                End If
                objSBr.Append("""" & Project.MainTemplate.ToolbarColor & """,")

                If Not blnPrintPage Then
                    If Project.MapTemplate.ResizeMap Then strResizeMap = "true,"
                End If
                objSBr.Append(strResizeMap)
                ' showToolbarInFullscreen is always passed as true.
                objSBr.Append("true") 'Set showToolbarInFullscreen
                objSBr.Append(");")
                .WriteLine(objSBr.ToString)

                'Mapdependent Language Settings
                .WriteLine("  mv_Doc.Texts[""IESupport""] = """ & GetLanguageText(Project.Language, "IndexFile/SVGSupportText") & """;")
                .WriteLine("  mv_Doc.Texts[""Flicker""] = """ & GetLanguageText(Project.Language, "ObjectInformation/HighlightRecord") & """;")
                .WriteLine("  mv_Doc.Texts[""Close""] = """ & GetLanguageText(Project.Language, "ObjectInformation/CloseButton") & """;")
                .WriteLine("  mv_Doc.Texts[""Hyperlink""] = """ & GetLanguageText(Project.Language, "ObjectInformation/Hyperlink") & """;")
                ' The "no record" text serves both query results and identify results; demo
                ' projects append a note to it.
                If Project.Query.IsActivated Or Project.HasIdentifies Then
                    If Project.IsInDemoMode Then
                        .WriteLine("  mv_Doc.Texts[""QueryNoRec""] = """ & GetLanguageText(Project.Language, "QueryBuilderResult/NoRecordFound") & " (Maybe due to the Demo Version.)"";")
                    Else
                        .WriteLine("  mv_Doc.Texts[""QueryNoRec""] = """ & GetLanguageText(Project.Language, "QueryBuilderResult/NoRecordFound") & """;")
                    End If
                End If
                If Project.HasTables Or Project.Query.IsActivated Then .WriteLine("  mv_Doc.Texts[""ExportExcel""] = """ & GetLanguageText(Project.Language, "AttributeTable/ExportExcel") & """;")

                If Project.Query.IsActivated Or Project.HasTableRelates Then
                    ' The spaces inside the quotes belong to the text: Rec1 is padded on both
                    ' sides and Rec2 gets a leading space and a trailing colon.
                    .WriteLine("  mv_Doc.Texts[""QueryRec1""] = "" " & GetLanguageText(Project.Language, "QueryBuilderResult/Rec1") & " "";")
                    .WriteLine("  mv_Doc.Texts[""QueryRec2""] = "" " & GetLanguageText(Project.Language, "QueryBuilderResult/Rec2") & ":"";")
                    .WriteLine("  mv_Doc.Texts[""QueryRec3""] = """ & GetLanguageText(Project.Language, "QueryBuilderResult/Rec3") & """;")
                End If

                If Project.Query.IsActivated Then
                    .WriteLine("  mv_Doc.Texts[""QueryHead""] = """ & GetLanguageText(Project.Language, "QueryBuilderResult/Title") & """;")
                    objSBr = New Text.StringBuilder
                    objSBr.Append("  mv_Doc.Texts[""QueryHelpTable""] = """ & GetLanguageText(Project.Language, "QueryBuilderResult/HelpSamePage"))
                    ' This check is always true inside the enclosing branch, so the HelpClose text
                    ' is always appended directly to the HelpSamePage text.
                    If Project.Query.IsActivated Then objSBr.Append(GetLanguageText(Project.Language, "QueryBuilderResult/HelpClose"))
                    objSBr.Append(""";")
                    .WriteLine(objSBr.ToString)
                    .WriteLine("  mv_Doc.Texts[""QueryStatus1""] = """ & GetLanguageText(Project.Language, "QueryBuilderResult/Progressbar1") & """;")
                    .WriteLine("  mv_Doc.Texts[""QueryStatus2""] = """ & GetLanguageText(Project.Language, "QueryBuilderResult/Progressbar2") & """;")
                    .WriteLine("  mv_Doc.Texts[""RecNo""] = """ & GetLanguageText(Project.Language, "AttributeTable/No") & """;")
                    .WriteLine("  mv_Doc.Texts[""QueryBack""] = """ & GetLanguageText(Project.Language, "QueryBuilderResult/BackButton") & """;")
                End If

                If Project.HasIdentifies Then
                    .WriteLine("  mv_Doc.Texts[""ZoomTo""] = """ & GetLanguageText(Project.Language, "ObjectInformation/ZoomTo") & """;")
                    .WriteLine("  mv_Doc.Texts[""Print""] = """ & GetLanguageText(Project.Language, "Toolbar/Print") & """;")
                    .WriteLine("  mv_Doc.Texts[""Identify""] = """ & GetLanguageText(Project.Language, "ObjectInformation/Title") & """;")
                End If
                If Project.HasDatagraphs Or Project.HasIdentifiesAsChart Then .WriteLine("  mv_Doc.Texts[""EnlargeGraph""] = """ & GetLanguageText(Project.Language, "Charts/Enlarge") & """;")

                If Project.HasWebService(WebServiceTypeEnum.WebServiceTypeWikipedia) Then .WriteLine("  mv_Doc.Texts[""WikiUrl""] = """ & GetLanguageText(Project.Language, "ObjectInformation/WikiURL") & """;")
                If Project.HasClusterSymbolic Then .WriteLine("  mv_Doc.Texts[""Records""]  = """ & GetLanguageText(Project.Language, "AttributeTable/Records") & """;")

                'Write CheckStatus for SVG-footer
                If Not Project.IsInDemoMode Then
                    Dim blnIsGpxProject As Boolean = False
                    If Project.HasGpxLayers AndAlso Not String.IsNullOrEmpty(Project.GpxDataName) Then
                        Dim testText As String = Project.GpxDataName
                        Dim testTextArray() As String = Project.GpxDataName.Split(" "c)
                        Dim testCodeText As New Text.StringBuilder
                        Dim i As Integer = 0
                        ' The first character is the code of 60 plus the name length; for "Ab Cd"
                        ' that is 65, giving "A".
                        testCodeText.Append(Convert.ToChar(60 + testText.Length))
                        For Each strTestArray As String In testTextArray
                            ' Each space-separated word adds its second letter in lower case, the
                            ' character code of its first letter plus 2·i, and a character of code
                            ' 50+i plus the current builder length, which is read before the
                            ' append; "Ab Cd" yields "A", then "b653", then "d698", so
                            ' "Ab653d698".
                            testCodeText.Append(strTestArray.Substring(1, 1).ToLower & Asc(strTestArray.Substring(0, 1)) + (2 * i) & Convert.ToChar(50 + i + testCodeText.Length))
                            i += 1
                        Next
                        .WriteLine("  mv_Doc.CheckStatus = """ & testCodeText.ToString & """;")
                        blnIsGpxProject = True
                    End If
                    If Not blnIsGpxProject Then
                        objSBr = New Text.StringBuilder
                        ' Demo mode is already excluded by the enclosing check, so only the else
                        ' branch runs here.
                        If Project.IsInDemoMode Then
                            objSBr.Append("0")
                        Else
                            ' The string is assembled from fixed letters and single characters of
                            ' settings; e.g. with the overview on, Web Mercator, a width written
                            ' as "1234.5", highlight "yellow" and a ratio ending in "5" the result
                            ' is "w42uML5".
                            If Project.Overview.IsActivated Then
                                objSBr.Append("w")
                            Else
                                objSBr.Append("a")
                            End If
                            If IsWebMercator(Project) Then
                                objSBr.Append("4")
                            Else
                                objSBr.Append(Project.Precision.ToString)
                            End If
                            ' Takes the second character of the formatted map offset width; the
                            ' precision is fixed at 4 for Web Mercator just as in mv_MapSettings.
                            objSBr.Append(Project.MapOffset.Width.ToXmlString.Substring(1, 1))
                            objSBr.Append("uM")
                            objSBr.Append(Project.MainTemplate.HighlightColor.Substring(2, 1).ToUpper)
                            objSBr.Append(Project.GetWindowToMapSizeRatio.ToXmlString(False).Last)
                        End If
                        .WriteLine("  mv_Doc.CheckStatus = """ & objSBr.ToString & """;")
                    End If
                End If

                'Possible (Edge-)printing status
                If blnPrintPage Then .WriteLine("  mv_Doc.PrintStatus = true;")

                .WriteLine("}")
                .WriteLine(String.Empty)
            End With
        End Sub

        ''' <summary>
        ''' Writes mv_MapSettings: class declarations for the server types in use, a base layer
        ''' group for tile servers, each active layer's settings, the radio layer list, the
        ''' positional mv_Map.userSettings call and the scalebar flag.
        ''' </summary>
        Private Sub WriteMapSettings(objWrite As IO.StreamWriter)
            Dim objSB As Text.StringBuilder
            Dim lstRadioLayers As List(Of String)

            With objWrite
                .WriteLine("function mv_MapSettings() {")
                .WriteLine("  //Do not delete or change this function;")

                ' GPX projects with a data name get a fixed maximum scale factor of 20000.
                If Project.HasGpxLayers And Not String.IsNullOrEmpty(Project.GpxDataName) Then .WriteLine("  mv_Map.MaxScaleFakt = 20000;")
                If Project.HasWmsLayers Then .WriteLine("  mv_declareClassWMSServer();")
                If Project.HasWmtsLayers Then .WriteLine("  mv_declareClassWMTSServer();")
            End With

            'Maybe a BaseMap/Background/MapTileServer:
            objSB = New Text.StringBuilder
            ' For Web Mercator the SVG base layer and tile server classes are declared, for the
            ' CH1903_LV03 system the WMTS class; other systems declare neither here.
            If Project.HasMapTileServers(False) Then
                With objWrite
                    If Project.HasBingMaps Then
                        .WriteLine("  mv_declareClassBingMapServer();")
                        .WriteLine("  var BMKey = mv_getBingMapKey();")
                    End If
                    If IsWebMercator(Project) Then
                        .WriteLine("  mv_declareClassSVGBaseLayer();")
                        .WriteLine("  mv_declareClassMapTileServer();")
                    ElseIf IsCoordinateSystem(Project, CoordinateSytemEnum.CH1903_LV03) Then
                        .WriteLine("  mv_declareClassWMTSServer();")
                    End If
                End With

                ' The base layer group is written as new
                ' MV.Layer(groupId,{InLegend:false,Layertype:"BaseLayer",Data:"..."}) and stays
                ' out of the legend.
                objSB.Append("  new MV.Layer(")
                objSB.Append("""" & Project.BackgroundGroupID & """")
                objSB.Append(",{")
                objSB.Append("InLegend:false,")
                objSB.Append("Layertype:""BaseLayer""")
                If Project.HasMapTileServers(True) Then
                    If Project.BackgroundLayers.Count > 1 Then
                        ' With several background layers Data names the first active one; if none
                        ' is active, Data is left out.
                        Dim objMvLay As MVLayer = Project.BackgroundLayers.ToList.Find(Function(l) l.IsActive)
                        If Not objMvLay Is Nothing Then objSB.Append(",Data:""" & objMvLay.Name.Replace(" ", "_") & """")
                    Else
                        ' With a single background layer its name is used whatever its active
                        ' state, with spaces turned into underscores, e.g. "Street Map" becomes
                        ' "Street_Map".
                        objSB.Append(",Data:""" & Project.BackgroundLayers(0).Name.Replace(" ", "_") & """")
                    End If
                End If
                objSB.Append("});")
                objWrite.WriteLine(objSB.ToString)

                For Each ts As MVMapTileServer In Project.BackgroundLayers
                    ' Each active and valid tile server writes its settings under the base layer
                    ' group ID; the empty second argument leaves it without a variable name,
                    ' unlike the overview's "ts".
                    If ts.IsActiveAndValid Then objWrite.WriteLine(ts.GetJSSettings(Project.BackgroundGroupID, String.Empty))
                Next
            End If

            'Init a radiolegend
            lstRadioLayers = New List(Of String)
            ' Only top-level layers are checked for being active; GetRadioLayers then descends
            ' into their sublayers without checking them again.
            For Each objLay As MVLayer In Project.Layers
                If objLay.IsActiveAndValid Then
                    objWrite.WriteLine(objLay.GetJSSettings)
                    GetRadioLayers(objLay, lstRadioLayers)
                End If
            Next

            ' A radio list is written only with at least two entries, e.g. mv_Map.RadioLayers =
            ' ["L1","L2"];, since a single radio layer has nothing to switch between.
            If lstRadioLayers.Count > 1 Then objWrite.WriteLine("  mv_Map.RadioLayers = [" & String.Join(",", lstRadioLayers.ToArray) & "];")

            ' fill map_Map.userSettings with variables
            objSB = New Text.StringBuilder
            objSB.Append("  mv_Map.userSettings(")
            ' The arguments are positional: offset width and height, window-to-map ratio,
            ' normalize factor, precision, map-unit flag with its size in cm, and tile server
            ' type; NumberTrim is applied to the first four.
            objSB.Append(NumberTrim(Project.MapOffset.Width.ToXmlString) & ",")
            objSB.Append(NumberTrim(Project.MapOffset.Height.ToXmlString) & ",")
            objSB.Append(NumberTrim(Project.GetWindowToMapSizeRatio.ToXmlString(False)) & ",")
            objSB.Append(NumberTrim(Project.NormalizeFactor.ToXmlString(False)) & ",")

            ' Web Mercator always uses 4 as precision, as does the CheckStatus code in
            ' mv_DocSettings.
            If IsWebMercator(Project) Then
                objSB.Append("4,")
            Else
                objSB.Append(Project.Precision.ToString & ",")
            End If

            If Project.HasValidMapUnits Then
                ' The map unit is converted to centimetres and scaled by the screen scale factor;
                ' without valid map units "false,1" is passed instead.
                Dim strMapUnitCM As String = (ConvertToCm(Project.MapUnits) * Project.ScreenScaleFactor).ToXmlString
                objSB.Append("true," & strMapUnitCM)
            Else
                objSB.Append(("false,1"))
            End If

            Dim strTileServerType As String = String.Empty
            If IsWebMercator(Project) Then
                strTileServerType = "WebMercator"
            End If
            ' The tile server type is "WebMercator" or an empty JS string, so the argument is
            ' always present and the argument count stays fixed.
            objSB.Append("," & """" & strTileServerType & """")

            objSB.Append(");")
            objWrite.WriteLine(objSB.ToString)

            With objWrite
                'Snap- and Scalebar
                If Project.ScalingTool.IsActivated Then
                    .WriteLine("  mv_Map.Scalebar = true;")
                Else
                    .WriteLine("  mv_Map.Scalebar = false;")
                End If

                .WriteLine("}")
                .WriteLine(String.Empty)
            End With
        End Sub

        ''' <summary>
        ''' Writes mv_initializeLegend with the two layer activation icons and, where the project
        ''' has opacity sliders, one mv_addOpcitySlider call for all collected layers.
        ''' </summary>
        Private Sub WriteInitializeLegend(objWrite As IO.StreamWriter)
            With objWrite
                .WriteLine("function mv_initializeLegend() {")
                .WriteLine("  //Do not delete or change this function;")
                If Project.LegendTemplate.IsActivated Then
                    ' Exactly two icons are written, from indices 0 and 1 of LayerActivatingIcons.
                    .WriteLine("mv_Doc.LayerActivity = [""" & Project.LegendTemplate.LayerActivatingIcons(0) & """, """ & Project.LegendTemplate.LayerActivatingIcons(1) & """];")
                End If

                'Transparency-Sliders
                If Project.HasOpacitySlider Then
                    Dim lstOpcityLayers As New List(Of String)
                    For Each objLay As MVLayer In Project.Layers
                        If objLay.IsActiveAndValid Then GetOpacityLayers(objLay, lstOpcityLayers)
                    Next
                    ' Nothing is written when no layer qualifies, even though the project reports
                    ' an opacity slider.
                    If lstOpcityLayers.Count > 0 Then objWrite.WriteLine("  mv_addOpcitySlider([" & String.Join(",", lstOpcityLayers.ToArray) & "]);")
                End If

                .WriteLine("}")
                .WriteLine(String.Empty)
            End With
        End Sub

        ''' <summary>
        ''' Writes mv_ScalebarSettings; with the scaling tool off the function stays empty, matching
        ''' mv_Map.Scalebar = false in mv_MapSettings.
        ''' </summary>
        Private Sub WriteScalebarSettings(objWrite As IO.StreamWriter)
            With objWrite
                .WriteLine("function mv_ScalebarSettings() {")
                .WriteLine("  //Do not delete or change this function;")
                If Project.ScalingTool.IsActivated Then
                    ' The arguments are segment count, segment width and difference value, in that
                    ' order.
                    .WriteLine("  mv_Scalebar.userSettings(" & Project.ScalingTool.SegmentsCount & "," & Project.ScalingTool.SegmentWidth.ToXmlString(False) & "," & Project.ScalingTool.DifferenceValue.ToXmlString(False) & ");")
                End If

                .WriteLine("}")
                .WriteLine(String.Empty)
            End With
        End Sub

        ''' <summary>
        ''' Writes mv_initializeSettings, which declares the script classes the project needs and,
        ''' on main pages, creates the query builder, search settings, toolbar and measure tool,
        ''' then the overview tile server.
        ''' </summary>
        Private Sub WriteInitializeSettings(objWrite As IO.StreamWriter, blnPrintPage As Boolean)
            With objWrite
                .WriteLine("function mv_initializeSettings() {")
                .WriteLine("  //Do not delete or change this function;")
                If Project.HasDatagraphs Or Project.HasIdentifiesAsChart Then
                    .WriteLine("  mv_declareClassChart();")
                    .WriteLine(String.Empty)
                End If
                If Project.HasIdentifies Then
                    .WriteLine("  mv_declareClassIdentifyObject();")
                    ' The print page only gets the MW identify class; on main pages the TP class
                    ' is added either with the MW class or alone.
                    If blnPrintPage Then
                        .WriteLine("  mv_declareClassIdentifyMW();")
                    Else
                        Dim blnDone As Boolean = False
                        If Project.MainTemplate.IdentifyDockState = ContainerEntryShowEnum.EntryShowMainPage Then
                            .WriteLine("  mv_declareClassIdentifyMW();")
                            .WriteLine("  mv_declareClassIdentifyTP();")
                            blnDone = True
                        End If
                        ' VB evaluates And before Or, so this reads as (gazetteer active with
                        ' attributes) or (parcel search active with attributes), and blnDone stops
                        ' the TP class from being declared twice.
                        If (Project.Gazetteer.IsActivated And Project.Gazetteer.ShowAttributes Or Project.ParcelSearch.IsActivated And Project.ParcelSearch.ShowAttributes) And Not blnDone Then
                            .WriteLine("  mv_declareClassIdentifyTP();")
                        End If
                    End If
                    .WriteLine(String.Empty)
                End If
                If Project.HasDatagraphs Then .WriteLine("  mv_declareClassDatagraphTP();")
                If Project.HasClusterSymbolic Then .WriteLine("  mv_declareClassMarkerClusters();")
                ' Backslashes are escaped first so the backslashes added for quotes and line
                ' breaks are not doubled; e.g. a"b becomes a\"b and a line feed becomes \n.
                If Not String.IsNullOrEmpty(Project.Credits) Then .WriteLine("  mv_Doc.Copyright = """ & Project.Credits.Replace("\", "\\").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n") & """;")


                If Not blnPrintPage Then
                    'QueryBuilder for Searchresults
                    If Project.Query.IsActivated Then
                        .WriteLine("  mv_declareClassQueryBuilder();")
                        .WriteLine("  mv_Query = new MV.QueryBuilder();")
                        .WriteLine("  mv_Query.Doc = document; ")
                        ' The query's per-layer settings are written right after mv_Query is
                        ' created, since they are written to that object.
                        Project.Query.SaveSingleLayer(objWrite, Project)
                        If Not Project.MainTemplate.ExcelExport Then
                            .WriteLine("  mv_Query.ExcelWrite = false")
                        End If
                        ' Only double quotes are escaped in the help string, unlike the credits
                        ' above.
                        .WriteLine("  mv_Query.txtHelp = """ & Project.Query.HelpString.Replace("""", "\""") & """;")
                        .WriteLine(String.Empty)
                    End If

                    'Searchfields for RDS
                    If Project.Gazetteer.IsActivated Then
                        .WriteLine(Project.Gazetteer.GetJSSettings(Project))
                    End If
                    If Project.ParcelSearch.IsActivated Then
                        .WriteLine(Project.ParcelSearch.GetJSSettings(Project))
                    End If
                    If Project.ZoomTo.IsActivated And Project.ZoomTo.Advanced Then
                        .WriteLine(Project.ZoomTo.GetJSSettings(Project))
                    End If

                    ' The toolbar list must exist before the toolbar class is declared and
                    ' mv_createToolbar fills it.
                    .WriteLine("  mv_Doc.Toolbars = new MV.List();")
                    .WriteLine("  mv_declareClassToolbar();")
                    .WriteLine("  mv_createToolbar();")

                    If Project.ToolbarTemplate.ShowMeasurement Then
                        .WriteLine("  mv_declareClassMeasure();")
                        .WriteLine("  mv_Measure = new MV.Measure();")
                        Dim objSB As New Text.StringBuilder
                        objSB.Append("  mv_Measure.userSettings(")

                        objSB.Append("""" & GetLanguageText(Project.Language, "Measure/Length") & """,")
                        objSB.Append("""" & GetLanguageText(Project.Language, "Measure/Perimeter") & """,")
                        objSB.Append("""" & GetLanguageText(Project.Language, "Measure/Area") & """,")
                        objSB.Append("""" & GetLanguageText(Project.Language, "Measure/Sum") & """,")
                        objSB.Append("""" & GetUnitAsText(Project.DistanceUnits) & """,")
                        objSB.Append("""" & GetUnitAsText(Project.DistanceUnits, True) & """,")
                        ' The conversion factor maps map units to distance units; the final
                        ' argument is a fixed 2.
                        objSB.Append(ConvertUnits(Project.MapUnits, Project.DistanceUnits).ToXmlString(False) & ",")
                        objSB.Append("2);")
                        .WriteLine(objSB)
                    End If
                End If

                'Maybe a Background for Overview:
                If Project.Overview.IsActivated AndAlso Project.Overview.BackgroundLayer IsNot Nothing Then
                    Dim objMV As MVMapTileServer = TryCast(Project.Overview.BackgroundLayer, MVMapTileServer)
                    If objMV IsNot Nothing Then
                        .WriteLine(objMV.GetJSSettings(Project.BackgroundGroupID, "ts"))
                        .WriteLine("  mv_Overview.setTileServer(ts);")
                    End If
                End If

                .WriteLine("}")
                .WriteLine(String.Empty)
            End With
        End Sub

        ''' <summary>
        ''' Writes mv_initializeSettings2, which hides the preloader, builds an always-visible
        ''' datagraph, writes shared layer comboboxes and sets up the web service, GPX and routing
        ''' scripts.
        ''' </summary>
        Private Sub WriteInitializeSettings2(objWrite As IO.StreamWriter, blnPrintPage As Boolean)
            With objWrite
                .WriteLine("function mv_initializeSettings2() {")
                .WriteLine(" //Do not delete or change this function;")
                ' hideLoader exists only when WriteDijitRequire defined it, which uses the same
                ' preloader and main-page condition.
                If Project.MainTemplate.UsePreloader AndAlso Not blnPrintPage Then .WriteLine("  hideLoader();")


                'Datagraphs for sharedLayer
                If Project.HasDatagraphs And Project.MainTemplate.DatagraphsAlwaysVisible Then
                    ' An always-visible graph is built at startup only when exactly one exists;
                    ' the hash follows the same layerID + ",g0" form as in WriteDojoConnect.
                    If Project.DataGraphs(False).Count = 1 Then
                        Dim strHash As String = Project.DataGraphs(False)(0).LayerID & ",g0"
                        .WriteLine("  mv_makeDatagraph('" & strHash & "');")
                    End If
                End If

                'Javascript for other Comboboxes
                If Project.SharedLayers.IsActivated Then
                    Project.SharedLayers.WriteJSDocSettings(objWrite, Project, blnPrintPage, Project.Layers(LayerTypeEnum.LayerTypeAllTypes, True), False)
                End If

                Dim blnDefault As Boolean = True
                Dim strLanguage As String = "en"
                ' Only German is passed on; every other project language falls back to "en".
                If Project.Language = "de" Then strLanguage = Project.Language

                'We need JSON->and more
                Dim blnWikipedia As Boolean = Project.HasWebService(WebServiceTypeEnum.WebServiceTypeWikipedia)
                ' Wikipedia, Panoramio and GPX layers all need the JSON object and web service
                ' classes.
                If blnWikipedia Or Project.HasWebService(WebServiceTypeEnum.WebServiceTypePanoramio) Or Project.HasGpxLayers Then
                    If blnWikipedia Then .WriteLine("  mv_Doc.WikiLang = """ & strLanguage & """;")
                    .WriteLine("  mv_declareClassJsonObject();")
                    .WriteLine("  mv_declareClassWebService();")

                    If Project.HasGpxLayers Then
                        If Not String.IsNullOrEmpty(Project.GpxDataName) Then
                            ' blnDefault becomes false once mv_Doc.Lang has been written here, so
                            ' the routing block below does not write it again.
                            blnDefault = False
                            .WriteLine("  mv_Doc.Lang = """ & strLanguage & """;")
                            .WriteLine("  mv_Doc.DefLang = """ & strLanguage & """;")
                        End If
                        ' The print page loads the GPX layers with false, and the main page with
                        ' "firstOpen"; the two commented-out calls are written into the output as
                        ' JS comments.
                        If blnPrintPage Then
                            .WriteLine("  mv_getGPXLayers(false);")
                        Else
                            .WriteLine("  //mv_getGPXLayers(false);")
                            .WriteLine("  //mv_getGPXLayers(true);")
                            .WriteLine("  mv_getGPXLayers(""firstOpen"");")
                        End If
                        ' GPX projects with a data name also fetch country information through a
                        ' web service, passing mv_storeCountryInfo and mv_errorCountryInfo as
                        ' success and error callbacks.
                        If Not String.IsNullOrEmpty(Project.GpxDataName) Then
                            'We need the Countries-file for the Dialog of setMapExtend
                            .WriteLine("  dojo.require(""dojox.json.query"");")
                            .WriteLine("  var WSObj = new MV.WebService({ URL:""http://ws.geonames.org/countryInfoJSON"" });")
                            .WriteLine("  WSObj.fire({ },mv_storeCountryInfo,mv_errorCountryInfo);")
                        End If
                    End If
                End If
                ' Routing sets the language only if no GPX block set it, then initialises the
                ' geocoding helper.
                If Project.HasWebService(WebServiceTypeEnum.WebServiceTypeRouting) Then
                    If blnDefault Then objWrite.WriteLine("  mv_Doc.Lang = """ & strLanguage & """;")
                    objWrite.WriteLine("  mv_initOSMNominatim(""thro"");")
                End If

                .WriteLine("}")
                .WriteLine(String.Empty)
            End With
        End Sub

        ''' <summary>
        ''' Writes two hook functions for the user's own code; their bodies hold only JS comments
        ''' with examples, so they do nothing until edited.
        ''' </summary>
        Private Sub WriteUserFunctions(objWrite As IO.StreamWriter)
            With objWrite
                .WriteLine(String.Empty)
                .WriteLine("function mv_userInit() {")
                .WriteLine("//This function is for your own scripts, it will be called on loading, do not delete it")
                .WriteLine("//  mv_alert(""function mv_userInit()"");")
                ' GPX projects with a data name get an extra commented-out zoom example.
                If Project.HasGpxLayers And Not String.IsNullOrEmpty(Project.GpxDataName) Then
                    .WriteLine("//  mv_zoomToLatLng(55.1968,55.8298,-20.8670,-21.3749);")
                End If
                .WriteLine("}")
                .WriteLine(String.Empty)

                .WriteLine("function mv_userMVDocToolbar(objButton) {")
                .WriteLine("//This function is for your own toolbar buttons, do not delete it")
                .WriteLine("//  switch(objButton.id) {")
                .WriteLine("//      case ""MVtoolbar.mybutton"":")
                .WriteLine("//          objButton.Function = ""testFunc('hier',2)"";")
                .WriteLine("//          objButton.State = 1;  //this button is a radio button")
                .WriteLine("//          break;")
                .WriteLine("//  }")
                .WriteLine("}")
                .WriteLine(String.Empty)
            End With
        End Sub

        ''' <summary>
        ''' Recursively goes through layers and subLayers to add all suitable opacity layers to given list
        ''' </summary>
        ''' <param name="objMVLayer">the layer to look at</param>
        ''' <param name="lstOpacityLayers">the list of opacity layers the caller wants to fill</param>
        ''' <remarks></remarks>
        Private Sub GetOpacityLayers(ByVal objMVLayer As MVLayer, ByRef lstOpacityLayers As List(Of String))
            ' Only layers that produce JS settings are considered; a layer with its own opacity
            ' slider is added as a JSON object, e.g. {"id":"L3","opacity":"0.5"}.
            If Not String.IsNullOrEmpty(objMVLayer.GetJSSettings) Then
                If objMVLayer.IsActiveAndValid AndAlso objMVLayer.DoSliderForLayerOpacity Then lstOpacityLayers.Add("{""id"":""" & objMVLayer.ID & """,""opacity"":""" & objMVLayer.Opacity.ToXmlString & """}")
                ' A group without its own slider is searched further, while a group with a slider
                ' is not, so its sublayers never get separate sliders.
                If Not objMVLayer.DoSliderForLayerOpacity Then
                    Dim objMVGroupLayer As MVGroupLayer = TryCast(objMVLayer, MVGroupLayer)
                    If objMVGroupLayer IsNot Nothing Then
                        For Each objSubLayer As MVLayer In objMVGroupLayer.SubLayers
                            GetOpacityLayers(objSubLayer, lstOpacityLayers)
                        Next
                    End If
                End If

            End If
        End Sub

        ''' <summary>
        ''' Recursively goes through layers and subLayers to add all suitable radio layers to given list
        ''' </summary>
        ''' <param name="objMVLayer">the layer to look at</param>
        ''' <param name="lstRadioLayers">the list of radio layers the caller wants to fill</param>
        ''' <remarks></remarks>
        Private Sub GetRadioLayers(objMVLayer As MVLayer, ByRef lstRadioLayers As List(Of String))
            ' A layer with a radio legend is added by its quoted ID and its sublayers are not
            ' visited; any other group is searched recursively, so nested radio layers are still
            ' found.
            If objMVLayer.Legend IsNot Nothing AndAlso objMVLayer.Legend.IsRadioLegend Then
                lstRadioLayers.Add("""" & objMVLayer.ID & """")
            Else
                Dim objMVGroupLayer As MVGroupLayer = TryCast(objMVLayer, MVGroupLayer)
                If objMVGroupLayer IsNot Nothing Then
                    For Each objSubLayer As MVLayer In objMVGroupLayer.SubLayers
                        GetRadioLayers(objSubLayer, lstRadioLayers)
                    Next
                End If
            End If
        End Sub

    End Class
End Namespace

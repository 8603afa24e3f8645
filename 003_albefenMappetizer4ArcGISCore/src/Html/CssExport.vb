' Generates the CSS stylesheets of an exported web map. It writes style.css with page layout, Dojo
' widget theming and device-specific media queries, and a separate identifyprint.css for printed
' identify results. WriteStyleCss opens one StreamWriter over style.css, writes the base rules,
' and then hands that same writer to the private helpers and to Query.SaveCss. The rules therefore
' land in the file in call order, and later rules win CSS cascade ties. Colors, sizes and the
' optional rule groups come from the MVProject's templates and feature flags. The dotted,
' lowercased Dojo theme name built at the start prefixes most widget selectors.
Imports System.IO
Imports albefen.Mappetizer4ArcGIS.Core.Helpers

Namespace Html
    Friend Class CssExport
        ''' <summary>
        ''' Writes the whole of style.css in one pass. MainTemplate, DojoTemplate, ScalingTool,
        ''' WebServices, Overview, Query and MapTemplate are read without null checks, so each must
        ''' be set. exportPath must name an existing directory, or the StreamWriter constructor
        ''' throws. No exception is caught here, so any failure propagates to the caller once Using
        ''' has disposed the writer.
        ''' </summary>
        Public Shared Sub WriteStyleCss(mvProject As MVProject, exportPath As String)
            Dim cssFile As String = Path.Combine(exportPath, "style.css")
            ' Passing False for append truncates an existing style.css instead of adding to it, so
            ' every export replaces the whole sheet. The encoding is whatever
            ' IOHelpers.GetEncoding returns for EncodingAnsi.
            Using writer As StreamWriter = New StreamWriter(cssFile, False, IOHelpers.GetEncoding(EncodingEnum.EncodingAnsi))
                ' Builds a class selector from the theme enum; for example, a theme whose ToString
                ' is "Claro" gives ".claro". Prefixing widget selectors with it scopes them under
                ' the element that carries the theme class, as a Dojo theme's own rules are
                ' scoped, so these rules can compete with them. The same string is passed to every
                ' helper that styles dijits.
                Dim strDijit As String = $".{mvProject.DojoTemplate.DojoTheme.ToString().ToLower()}"
                With writer

                    ' The universal selector applies this to every element, so focused elements
                    ' get no outline from this sheet.
                    .WriteLine("*:focus {")
                    .WriteLine("  outline: none;")
                    .WriteLine("}")

                    ' Giving html, body and the preloader a full height is what lets the
                    ' percentage heights further down, such as 100% on #MVborderContainer, resolve
                    ' against the viewport. A percentage height only works when the parent has a
                    ' definite height.
                    .WriteLine("html, body, #MVpreloader {")
                    .WriteLine("  /* do not delete */")
                    .WriteLine("  width:100%; height:100%;")
                    .WriteLine("  margin:0; padding:0;")
                    .WriteLine("}")

                    ' Two font-size media queries follow: touch-primary devices get 85% body text
                    ' and screens at least 640px wide get 75%. A touch device 640px or wider
                    ' matches both and ends up at 75%, because that rule comes later.
                    .WriteLine("@media (pointer: coarse) {")
                    .WriteLine("  body {")
                    .WriteLine("    font-size:85%;")
                    .WriteLine("  }")
                    .WriteLine("}")

                    .WriteLine("@media screen and (min-width: 640px), screen and (min-device-width: 640px) {")
                    .WriteLine("  body {")
                    .WriteLine("    font-size:75%;")
                    .WriteLine("  }")
                    .WriteLine("}")

                    ' The page background and font family are copied verbatim from the template,
                    ' so they must already be valid CSS values; nothing is escaped or checked.
                    .WriteLine("body {")
                    .WriteLine($"  background-color:{mvProject.MainTemplate.BackgroundColor};")
                    .WriteLine($"  font-family:{mvProject.MainTemplate.FontGroup};")
                    .WriteLine("  font-weight:normal;")
                    .WriteLine("  color:#000000;")
                    .WriteLine("}")
                    ' The envelope, Facebook and Twitter colors beat the general .fa color on
                    ' elements that carry both classes, because they have equal specificity and
                    ' come later.
                    .WriteLine(".fa {color:  #241C0F;}")
                    .WriteLine(".fas {color:  #241C0F;}")
                    .WriteLine(".fa-envelope {color: #FFCC00;}")
                    .WriteLine(".fa-facebook-square {color: #3B579D;}")
                    .WriteLine(".fa-twitter {color: #00ACED;}")

                    ' Doubled braces are how a VB interpolated string writes a literal { or }.
                    ' Icons on unselected tabs take the template's light font color and turn black
                    ' on hover.
                    .WriteLine($".dijitTab:not(.dijitTabChecked) .fa {{color: {mvProject.MainTemplate.LightFontColor};}}")
                    .WriteLine($".dijitTab:hover .fa {{color: black;}}")

                    .WriteLine(".MVfa-but {")
                    .WriteLine("  font-size: 1.5em;")
                    .WriteLine("  width: 18px;")
                    .WriteLine("  height: 18px;")
                    .WriteLine("  text-align: center;")
                    .WriteLine("  padding: 4px;")
                    .WriteLine("}")

                    ' The preloader overlay rules are written only when the template enables it.
                    ' The overlay shares the page background color and sits at z-index 999.
                    If mvProject.MainTemplate.UsePreloader Then

                        .WriteLine("#MVpreloader {")
                        .WriteLine($"  background-color:      {mvProject.MainTemplate.BackgroundColor};")
                        .WriteLine("  position: absolute;")
                        .WriteLine("  z-index:999;")
                        .WriteLine("}")

                        ' Setting top and left to 50% and then translate(-50%, -50%) centers the
                        ' preloader section on both axes, whatever its size.
                        .WriteLine("#MVpreloader section.preloader {")
                        .WriteLine("  position: absolute;")
                        .WriteLine("  top: 50%;")
                        .WriteLine("  left: 50%;")
                        .WriteLine("  margin-right: -50%;")
                        .WriteLine("  transform: translate(-50%, -50%);")
                        .WriteLine("}")

                        .WriteLine("#MVpreloader .preloaderIn {")
                        .WriteLine($"  color: {mvProject.MainTemplate.FontColor};")
                        .WriteLine("  display: block;")
                        .WriteLine("  margin-left: auto;")
                        .WriteLine("  margin-right: auto;")
                        .WriteLine("  text-align: center;")
                        .WriteLine("}")
                    End If

                    ' These headings use rem, which is relative to the root element, so the 75%
                    ' and 85% body font-size rules above do not scale them.
                    .WriteLine("h1 { font-size:    2rem;font-weight:bold;margin-top:0px;margin:7px }")
                    .WriteLine("h1.subtext { font-size:1.2rem;margin-top:0px;margin:7px }")
                    .WriteLine("h1.print { font-size:1.2rem; margin:0 }")
                    .WriteLine("h2 { font-size:1.2rem;font-weight:bold }")
                    .WriteLine("h3 { font-weight:bold;margin-bottom:7px }")
                    ' Link and hover colors are inserted unchecked from the template.
                    .WriteLine($"a {{ color:{mvProject.MainTemplate.LinkColor};text-decoration:none }}")
                    .WriteLine($"a:hover {{ color:{mvProject.MainTemplate.LinkHoverColor} }}")

                    ' Form elements normally share the page background. Only the exact,
                    ' case-sensitive scheme name "anthracite" forces #FFF here, whereas
                    ' WriteTableCss compares the same name after ToLower.
                    Dim value As String = mvProject.MainTemplate.BackgroundColor
                    If mvProject.MainTemplate.ColorScheme = "anthracite" Then value = "#FFF"
                    .WriteLine($".formElem {{ background-color:{value} }}")

                    .WriteLine("p.siteinfo,li.siteinfo {")
                    .WriteLine("  font-size:0.8rem;line-height:11px;margin-top:0px;margin-bottom:7px")
                    .WriteLine("}")

                    ' The non-short-circuit Or tests both strings. The text classes appear when a
                    ' subtitle or a title image is set, and the image classes only when an image
                    ' path is set. TitleHeight is written without a unit, so the value must carry
                    ' its own unit to be a valid CSS length.
                    If Not String.IsNullOrEmpty(mvProject.MainTemplate.TitleSubText) Or Not String.IsNullOrEmpty(
                            mvProject.MainTemplate.TitleImagePath) Then
                        .WriteLine(".floatText {")
                        .WriteLine("  float: left;")
                        .WriteLine("}")

                        .WriteLine(".titleText {")
                        .WriteLine("  display: table-cell;")
                        .WriteLine("  width: 100%;")
                        .WriteLine($"  height: {mvProject.MainTemplate.TitleHeight};")
                        .WriteLine("  text-align: left;")
                        .WriteLine("  vertical-align: middle;")
                        .WriteLine("}")

                        If Not String.IsNullOrEmpty(mvProject.MainTemplate.TitleImagePath) Then
                            .WriteLine(".floatImg {")
                            .WriteLine("  float: right;")
                            .WriteLine("}")

                            .WriteLine(".titleImg {")
                            .WriteLine("  display: table-cell;")
                            .WriteLine("  width: 100%;")
                            .WriteLine($"  height: {mvProject.MainTemplate.TitleHeight};")
                            .WriteLine("  padding-top: 3px;")
                            .WriteLine("  padding-right: 5px;")
                            .WriteLine("  vertical-align: middle;")
                            .WriteLine("}")
                        End If
                    End If

                    ' The scale box rule exists only when the map scale can be changed by the
                    ' user.
                    If mvProject.ScalingTool.MapscaleChangeable Then
                        .WriteLine("#MVmassstab {")
                        .WriteLine("  white-space: nowrap;")
                        .WriteLine("  outline: none;")
                        .WriteLine("  width:150px;")
                        .WriteLine("}")
                    End If

                    ' The credit box is emitted when HasMapTileServers(True) or HasWmtsLayers is
                    ' true, or when Credits is non-empty. It is semi-transparent and clipped to
                    ' one line of at most 700px. Hover removes the width limit and allows
                    ' wrapping, so the whole text shows.
                    If mvProject.HasMapTileServers(True) Or mvProject.HasWmtsLayers Or
                       Not String.IsNullOrEmpty(mvProject.Credits) Then
                        .WriteLine("#MVCredit {")
                        .WriteLine("  position:absolute;")
                        .WriteLine("  bottom:5px;")
                        .WriteLine("  right:5px;")
                        .WriteLine("  padding:2px;")
                        .WriteLine("  margin-left:450px;")
                        .WriteLine("  white-space: nowrap;")
                        .WriteLine("  max-width:700px;")
                        .WriteLine("  overflow:hidden;")
                        .WriteLine("  cursor:default;")
                        .WriteLine("  background-color:white;")
                        .WriteLine("  font-size:8pt;")
                        .WriteLine("  font-style:italic;")
                        .WriteLine("  opacity:0.5;")
                        .WriteLine("}")
                        .WriteLine("#MVCredit:hover {")
                        .WriteLine("  max-width:none;")
                        .WriteLine("  white-space: normal;")
                        .WriteLine("}")
                        .WriteLine("#MVCredit a {color: rgb(0,0,0); text-decoration: underline;}")
                    End If

                    ' The mobile toolbar button variant takes the toolbar color, so it blends with
                    ' #MVtoolbar. Both variants show #D3D3D3 feedback, one on hover and one on
                    ' press.
                    .WriteLine(".MVtbButton { margin:0px }")
                    .WriteLine(".MVtbButton:hover { background-color:#D3D3D3 }")
                    .WriteLine(".MVtbButton2 { border: 1px solid darkgrey}")
                    .WriteLine($".MVtbButtonMob {{ margin:0px; background-color:{mvProject.MainTemplate.ToolbarColor};}}")
                    .WriteLine(".MVtbButtonMob:active { background-color:#D3D3D3 }")
                    .WriteLine(".MVtoolbarSeparator { margin-left:10px}")
                    If mvProject.HasWebService(WebServiceTypeEnum.WebServiceTypeRouting) Then
                        ' Both widths derive from WebServices.Width. With a width of 300, the
                        ' route button gets 260px and the route select label and address input get
                        ' 193px. A width below 40 yields a negative number, which is written
                        ' unchanged; browsers ignore a negative width.
                        Dim width As String = (mvProject.WebServices.Width - 40).ToString()
                        .WriteLine($".routeDo .dijitButtonNode {{ width:{width}px }}")
                        width = (mvProject.WebServices.Width - 107).ToString()
                        ' The doubled quotes inside the VB string produce the attribute selector
                        ' input[name="MVaddress"] in the CSS.
                        .WriteLine($"{strDijit} .MVselRoute .dijitSelectLabel, input[name=""MVaddress""]{{")
                        .WriteLine($"  width: {width}px;")
                        .WriteLine("  padding:2px 0px 2px 0px !important;")
                        .WriteLine("  font-size:1.2em;")
                        .WriteLine("  height:1.2em;")
                        .WriteLine("  overflow: hidden;")
                        .WriteLine("}")
                    End If


                    .WriteLine("#MVborderContainer {")
                    ' With the tab container visible, the border container is 3px short of full
                    ' width and height; otherwise it fills the page exactly.
                    If mvProject.MainTemplate.TabContainerIsVisible Then
                        .WriteLine("  width: calc(100% - 3px);")
                        .WriteLine("  height: calc(100% - 3px);")
                    Else
                        .WriteLine("  width: 100%;")
                        .WriteLine("  height: 100%;")
                    End If
                    .WriteLine("}")

                    .WriteLine("#MVtitle {")
                    .WriteLine($"  background-color:{mvProject.MainTemplate.TitlebarColor};")
                    .WriteLine($"  color:{mvProject.MainTemplate.FontColor};")
                    ' With VisibleInFullscreen, the title bar is hidden in normal view and only
                    ' the fullscreen rules below show it again.
                    If mvProject.MainTemplate.TitlePaneVisibility = TitlePaneVisibilityEnum.VisibleInFullscreen Then
                        .WriteLine("  display: none;")
                    End If
                    .WriteLine("  padding:0 !important;")
                    .WriteLine("  margin:0 3px 0 3px;")
                    .WriteLine("  overflow:hidden;")
                    .WriteLine("}")
                    ' These are three separate rules (standard, Firefox-prefixed and
                    ' WebKit-prefixed) because a browser drops an entire rule whose selector list
                    ' contains a pseudo-class it doesn't recognise.
                    If mvProject.MainTemplate.TitlePaneVisibility = TitlePaneVisibilityEnum.VisibleInFullscreen Then
                        .WriteLine(":fullscreen #MVtitle {display:inline;}")
                        .WriteLine(":-moz-full-screen #MVtitle {display:inline;}")
                        .WriteLine(":-webkit-full-screen #MVtitle {display:inline;}")
                    End If

                    .WriteLine("#MVtoolbar {")
                    .WriteLine($"  background-color:{mvProject.MainTemplate.ToolbarColor};")
                    .WriteLine("  padding: 0;")
                    .WriteLine("  margin-bottom: 3px;")
                    .WriteLine("  overflow: hidden;")
                    .WriteLine("}")
                    ' The -ms-high-contrast media feature is only recognised by Microsoft
                    ' browsers, so this block has no effect elsewhere. The backslash escapes the
                    ' dot, so the selector targets an element whose id is literally
                    ' MVtoolbar.fullscreen, not id MVtoolbar with class fullscreen.
                    .WriteLine("/* IE10 Hack for MVtoolbar.fullscreen*/")
                    .WriteLine("@media screen and (-ms-high-contrast: active), (-ms-high-contrast: none) {")
                    .WriteLine("  #MVtoolbar\.fullscreen {visibility: hidden;}")
                    .WriteLine("}")

                    ' When printing, the page is set to A4 landscape without margins and the print
                    ' button is hidden.
                    .WriteLine("@media print {")
                    .WriteLine("  @page {")
                    .WriteLine("    size: A4 landscape;")
                    .WriteLine("    margin:0;")
                    .WriteLine("  }")
                    .WriteLine("  #MVprintButton {display: none;}")
                    .WriteLine("}")

                    .WriteLine("#MVmainSite {")
                    ' Without a tab container, the main site is forced to full width; !important
                    ' lets this win over non-important inline widths.
                    If Not mvProject.MainTemplate.TabContainerIsVisible Then
                        .WriteLine("  width: 100% !important;")
                    End If
                    .WriteLine($"  background-color:{mvProject.MainTemplate.BackgroundColor};")
                    .WriteLine("  margin-top:0px;")
                    .WriteLine("  margin-bottom:0px;")
                    .WriteLine("}")

                    ' The flag is true only when the template asks for always-visible datagraphs
                    ' and the project actually has datagraphs. It picks one of the two container
                    ' layouts below and is passed on to WriteCSSForDijits.
                    Dim DatagraphsAlwaysVisible As Boolean = False
                    If mvProject.MainTemplate.DatagraphsAlwaysVisible And mvProject.HasDatagraphs Then DatagraphsAlwaysVisible = True
                    If DatagraphsAlwaysVisible = True Then

                        ' In the always-visible layout, the outer #MVborderTabContainer carries
                        ' the configured width and margins, the tab container inside it gets 52%
                        ' of the height, and #MVgraphContainer gets the element background color.
                        .WriteLine("#MVborderTabContainer {")
                        .WriteLine($"  width:{mvProject.MainTemplate.TabContainerWidthAsPercent.ToString()}%;")
                        .WriteLine("  height: 100%;")
                        ' Left alignment gives margin-left; any other alignment value gives
                        ' margin-right.
                        If mvProject.MainTemplate.TabContainerAlignment = AlignmentEnum.AlignmentLeft Then
                            .WriteLine("  margin-left:3px;")
                        Else
                            .WriteLine(" margin-right:3px;")
                        End If
                        .WriteLine("  margin-bottom:3px;")

                        .WriteLine("}")

                        .WriteLine("#MVtabContainer {")
                        ' With GPX layers and a non-empty GPX data name, the container gets a
                        ' color drawn by GetRandomColor, so two exports of the same project can
                        ' come out different.
                        If mvProject.HasGpxLayers And Not String.IsNullOrEmpty(mvProject.GpxDataName) Then .WriteLine(
                            $"  background-color:{GetRandomColor()};")
                        .WriteLine("  height:52%;")
                        .WriteLine("}")

                        .WriteLine("#MVgraphContainer {")
                        .WriteLine($"  background-color:{mvProject.MainTemplate.BackgroundColorElements};")
                        .WriteLine("}")
                    Else
                        ' Without the always-visible datagraphs, #MVtabContainer itself carries
                        ' the width percentage, margins and optional GPX color; no
                        ' #MVborderTabContainer or #MVgraphContainer rules are written.
                        .WriteLine("#MVtabContainer {")
                        .WriteLine($"  width:{mvProject.MainTemplate.TabContainerWidthAsPercent.ToString()}%;")

                        If mvProject.MainTemplate.TabContainerAlignment = AlignmentEnum.AlignmentLeft Then
                            .WriteLine("  margin-left:3px;")
                        Else
                            .WriteLine(" margin-right:3px;")
                        End If

                        .WriteLine("  margin-bottom:3px;")
                        If mvProject.HasGpxLayers And Not String.IsNullOrEmpty(mvProject.GpxDataName) Then .WriteLine(
                            $"  background-color:{GetRandomColor()};")
                        .WriteLine("}")

                    End If


                    ' This smartphone toolbar is positioned absolutely over the map. The device
                    ' rules at the end of the file decide whether it is displayed.
                    .WriteLine("#MVtbSmartphone {")
                    .WriteLine("  position:absolute;")
                    .WriteLine("  margin:10px;")
                    .WriteLine("  padding:2px;")
                    .WriteLine($"  background-color:{mvProject.MainTemplate.TabColor};")
                    .WriteLine("  }")

                    If mvProject.HasIdentifies(True) Then
                        .WriteLine(".MVident {")
                        ' The minimum width is TabContainerWidth minus 35; for example, 320 gives
                        ' 285px.
                        .WriteLine($"  min-width:{(mvProject.MainTemplate.TabContainerWidth - 35).ToString()}px;")
                        .WriteLine("}")
                    End If

                    ' bboxStyle starts with a semicolon so it can be appended after "padding:0
                    ' !important". For example, a thickness of 2 and color #000 with left
                    ' alignment give ".MVmap { padding:0 !important;border:2px solid #000 }";
                    ' right alignment also appends a 3px left margin.
                    Dim bboxStyle As String = $";border:{mvProject.MapTemplate.BoundingBoxThickness}px solid {mvProject.MapTemplate.BoundingBoxColor}"
                    If mvProject.MainTemplate.TabContainerAlignment = AlignmentEnum.AlignmentRight Then
                        bboxStyle += ";margin-left:3px !important"
                    End If
                    writer.WriteLine($".MVmap {{ padding:0 !important{bboxStyle} }}")
                    ' The overview frame floats 4px inside the map at z-index 2, and its title
                    ' pane content gets tighter padding under the theme selector.
                    If mvProject.Overview.IsActivated Then
                        writer.WriteLine("#MVoverviewFrame { position:absolute;margin:4px;z-index:2;background-color:#fff; }")
                        writer.WriteLine($"{strDijit} #MVoverviewFrame .dijitTitlePaneContentInner {{")
                        writer.WriteLine("  padding:2px 2px 0 2px;")
                        writer.WriteLine("}")
                    End If

                    ' Whenever routing exists, #MVrouting starts hidden; no rule in this sheet
                    ' displays it.
                    If mvProject.HasWebService(WebServiceTypeEnum.WebServiceTypeRouting) Then
                        writer.WriteLine("#MVrouting { display:none }")
                    End If

                    ' isFp is always True here, so WriteCSSForDijits always emits its
                    ' floating-pane and dialog rules, and also the #MVqueryFP rule when the query
                    ' is active.
                    Dim isFp As Boolean = True
                    WriteCSSForDijits(writer, strDijit, mvProject, isFp, DatagraphsAlwaysVisible)

                    If mvProject.HasIdentifies Then
                        WriteIdentifyCss(writer, mvProject)
                    End If

                    ' Table rules are needed for attribute tables, for query results and for table
                    ' relates. The coarse-pointer block later tests only the first two.
                    If mvProject.HasTables Or mvProject.Query.IsActivated Or mvProject.HasTableRelates Then
                        WriteTableCss(writer, strDijit, mvProject)
                    End If

                    If mvProject.Query.IsActivated Then
                        ' The query writes its own rules into the same open writer, after the
                        ' table rules, using the same theme prefix.
                        mvProject.Query.SaveCss(writer, strDijit, mvProject)
                    End If

                    ' The device media queries are written last. Where their selectors match the
                    ' base rules at equal specificity, they override those rules by source order.
                    WriteCSSForDeviceDependentThings(writer, mvProject, strDijit)

                    .Flush()
                    .Close()
                End With
            End Using
        End Sub

        ''' <summary>
        ''' Writes identifyprint.css only when it does not exist yet. An existing file is kept
        ''' unchanged, even if the project's colors have changed since it was written.
        ''' </summary>
        Public Shared Sub WriteIdentifyprintCss(mvProject As MVProject, exportPath As String)
            Dim cssFile As String = Path.Combine(exportPath, "identifyprint.css")
            If File.Exists(cssFile) Then Return

            ' The writer is created outside the Try, so failing to open the file propagates to the
            ' caller. Any exception while writing is swallowed and the method returns normally,
            ' and the Finally block still flushes and closes the writer.
            Using writer As TextWriter = New StreamWriter(cssFile, False, IOHelpers.GetEncoding(EncodingEnum.EncodingAnsi))
                Try
                    With writer

                        ' Unlike the screen identify table, the print table has a fixed 300px
                        ' width, and its cells get dotted borders in the template's border color
                        ' instead of silver.
                        .WriteLine(
                            $"table.identify {{ border-collapse:collapse;border:{mvProject.MainTemplate.BorderColor} 1px solid;width:300px;table-layout: fixed; }}")
                        .WriteLine("h1.identify { font-weight:bold;margin-top:20px }")
                        .WriteLine("td.identify,p.identify,a.identify,a.identify:hover,td.gpx,p.gpx,a.gpx,a.gpx:hover {")
                        .WriteLine("  margin:0px")
                        .WriteLine("}")
                        .WriteLine("th.identify,td.identify,td.identifyPic {")
                        .WriteLine($"  border:{mvProject.MainTemplate.BorderColor} 1px dotted;padding:3px;")
                        .WriteLine("}")
                        .WriteLine(
                            $"th.identify {{ font-weight:bold;text-align:left;vertical-align:bottom;white-space:nowrap;background-color:{mvProject.MainTemplate.TabColor} }}")
                        .WriteLine("td.identifyPic { text-align:center }")
                        .WriteLine("td.identify { vertical-align:top }")
                        .WriteLine("table.identify .imgTable {width: 100%; height: auto; max-width:240px; display: block;}")

                        ' The GPX rules are the same as those WriteIdentifyCss adds to style.css.
                        If mvProject.HasGpxLayers Then
                            .WriteLine("table.gpx { }")
                            .WriteLine("h1.gpx { font-size:1.2rem;margin-top:20px;margin-left:0px }")
                            .WriteLine("h2.gpx { margin-top:10px;margin-bottom:2px }")
                            .WriteLine("h3.gpx { font-weight:normal;margin-top:5px;margin-bottom:10px }")
                            .WriteLine("th.gpx,td.gpx {")
                            .WriteLine("  padding:0px; vertical-align:top")
                            .WriteLine("}")
                        End If
                    End With
                Catch
                    ' Ignore this error
                Finally
                    writer.Flush()
                    writer.Close()
                End Try
            End Using
        End Sub

        ''' <summary>
        ''' Writes the media-query section at the end of style.css. Each block sets the content of
        ''' body:after, hidden by display:none, to a category name, so the last block that matches
        ''' decides the value: 'screen' by default, 'smallscreen' below 1200px, and 'smartphone' for
        ''' coarse pointers. The theme selector is used for select buttons and floating panes.
        ''' </summary>
        Private Shared Sub WriteCSSForDeviceDependentThings(objWrite As StreamWriter, objMVProject As MVProject, strDojoTheme As String)
            Dim blnTabContainerIsActiv As Boolean = objMVProject.MainTemplate.TabContainerIsVisible

            With objWrite
                ' css for different device media types
                .WriteLine("/* media query magic */")
                .WriteLine("body:after {")
                .WriteLine("  content:'screen';")
                .WriteLine("  display:none;")
                .WriteLine("}")

                ' css for media type = screen
                If blnTabContainerIsActiv Then
                    ' The desktop block and the wrapping max-width query are only written when a
                    ' tab container is visible. At exactly 1200px both queries match, and the
                    ' later small-screen rules win.
                    .WriteLine("@media screen and (min-width: 1200px) {")
                    .WriteLine("  body:after {")
                    .WriteLine("    content:'screen';")
                    .WriteLine("    display: none;")
                    .WriteLine("  }")
                    .WriteLine("  #MVtbSmallScreen,#MVtbSmartphone,#MVLegSmartphone{")
                    .WriteLine("    display:none;")
                    .WriteLine("  }")
                    .WriteLine("}")
                End If

                ' css for media-query screen smaller than 1200px
                If blnTabContainerIsActiv Then .WriteLine("@media screen and (max-width:1200px){")
                ' Without a visible tab container, the opening @media line above is skipped, so
                ' these small-screen rules sit at the top level and apply at every width. The
                ' closing brace after this group is written under the same condition and must stay
                ' paired with it.
                .WriteLine("  body:after {")
                .WriteLine("    content:'smallscreen';")
                .WriteLine("    display:none;")
                .WriteLine("  }")
                ' On narrow screens the side panels, their splitters, the title and the smartphone
                ' controls are hidden, and #MVtbSmallScreen is shown instead.
                .WriteLine(
                "  #MVtabContainer, #MVtabContainer_splitter, #MVborderTabContainer, #MVborderTabContainer_splitter, #MVtitle, #MVtbSmartphone,#MVLegSmartphone {")

                .WriteLine("    display:none;")
                .WriteLine("  }")

                .WriteLine("  #MVtbSmallScreen{")
                .WriteLine("    display:inline;")
                .WriteLine("  }")
                .WriteLine("  #MVlegendFP{min-width:280px;}")

                ' This caps select-button contents at 150px instead of the
                ' TabContainerInnerWidth-based value from WriteCSSForDijits. Both rules use the
                ' same selector, so this later one wins.
                .WriteLine($"  {strDojoTheme} .MVselLabel .dijitButtonContents {{max-width:150px;overflow:hidden;}}")
                If blnTabContainerIsActiv Then .WriteLine("}")

                ' css for smartphones - multitouch
                .WriteLine("@media (pointer: coarse) {")
                ' The coarse-pointer block comes after the small-screen block. On a narrow touch
                ' device, its display:inline for #MVtabContainer and #MVborderTabContainer
                ' therefore overrides the display:none above.
                .WriteLine("  body:after {")
                .WriteLine("    content:'smartphone';")
                .WriteLine("    display: none;")
                .WriteLine("  }")

                ' On touch devices the desktop chrome is hidden (splitters, title, toolbar, main
                ' site, overview, measure, coordinate and scale boxes). Only the map, the tab
                ' containers and the smartphone controls remain.
                .WriteLine(
                    "  #MVtabContainer_splitter,#MVborderTabContainer_splitter, #MVtitle ,#MVtoolbar,#MVmainSite,#MVoverviewFrame,#MVmeasure,#MVkoord,#MVmassstabContainer {")
                .WriteLine("    display:none;")
                .WriteLine("  }")
                .WriteLine(
                    "  #MVtbSmartphone,#MVLegSmartphone, #MVtabContainer, #MVborderTabContainer{")
                .WriteLine("    display:inline;")
                .WriteLine("  }")

                .WriteLine("  #MVoverviewFrame {")
                .WriteLine("    top:50px;")
                .WriteLine("  }")
                ' The tab containers fill the screen on touch devices; !important lets top:0 beat
                ' any non-important inline top value on those elements.
                .WriteLine("  #MVtabContainer, #MVborderTabContainer {")
                .WriteLine("    top:0 !important;")
                .WriteLine("    width:100%;")
                .WriteLine("    height:100%;")
                .WriteLine("  }")
                .WriteLine("  .MVmap {")
                .WriteLine("    width:100% !important;")
                .WriteLine("    height:100% !important;")
                .WriteLine("  }")

                .WriteLine($"  {strDojoTheme} .MVselLabel .dijitButtonContents {{max-width:200px;overflow:hidden;}}")
                ' On touch devices, tables and query results fill the screen. The floating-pane
                ' caps set by WriteCSSForDijits and WriteTableCss are lifted, the table content
                ' gets a larger bottom margin, and .recCloseBtn, which WriteTableCss hides, is
                ' shown.
                If objMVProject.HasTables Or objMVProject.Query.IsActivated Then
                    'full screen tables
                    .WriteLine($"  {strDojoTheme} .dojoxFloatingPaneCanvas {{")
                    .WriteLine("    max-width:none !important;")
                    .WriteLine("    max-height:none !important;")
                    .WriteLine("  }")
                    .WriteLine($"  {strDojoTheme} .tableFP .dojoxFloatingPaneCanvas {{")
                    .WriteLine("    max-width:none !important;")
                    .WriteLine("    max-height:none !important;")
                    .WriteLine("  }")
                    .WriteLine("  #MVtableContent {")
                    .WriteLine("    margin: 0 5px 20px 5px;")
                    .WriteLine("  }")
                    .WriteLine("  .recCloseBtn {display: inline;}")
                End If
                ' This closes the coarse-pointer media block, including the optional table rules
                ' written inside it.
                .WriteLine("}")
            End With
        End Sub

        ''' <summary>
        ''' Writes the Dojo widget overrides: content panes, select labels, the tab strip, title
        ''' panes, dialogs and sliders, plus accordion, zoom-to menu, floating-pane and legend rules
        ''' depending on flags. blnAsFloating adds the floating-pane and dialog look and the query
        ''' pane size. blnDatagraphsAlwaysVisible adds #MVgraphContainer to the content-pane padding
        ''' rule. The writer is flushed at the end but left open for the caller.
        ''' </summary>
        Private Shared Sub WriteCSSForDijits(objWrite As StreamWriter, strDojoTheme As String, objMvProject As MVProject, blnAsFloating As Boolean, blnDatagraphsAlwaysVisible As Boolean)
            Dim objTemplate As Templates.TemplateMain = objMvProject.MainTemplate

            With objWrite
                .WriteLine($"{strDojoTheme} .dijitContentPane {{background: none;}}")
                .WriteLine($"{strDojoTheme} .MVselLabel .dijitSelectLabel {{ text-align:left;height:1.2em}}")
                ' Select-button contents are capped at TabContainerInnerWidth minus 70; for
                ' example, 350 gives 280px. The legend .MVselect max-width further down uses the
                ' same formula.
                Dim width As Integer = (objTemplate.TabContainerInnerWidth - 70)
                .WriteLine($"{strDojoTheme} .MVselLabel .dijitButtonContents {{ max-width:{width}px;overflow:hidden}}")
                ' The tab strip is forced to 40px and colored with the tab color. The tab pane
                ' offset of 44px further down is chosen relative to this height.
                .WriteLine($"{strDojoTheme} .dijitTabListWrapper {{")
                .WriteLine("  height: 40px !important;")
                .WriteLine($"  background-color: {objTemplate.TabColor};")
                .WriteLine($"  border:1px solid {objTemplate.TabColor};")
                .WriteLine("  border-bottom:0;")
                .WriteLine("}")

                width = objMvProject.MainTemplate.TabContainerWidth - 50
                ' This resets background and padding on the split and border container panes,
                ' children and vertical splitters, so the page background shows through.
                .WriteLine(
                    $"{strDojoTheme} .dijitSplitContainer-dijitContentPane, {strDojoTheme} .dijitBorderContainer-dijitContentPane, {strDojoTheme} .dijitBorderContainer, {strDojoTheme} .dijitSplitterV, {strDojoTheme} .dijitGutterV, {strDojoTheme} .dijitSplitContainer-child, {strDojoTheme} .dijitBorderContainer-child {{")
                .WriteLine("  background: none;")
                .WriteLine("  padding:0;")
                .WriteLine("}")

                ' Toolbar buttons lose Dojo's border, background and shadow. The mobile variant's
                ' 5px padding in the next rule wins over the 10px here because it comes later at
                ' equal specificity.
                .WriteLine($"{strDojoTheme} .MVtbButton .dijitButtonNode, {strDojoTheme} .MVtbButtonMob .dijitButtonNode{{")
                .WriteLine("  border: 0px;")
                .WriteLine("  background:none;")
                .WriteLine("  box-shadow:none;")
                .WriteLine("  padding:10px;")
                .WriteLine("}")

                .WriteLine($"{strDojoTheme} .MVtbButtonMob .dijitButtonNode{{")

                .WriteLine("  padding:5px;")
                .WriteLine("}")

                ' Map-view icons and smartphone icons show an 18px window onto the shared
                ' toolbar.png image. The smartphone icon margin is then raised to 5px.
                .WriteLine($"{strDojoTheme} .dijitMapViewIcon, {strDojoTheme} .MVSmartIcon {{")
                .WriteLine("  background: url(""../pictures/toolbar.png"") no-repeat scroll 0 center;")
                .WriteLine("  width: 18px;")
                .WriteLine("  height: 18px;")
                .WriteLine("  text-align: center;")
                .WriteLine("  margin: 4px;")
                .WriteLine("}")

                .WriteLine($"{strDojoTheme} .MVSmartIcon {{")
                .WriteLine("  margin: 5px;")
                .WriteLine("}")

                ' Each icon class only moves the background-position within the toolbar.png set
                ' above, so the 18px box shows a different part of the image. These offsets must
                ' track the layout of that image.
                .WriteLine($"{strDojoTheme} .dijitMapViewIconLine {{ background-position: -252px; }}")
                .WriteLine($"{strDojoTheme} .dijitMapViewIconArea {{ background-position: -270px; }}")
                .WriteLine($"{strDojoTheme} .dijitMapViewIconSum {{ background-position: -288px; }}")
                .WriteLine($"{strDojoTheme} .dijitMapViewIconDistanceLocationToPOI {{ background-position: -702px; }}")
                .WriteLine($"{strDojoTheme} .dijitMapViewIconRouteLocationToPOI  {{ background-position: -720px; }}")

                If objMvProject.Query.IsActivated Then

                    ' The query floating pane may grow to the full viewport; written without the
                    ' theme prefix, it relies on its id for specificity against the 350px cap
                    ' below.
                    If blnAsFloating Then
                        .WriteLine("#MVqueryFP .dojoxFloatingPaneCanvas {")
                        .WriteLine("  max-width:100% !important;")
                        .WriteLine("  max-height:100% !important;")
                        .WriteLine("}")
                    End If
                End If

                .WriteLine($"{strDojoTheme} .dijitTextBox #MVshowKoord {{ width:180px;text-align: center;padding:3px; }}")

                ' With always-visible datagraphs, the graph container shares the padding and
                ' element background of tab and accordion content panes.
                If blnDatagraphsAlwaysVisible Then
                    .WriteLine(
                    $"{strDojoTheme} .dijitTabContainerTop-dijitContentPane, {strDojoTheme} .dijitAccordionContainer-dijitContentPane, #MVgraphContainer {{")
                Else
                    .WriteLine(
                    $"{strDojoTheme} .dijitTabContainerTop-dijitContentPane, {strDojoTheme} .dijitAccordionContainer-dijitContentPane {{")
                End If
                .WriteLine("  padding-top:20px;")
                .WriteLine("  padding-left:10px;")
                .WriteLine("  padding-right:10px;")
                .WriteLine($"  background-color:{objTemplate.BackgroundColorElements};")
                .WriteLine("}")

                ' Border-container panes take the page background rather than the element
                ' background used inside tabs.
                .WriteLine($"{strDojoTheme} .dijitBorderContainer-dijitContentPane {{")
                .WriteLine($"  background-color:{objTemplate.BackgroundColor};")
                .WriteLine("  border:0px;")
                .WriteLine("}")

                'tabcontainer css
                If objTemplate.ContainerTheme = ContainerThemeEnum.AccordionContainer Then
                    ' Accordion title rules are only written for the accordion container theme;
                    ' the tab rules below are written for every theme.
                    .WriteLine($"{strDojoTheme} .dijitAccordionTitle {{")
                    .WriteLine($"  color:{objTemplate.LightFontColor};")
                    .WriteLine("  border:0;")
                    .WriteLine($"  border-bottom:1px solid {objTemplate.BackgroundColorElements};")
                    .WriteLine($"  background:{objTemplate.TabColor} none;")
                    .WriteLine("  padding-top: 10px;")
                    .WriteLine("  padding-bottom: 10px;")
                    .WriteLine("}")

                    .WriteLine($"{strDojoTheme} .dijitAccordionTitle:hover {{")
                    .WriteLine($"  color:black;")
                    .WriteLine("  border:0;")
                    .WriteLine($"  border-bottom:1px solid {objTemplate.BackgroundColorElements};")
                    .WriteLine($"  background-color:{objTemplate.TabColor};")
                    .WriteLine("  padding-top: 10px;")
                    .WriteLine("  padding-bottom: 10px;")
                    .WriteLine("}")

                    .WriteLine(
                    $"{strDojoTheme} .dijitAccordionTitleSelected,{strDojoTheme} .dijitAccordionTitleSelected:hover {{")
                    .WriteLine("  height:21px !important;")
                    .WriteLine("  color:black !important;")
                    .WriteLine("  border:0;")
                    .WriteLine($"  border-bottom:1px solid {objTemplate.TabColor};")
                    .WriteLine($"  background-color:{objTemplate.BackgroundColorElements} !important;")
                    .WriteLine("  padding-top: 10px;")
                    .WriteLine("  padding-bottom: 10px;")
                    .WriteLine("}")

                    .WriteLine($"{strDojoTheme} .dijitAccordionChildWrapper {{")
                    .WriteLine("  border:0;")
                    .WriteLine("}")
                End If


                'tab/titlebar css
                .WriteLine($"{strDojoTheme} .dijitTab {{")
                ' Unselected tabs use the tab color with light text, and hover turns the text
                ' black. The checked tab takes the element background color with !important, so it
                ' matches the content pane under it, which uses the same color.
                .WriteLine($"  background:{objTemplate.TabColor} none;")
                .WriteLine($"  color:{objTemplate.LightFontColor};")
                .WriteLine("  height:19px !important;")
                .WriteLine("  border:0;")
                .WriteLine("  margin-top:0px;")
                .WriteLine("  padding-top:11px !important;")
                .WriteLine("  padding-bottom:11px !important;")
                .WriteLine("}")

                .WriteLine($"{strDojoTheme} .dijitTab:hover {{")
                .WriteLine($"  background-color:{objTemplate.TabColor};")
                .WriteLine("  color:black;")
                .WriteLine("  border:0;")
                .WriteLine("  margin-top:0px;")
                .WriteLine("  padding-top:11px !important;")
                .WriteLine("  padding-bottom:11px !important;")
                .WriteLine("}")

                .WriteLine(
                    $"{strDojoTheme} .dijitTabChecked, {strDojoTheme} .dijitTabChecked:hover {{")
                .WriteLine($"  background-color:{objTemplate.BackgroundColorElements} !important;")
                .WriteLine("  color:black;")
                .WriteLine("  border:0;")
                .WriteLine("  margin-top:0px;")
                .WriteLine("  padding-top:11px !important;")
                .WriteLine("  padding-bottom:11px !important;")
                .WriteLine("}")

                ' The checked tab's :before pseudo-element is painted in the same element color as
                ' the tab.
                .WriteLine($"{strDojoTheme} .dijitTabContainerTop-tabs .dijitTabChecked:before {{")
                .WriteLine($"  background-color:{objTemplate.BackgroundColorElements} !important;")
                .WriteLine("}")

                .WriteLine($"{strDojoTheme} .dijitTabContainerTop-tabs {{")
                .WriteLine("  padding:0;")
                .WriteLine("  border:0;")
                .WriteLine("}")
                .WriteLine($"{strDojoTheme} .dijitTabContainerTop-spacer {{")
                .WriteLine("  height: 0;")
                .WriteLine("  border:0;")
                .WriteLine("}")
                .WriteLine($"{strDojoTheme} .dijitTabPaneWrapper {{")

                ' Places the tab pane 44px from the top, below the 40px tab list wrapper.
                ' !important lets it win over a non-important inline top value.
                .WriteLine("  top:44px !important;")
                .WriteLine("  border:0;")
                .WriteLine("  -webkit-border-radius: 0;")
                .WriteLine("  border-radius:  0;")
                .WriteLine("}")
                .WriteLine($"{strDojoTheme} .dijitTitlePaneContentOuter {{")
                .WriteLine("  background:none;")
                .WriteLine($"  border:1px solid {objTemplate.TabColor};")
                .WriteLine("  overflow:auto;")
                .WriteLine("}")

                ' Title panes, floating panes and dialogs share one title bar look, built from the
                ' tab color and the light font color.
                .WriteLine(
                    $"{strDojoTheme} .dijitTitlePaneTitle, {strDojoTheme} .dojoxFloatingPaneTitle, {strDojoTheme} .dijitDialogTitleBar {{")
                .WriteLine($"  color:{objTemplate.LightFontColor};")
                .WriteLine($"  background:{objTemplate.TabColor} none;")
                .WriteLine($"  border:1px solid {objTemplate.TabColor};")
                .WriteLine("  margin-top:1px;")
                .WriteLine("}")

                .WriteLine($"{strDojoTheme} .dijitDialogCloseIcon {{")
                .WriteLine("  margin-top:6px;")
                .WriteLine("}")

                ' Title panes inside #MVzoomObjects override that look with fixed gray and black
                ' and have no bottom border.
                .WriteLine("#MVzoomObjects * .dijitTitlePaneTitle  {")
                .WriteLine("  color:black;")
                .WriteLine("  background:#E8E8E8 none;")
                .WriteLine("  border-style:solid solid none solid;")
                .WriteLine("}")

                ' The menu rules are only written when zoom-to is both activated and advanced.
                If objMvProject.ZoomTo.IsActivated And objMvProject.ZoomTo.Advanced Then
                    .WriteLine($"{strDojoTheme} .dijitMenu  {{")
                    .WriteLine("  border: 1px solid #b3b3b3;")
                    .WriteLine("  background:#fff url(""images/validationInputBg.png"") repeat-x top left;")
                    ' A declaration whose property name starts with # is not valid standard CSS,
                    ' so standard browsers drop this line and keep the .png background set above.
                    .WriteLine("  #background:#fff url(""images/validationInputBg.gif"") repeat-x top left;")
                    .WriteLine("}")

                    .WriteLine($"{strDojoTheme} .MVCategoriesMenu .dijitMenuArrowCell {{")
                    .WriteLine("  border-left: 1px solid #9b9b9b;")
                    .WriteLine("  padding: 0px 0.5em !important;")
                    .WriteLine("  background: #e3e3e3;")
                    .WriteLine("}")

                    .WriteLine($"{strDojoTheme} .MVCategoriesMenu  .dijitMenuItem td {{")
                    .WriteLine("  padding: 3px 8px 3px 0px ;")
                    .WriteLine("}")

                    .WriteLine($"{strDojoTheme} .MVCategoriesMenu  .dijitMenuItemLabel {{")
                    .WriteLine("  font-style: italic;")
                    .WriteLine("  color: #aaa;")
                    .WriteLine("}")
                End If


                ' Floating panes and dialogs get rounded, shadowed frames. Canvases are capped at
                ' 350 by 550px with !important. .tableFP panes escape the cap through their longer
                ' selector in WriteTableCss, and the coarse-pointer block lifts it on touch
                ' devices.
                If blnAsFloating Then
                    .WriteLine($"{strDojoTheme} .dojoxFloatingPane {{")
                    .WriteLine("  padding: 3px;")
                    .WriteLine("  border: 0;")
                    .WriteLine("  border-radius: 5px;")
                    .WriteLine("  box-shadow:5px 5px 20px #666;")
                    .WriteLine($"  background-color:{objTemplate.BackgroundColorElements};")
                    .WriteLine("}")

                    .WriteLine($"{strDojoTheme} .dijitDialog {{")
                    .WriteLine("  padding: 3px;")
                    .WriteLine("  border: 0;")
                    .WriteLine("  border-radius: 5px;")
                    .WriteLine("  box-shadow:5px 5px 20px #666;")
                    .WriteLine($"  background-color:{objTemplate.BackgroundColorElements};")
                    .WriteLine("}")

                    .WriteLine($"{strDojoTheme} .dojoxFloatingPaneCanvas {{")
                    .WriteLine("  width:100% !important;")
                    .WriteLine("  height:100% !important;")
                    .WriteLine("  max-width:350px !important;")
                    .WriteLine("  max-height:550px !important;")
                    .WriteLine("  overflow:auto;")
                    .WriteLine($"  background-color:{objTemplate.BackgroundColorElements};")
                    .WriteLine("}")

                    .WriteLine($"{strDojoTheme} .dojoxFloatingPaneContent {{")
                    .WriteLine($"  background-color:{objTemplate.BackgroundColorElements};")
                    .WriteLine("  overflow:visible;")
                    .WriteLine("}")
                End If

                ' The opacity slider rule is only needed when some layer has an opacity slider.
                If objMvProject.HasOpacitySlider Then
                    .WriteLine(".MVoSlider {")
                    .WriteLine("  margin: 5px 10px 15px 36px;")
                    .WriteLine("  width: 25%;")
                    .WriteLine("}")
                End If

                ' Slider handle and hover bars are forced to gray with !important, overriding the
                ' theme's colors.
                .WriteLine($"{strDojoTheme} .dijitSliderImageHandle::after {{")
                .WriteLine("  background: gray !important;")
                .WriteLine("}")

                .WriteLine($"{strDojoTheme}  .dijitSliderHover.dijitSliderProgressBarH, {strDojoTheme}  .dijitSliderHover.dijitSliderLeftBumper {{")
                .WriteLine("  background-color: gray !important;")
                .WriteLine("}")

                ' Popups take the element background, matching tab content panes.
                .WriteLine($"{strDojoTheme} .dijitPopup > .dijitContentPane {{")
                .WriteLine($"  background:{objTemplate.BackgroundColorElements};")
                .WriteLine("}")

                If objMvProject.LegendTemplate.IsActivated Then
                    ' The legend button is a flat bordered box. It dims and shows a not-allowed
                    ' cursor when disabled, and grays any .fa icon inside its span.
                    .WriteLine(".MVlegendButton {")
                    .WriteLine("  position: relative;")
                    .WriteLine("  padding: 0;")
                    .WriteLine("  overflow: hidden;")
                    .WriteLine("  border-radius: 2px;")
                    .WriteLine("  /*box-shadow: 0 1px 4px rgba(0, 0, 0, .6);*/")
                    .WriteLine("  border-style: solid;")
                    .WriteLine("  border-width: 1px;")
                    .WriteLine("  border-color: #9e9e9e;")
                    .WriteLine("  cursor: pointer;")
                    .WriteLine("  background: #fff;")
                    .WriteLine("  transition: background-color .3s;")
                    .WriteLine("}")

                    .WriteLine(".MVlegendButton:disabled {")
                    .WriteLine("  cursor: Not-allowed;")
                    .WriteLine("  opacity: 0.65;")
                    .WriteLine("}")

                    .WriteLine(".MVlegendButton:hover {")
                    .WriteLine("  background-color: #dddddd;")
                    .WriteLine("}")

                    .WriteLine(".MVlegendButton span {")
                    .WriteLine("  display: block;")
                    .WriteLine("  padding: 6px 12px;")
                    .WriteLine("}")

                    .WriteLine(".MVlegendButton .faMV {")
                    .WriteLine("  width:18px;")
                    .WriteLine("  height:18px;")
                    .WriteLine("  padding: 6px;")
                    .WriteLine("}")

                    .WriteLine(".MVlegendButton:disabled span > .fa {")
                    .WriteLine("  color: gray;")
                    .WriteLine("}")

                    ' A legend row is laid out as a single-line flex row aligned on the text
                    ' baseline. The button group is pushed to the right by its auto left margin.
                    .WriteLine(".MVlegC {")
                    .WriteLine("  display: flex;")
                    .WriteLine("  flex-wrap: nowrap;")
                    .WriteLine("  align-items: baseline;")
                    .WriteLine("  margin-bottom:0;")
                    .WriteLine("}")

                    .WriteLine(".MVcheckBut {")
                    .WriteLine("  width: 28px;")
                    .WriteLine("  margin: 0;")
                    .WriteLine("}")

                    .WriteLine($"{strDojoTheme} .MVcheckBut .dijitButtonNode {{")
                    .WriteLine("  border: 0px;")
                    .WriteLine("  background: none;")
                    .WriteLine("  box-shadow: none;" & vbTab)
                    .WriteLine("}")

                    .WriteLine(".MVdivBut {")
                    .WriteLine("  padding-left: 2em;")
                    .WriteLine("  margin-left: auto;")
                    .WriteLine("  white-space: nowrap;")
                    .WriteLine("}")

                    ' Collapsible legend panels are built in pure CSS: each .MVLegPanel holds a
                    ' hidden input, then a label, then a .MVLegPanel-content. The ~ and +
                    ' combinators below only match siblings that follow the input, so the markup
                    ' must keep this order.
                    .WriteLine(".MVLegPanel {")
                    .WriteLine("  position: relative;")
                    .WriteLine("  margin-bottom: 1px;")
                    .WriteLine("  width: 100%;")
                    .WriteLine("}")

                    ' The input is made invisible and placed behind with opacity 0 and z-index -1;
                    ' clicking its label changes its checked state.
                    .WriteLine(".MVLegPanel input {")
                    .WriteLine("  position: absolute;")
                    .WriteLine("  opacity: 0;")
                    .WriteLine("  z-index: -1;")
                    .WriteLine("}")

                    .WriteLine(".MVLegPanel label {")
                    .WriteLine("  position: relative;")
                    .WriteLine("  display: block;")
                    .WriteLine("  padding: 0 0 1em 3em;")
                    .WriteLine("  cursor: pointer;")
                    .WriteLine("}")

                    .WriteLine(".MVLegPanel-content {")
                    ' The content starts collapsed at max-height 0. Animating max-height rather
                    ' than height lets the .35s transition run without knowing the content's
                    ' height.
                    .WriteLine("  max-height: 0;")
                    .WriteLine("  overflow: hidden;")
                    .WriteLine("  margin-left: 3em;")
                    .WriteLine("  -webkit-transition: max-height .35s;")
                    .WriteLine("  transition: max-height .35s;")
                    .WriteLine("}")

                    ' Disabled legend items are dimmed and ignore pointer events.
                    .WriteLine(".MVLegDisabled {")
                    .WriteLine("  opacity: 0.4 !important;")
                    .WriteLine("  pointer-events: none;")
                    .WriteLine("  cursor: Not-allowed;")
                    .WriteLine("}")

                    .WriteLine("/* checked */")
                    ' Checking the input lifts the content's max-height to inherit, which opens
                    ' the panel with the transition above.
                    .WriteLine(".MVLegPanel input:checked ~ .MVLegPanel-content {")
                    .WriteLine("  max-height: inherit;")
                    .WriteLine("}")

                    .WriteLine("/* Icon */")
                    ' The arrow sits absolutely in the label's 3em left padding, so it does not
                    ' move the label text.
                    .WriteLine(".MVLegPanel label::before {")
                    .WriteLine("  position: absolute;")
                    .WriteLine("  left: 0;")
                    .WriteLine("  top: 2px;")
                    .WriteLine("  display: block;")
                    .WriteLine("  width: 3em;")
                    .WriteLine("  text-align: center;")
                    .WriteLine("  -webkit-transition: all 0.35s;")
                    .WriteLine("  transition: all 0.35s;")
                    .WriteLine("}")

                    ' Every checkbox panel shows the same escaped glyph as its arrow. The :checked
                    ' rule below turns it 180 degrees, with the .35s transition.
                    .WriteLine(".MVLegPanel input[type=checkbox] + label::before {")
                    .WriteLine("  content: ""\25BC"";")
                    .WriteLine("}")

                    ' Inputs with class noLeg keep the glyph but make it fully transparent, so
                    ' those panels show no visible arrow.
                    .WriteLine(".MVLegPanel input[class=noLeg] + label::before {")
                    .WriteLine("  content: ""\25BC"";")
                    .WriteLine("  opacity: 0")
                    .WriteLine("}")

                    .WriteLine(".MVLegPanel input[type=checkbox]:checked + label::before {")
                    .WriteLine("  transform: rotate(180deg);")
                    .WriteLine("}")

                    .WriteLine(".MVLegPanel .MVselect {")
                    .WriteLine("  width: 99%;")
                    ' The select cap repeats the TabContainerInnerWidth minus 70 formula, so
                    ' legend selects and select-button contents end at the same width.
                    .WriteLine($"  max-width: {(objTemplate.TabContainerInnerWidth - 70).ToString()}px;")
                    .WriteLine("}")

                End If

            End With
            ' Only flushes; the writer stays open because WriteStyleCss keeps writing to it.
            objWrite.Flush()
        End Sub

        ''' <summary>
        ''' Writes the floating-pane, record table and sort icon rules for attribute tables and
        ''' query results. Both .tableFP and general canvas caps use !important, so the longer
        ''' .tableFP selector wins and table panes reach 800px. #MVtableContent margins and the
        ''' hidden .recCloseBtn are overridden again in the coarse-pointer block.
        ''' </summary>
        Private Shared Sub WriteTableCss(objWrite As StreamWriter, strDojoTheme As String, objMvProject As MVProject)

            With objWrite

                .WriteLine($"{strDojoTheme} .tableFP .dojoxFloatingPaneCanvas {{")
                .WriteLine("  max-width:800px !important;")
                .WriteLine("  max-height:550px !important;")
                .WriteLine("}")

                .WriteLine($"{strDojoTheme} .tableFP .dojoxFloatingPaneTitle {{")
                .WriteLine("  margin-bottom:5px;")
                .WriteLine("}")

                .WriteLine("#MVtableContent { margin: 0 5px 5px 5px; }")
                .WriteLine(".recCloseBtn {margin-left: 10px; display: none;}")
                Dim tabColor As String = objMvProject.MainTemplate.TabColor
                ' ColorScheme is lowercased before comparing, so any casing of anthracite switches
                ' header cells to lightgray. A Nothing ColorScheme makes ToLower throw a
                ' NullReferenceException.
                If objMvProject.MainTemplate.ColorScheme.ToLower = "anthracite" Then
                    tabColor = "lightgray"
                End If


                .WriteLine(
                    $"table.recTable {{ border:{objMvProject.MainTemplate.BorderColor} 2px solid;border-collapse:collapse;empty-cells:show;width:100% }}")
                .WriteLine(
                    $".recTable td {{ padding:3px; border:1px solid {objMvProject.MainTemplate.BorderColor};vertical-align:top }}")
                ' The selector list begins with a bare th, so this header style applies to every
                ' th in the page, and also to td cells with class recTable.
                .WriteLine(
                    $"th, td.recTable {{ font-weight:bold;text-align:left;vertical-align:top;background-color:{tabColor};border:none;border-left:{objMvProject.MainTemplate.BorderColor} 1px solid;padding:3px }}")

                ' Table images keep their aspect ratio but are capped at 70px high.
                .WriteLine("table.recTable .imgTable {width: auto; height: auto; max-height:70px}")
                .WriteLine("table.recTable .imgTableTop { border:none }")
                ' The sort icon box takes the template border color through string concatenation
                ' rather than interpolation, so no brace escaping is needed.
                .WriteLine(
                    "table.recTable .imgAsc { margin-top:4px;margin-left:0px;margin-right:5px;border:1px solid " &
                    objMvProject.MainTemplate.BorderColor & ";width:16px;height:16px}")
                ' Alternating rows use a white background.
                .WriteLine(".recTableBGAlter { background-color:white }")

            End With
        End Sub

        ''' <summary>
        ''' Writes the screen rules for identify result tables, plus GPX rules when GPX layers
        ''' exist. Like WriteIdentifyprintCss, it swallows any exception and flushes in Finally, but
        ''' the writer stays open for WriteStyleCss.
        ''' </summary>
        Private Shared Sub WriteIdentifyCss(objWrite As StreamWriter, objMvProject As MVProject)
            Try
                With objWrite
                    .WriteLine("table.identify {")
                    .WriteLine("  table-layout: fixed;")
                    .WriteLine("  min-width:280px;")
                    .WriteLine("  width:100%;")
                    .WriteLine("  margin-top:10px;")
                    .WriteLine("  border-collapse:collapse;")
                    .WriteLine($"  border:{objMvProject.MainTemplate.BorderColor} 1px solid;")
                    .WriteLine("  background-color:white;")
                    .WriteLine("}")
                    ' The first column may take up to 75% of the fixed-layout table. break-all
                    ' lets long values wrap anywhere instead of widening it.
                    .WriteLine(
                    ".identify td:nth-child(1) { max-width:75%; width: auto; overflow:hidden;word-break:break-all; }")
                    .WriteLine("h1.identify { font-weight:bold;margin-top:20px }")
                    .WriteLine(
                    "td.identify,p.identify,a.identify,a.identify:hover { font-size:0.8em }")
                    ' Screen identify cells use fixed silver dotted borders. The NoBorder variants
                    ' that follow remove them for cells that use those classes instead.
                    .WriteLine("th.identify,td.identify,td.identifyPic {  border:silver 1px dotted;padding:3px }")

                    .WriteLine("th.identifyNoBorder,td.identifyNoBorder,td.identifyPicNoBorder {")
                    .WriteLine("  border:0 none;")
                    .WriteLine("}")

                    ' Header cells take the tab color and never wrap.
                    .WriteLine(
                    $"th.identify {{ font-weight:bold;text-align:left;vertical-align:bottom;white-space:nowrap;background-color:{objMvProject.MainTemplate.TabColor} }}")

                    .WriteLine("td.identifyPic { text-align:center }")
                    .WriteLine("td.identify { vertical-align:top }")
                    .WriteLine("table.identify .imgClose { padding-bottom:3px;padding-right:3px }")
                    .WriteLine("table.identify .imgTable {width: 100%; max-width:240px; display:block;}")

                    If objMvProject.HasGpxLayers Then
                        .WriteLine("table.gpx { }")
                        .WriteLine("h1.gpx { font-size:1.2rem;margin-top:20px;margin-left:0px }")
                        .WriteLine("h2.gpx { margin-top:10px;margin-bottom:2px }")
                        .WriteLine("h3.gpx { font-weight:normal;margin-top:5px;margin-bottom:10px }")
                        .WriteLine("th.gpx,td.gpx {")
                        .WriteLine("  padding:0px; vertical-align:top")
                        .WriteLine("}")
                    End If

                End With
            Catch
                ' Ignore this error
            Finally
                objWrite.Flush()
            End Try
        End Sub

        ''' <summary>
        ''' Returns one of ten CSS color names for the GPX tab container background. Callers use the
        ''' result directly as a CSS value.
        ''' </summary>
        Private Shared Function GetRandomColor() As String
            Dim strColorCode As String = String.Empty
            Dim colorCodes = New String() {"lightskyblue", "lightseagreen", "lightslategray", "dodgerblue", "indianred", "salmon",
                                           "cornflowerblue", "mediumaquamarine", "mediumpurple", "cadetblue"}
            ' Rnd returns a Single in [0, 1). Multiplying by the 10 entries and truncating with
            ' Int gives an index from 0 to 9, so the array is never overrun. The draw comes from
            ' VB's shared Rnd generator.
            Dim randomNumber As Integer = CInt(Int(colorCodes.Length * Rnd()))
            strColorCode = colorCodes(randomNumber)
            Return strColorCode
        End Function
    End Class
End Namespace

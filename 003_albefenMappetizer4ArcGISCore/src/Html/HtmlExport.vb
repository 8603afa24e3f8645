Imports albefen.Mappetizer4ArcGIS.Core.Datagraphs
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports albefen.Mappetizer4ArcGIS.Core.Legend
Imports albefen.Mappetizer4ArcGIS.Core.Management

Namespace Html
    ''' <summary>
    ''' Builds the export pages from Project into ExportFolder. Both properties must be set before
    ''' Save: every writer here dereferences Project, and Save combines ExportFolder into the target
    ''' path.
    ''' </summary>
    Friend Class HtmlExport
        ''' <summary>
        ''' Folder that receives index.html or print.html. Other methods here write their files to
        ''' Project.ExportPath or to the embfiles path from ExportFactory, not to this property.
        ''' </summary>
        Friend Property ExportFolder As String
        Friend Property Project As MVProject

        ''' <summary>
        ''' Save(False) writes index.html and Save(True) writes print.html; the StreamWriter is
        ''' opened with append False, so each call replaces the file. The head is written in a fixed
        ''' order (meta tags, title, Dojo theme and loader, fonts, the page stylesheets, scripts).
        ''' Because style.css and add_style.css come after the Dojo theme, their rules win over the
        ''' theme's at equal specificity.
        ''' </summary>
        Friend Sub Save(ByVal blnPrintPage As Boolean)
            Dim strPath As String = String.Empty
            ' Save always passes True, so both pages get the full set of metadata tags from
            ' WriteHtmlHeader.
            Dim blnFullHeader As Boolean = True

            If Not blnPrintPage Then
                strPath = System.IO.Path.Combine(Me.ExportFolder, "index.html")
            Else
                strPath = System.IO.Path.Combine(Me.ExportFolder, "print.html")
            End If

            'Open stream
            Using objWrite As New System.IO.StreamWriter(strPath, False, IOHelpers.GetEncoding(EncodingEnum.EncodingUTF8WithoutBOM))
                ' Writes the doctype and opens html and head. The head stays open until the
                ' closing tag further down, so every line until then lands inside head.
                WriteHtmlHeader(objWrite, blnFullHeader)
                ' The travel-diary title needs both GPX layers and a non-empty GpxDataName and
                ' inserts that name as it is. Otherwise the project name is HTML-encoded, so a
                ' name such as "A & B" becomes "A &amp; B".
                If Me.Project.HasGpxLayers And Not String.IsNullOrEmpty(Me.Project.GpxDataName) Then
                    objWrite.WriteLine("<title>Mappetizer Travel Diary - " & Me.Project.GpxDataName & "</title>")
                Else
                    objWrite.WriteLine("<title>" & System.Web.HttpUtility.HtmlEncode(Me.Project.Name) & "</title>")
                End If
                WriteDojoSection(objWrite, blnPrintPage)
                ' FontAwesomePathForExport is written as a complete line of markup, while the
                ' Roboto path on the next line is only a URL that gets wrapped in a link tag here.
                objWrite.WriteLine(Me.Project.DojoTemplate.FontAwesomePathForExport)
                objWrite.WriteLine("<link rel = ""stylesheet"" type='text/css' href=""" & Me.Project.DojoTemplate.RobotoPathForExport & """>")
                objWrite.WriteLine("<link rel=""stylesheet"" href=""embfiles/style.css"">")
                ' Only the print page with identifies gets this stylesheet, which is the same
                ' condition under which WriteBodyPrint writes its MVidentifyContainer.
                If blnPrintPage And Me.Project.HasIdentifies Then
                    objWrite.WriteLine("<link rel=""stylesheet"" href=""embfiles/identifyprint.css"">")
                End If
                ' The link to embfiles/add_style.css is written only when the template's
                ' AdditionalCssPath file exists at export time. Because it follows style.css, its
                ' rules override it at equal specificity.
                If System.IO.File.Exists(Me.Project.MainTemplate.AdditionalCssPath) Then
                    objWrite.WriteLine("<link rel=""stylesheet"" href=""embfiles/add_style.css"">")
                End If
                ' The print layout gives boxes exact mm sizes together with 1px borders. With
                ' border-box, borders count inside the stated width and height, and inheriting the
                ' value lets every element and pseudo-element size the same way.
                If blnPrintPage Then
                    objWrite.WriteLine("<style>")
                    objWrite.WriteLine("body { box-sizing: border-box; }")
                    objWrite.WriteLine("*, ::before, ::after { box-sizing: inherit; }")
                    objWrite.WriteLine("</style>")
                End If
                ' The script tags come after all stylesheets and execute in the order
                ' WriteScriptSection writes them.
                WriteScriptSection(objWrite, blnPrintPage)
                objWrite.WriteLine("<script type=""text/javascript""></script>")
                objWrite.WriteLine(String.Empty)
                objWrite.WriteLine("</head>")
                ' Only index.html gets the dijit layout. print.html gets an absolutely positioned
                ' page whose size comes from the print page dimensions.
                If Not blnPrintPage Then
                    WriteBodyDijit(objWrite)
                Else
                    WriteBodyPrint(objWrite)
                End If
                ' Both body writers close body themselves, so only the html element is left to
                ' close.
                objWrite.WriteLine("</html>")
                'Close stream
                objWrite.Flush()
                objWrite.Close()
            End Using
        End Sub

        ''' <summary>
        ''' Writes the theme, FloatingPane, ResizeHandle and Lightbox stylesheets only for the
        ''' interactive page, and the Dojo loader script for both pages. The loader config takes its
        ''' locale from Project.Language. For example, language "fr" with the tab container theme
        ''' gives data-dojo-config "locale:'fr', parseOnLoad: true".
        ''' </summary>
        Private Sub WriteDojoSection(ByVal objWrite As System.IO.StreamWriter, ByVal blnPrintPage As Boolean)
            Dim blnParse As Boolean = True

            If Not blnPrintPage Then
                objWrite.WriteLine("<link rel=""stylesheet"" href=""" & Me.Project.DojoTemplate.DojoThemePath & """>")
                objWrite.WriteLine("<link rel=""stylesheet"" href=""" & Me.Project.DojoTemplate.DojoPathForExport & "/dojox/layout/resources/FloatingPane.css"">")
                objWrite.WriteLine("<link rel=""stylesheet"" href=""" & Me.Project.DojoTemplate.DojoPathForExport & "/dojox/layout/resources/ResizeHandle.css"">")
                ' The Lightbox stylesheet is added when identifies or attribute hyperlinks exist,
                ' the same two flags that also pull in the greybox scripts in WriteScriptSection.
                If Me.Project.HasIdentifies Or Me.Project.HasArcMapAttributeHyperlinks Then
                    objWrite.WriteLine("<link rel=""stylesheet"" href=""" & Me.Project.DojoTemplate.DojoPathForExport & "/dojox/image/resources/Lightbox.css"">")
                End If
            End If
            If Me.Project.MainTemplate.ContainerTheme = ContainerThemeEnum.AccordionContainer Then
                'If there is the accordeon container, its better to parse manual, because the tabcontainer must be created here. Otherwise
                'sometimes the tabcontainer isn't created, so the height and the needed attributes are missing
                blnParse = False
            End If

            ' Boolean.ToString yields "True" or "False". Lowercasing turns it into a JavaScript
            ' literal inside the config attribute, so the accordion case produces parseOnLoad:
            ' false.
            objWrite.WriteLine("<script src=""" & Me.Project.DojoTemplate.DojoCorePath & """ type=""text/javascript"" data-dojo-config=""locale:'" & Me.Project.Language & "', parseOnLoad: " & blnParse.ToString().ToLower & """></script>")
        End Sub

        ''' <summary>
        ''' Copies the dojothemes folder from the utilities "tools" path into a dojothemes folder
        ''' under Project.ExportPath. The copy runs synchronously on the calling thread.
        ''' DirectoryInfo.FullName turns a relative ExportPath into an absolute one before it is
        ''' combined.
        ''' </summary>
        Private Sub CopyDojoThemeAsync()
            'First create a new directory info, so the path is checked
            Dim objProjectDir As New System.IO.DirectoryInfo(Me.Project.ExportPath)
            My.Computer.FileSystem.CopyDirectory(System.IO.Path.Combine(Helpers.IOHelpers.GetUtilitiesPath("tools"), "dojothemes"), System.IO.Path.Combine(objProjectDir.FullName, "dojothemes"))
        End Sub

        ''' <summary>
        ''' Each script tag is written only when a project feature needs it, so several flags can
        ''' pull in one file. For example, Query.IsActivated alone adds table.js, selrecords.js and
        ''' query.js, and it also opens the query panes in WriteBodyDijit and WriteDivLeftContainer.
        ''' </summary>
        Private Sub WriteScriptSection(ByVal objWrite As System.IO.StreamWriter, ByVal blnPrintPage As Boolean)
            With Me.Project
                ' GB_ROOT_DIR is set in an inline script before the greybox script tags, so the
                ' global already exists when those scripts run. The block is needed for
                ' datagraphs, identifies or attribute hyperlinks.
                If .HasDatagraphs Or .HasIdentifies Or .HasArcMapAttributeHyperlinks Then
                    objWrite.WriteLine("<script type=""text/javascript"">")
                    objWrite.WriteLine("var GB_ROOT_DIR = ""greybox/"";")
                    objWrite.WriteLine("</script>")
                    objWrite.WriteLine("<link href=""greybox/gb_styles.css"" rel=""stylesheet"" type=""text/css"" />")
                    objWrite.WriteLine("<script type=""text/javascript"" src=""greybox/AJS.js""></script>")
                    objWrite.WriteLine("<script type=""text/javascript"" src=""greybox/AJS_fx.js""></script>")
                    objWrite.WriteLine("<script type=""text/javascript"" src=""greybox/gb_scripts.js""></script>")
                End If
                ' syslib.js is written on every page, ahead of the other embfiles scripts, so it
                ' is loaded before all of them.
                objWrite.WriteLine("<script src=""embfiles/syslib.js"" type=""text/javascript""></script>")
                ' tools.js serves charts in identifies, datagraphs, cluster symbols and shared
                ' layers; any one of these flags is enough.
                If .HasIdentifiesAsChart Or .HasDatagraphs Or .HasClusterSymbolic Or .SharedLayers.IsActivated Then
                    objWrite.WriteLine("<script src=""embfiles/tools.js"" type=""text/javascript""></script>")
                End If
                If .HasTables Or .Query.IsActivated Then
                    objWrite.WriteLine("<script src=""embfiles/table.js"" type=""text/javascript""></script>")
                End If
                ' Each page gets exactly one of print.js and variables.js: print.js for print.html
                ' and variables.js for index.html.
                If blnPrintPage Then
                    objWrite.WriteLine("<script src=""embfiles/print.js"" type=""text/javascript"" charset=""UTF-8""></script>")
                Else
                    objWrite.WriteLine("<script src=""embfiles/variables.js"" type=""text/javascript"" charset=""UTF-8""></script>")
                End If
                ' selrecords.js is shared by query, zoom-to, gazetteer, parcel search and
                ' identify.
                If .Query.IsActivated Or .ZoomTo.IsActivated Or .Gazetteer.IsActivated Or .HasIdentifies Or .ParcelSearch.IsActivated Then
                    objWrite.WriteLine("<script src=""embfiles/selrecords.js"" type=""text/javascript""></script>")
                End If
                ' identify.js is needed not only for identifies but also when the gazetteer or
                ' parcel search show attributes, or when a Wikipedia or routing web service is
                ' present.
                If .HasIdentifies Or (.Gazetteer.IsActivated And .Gazetteer.ShowAttributes) Or (.ParcelSearch.IsActivated And .ParcelSearch.ShowAttributes) Or .HasWebService(WebServiceTypeEnum.WebServiceTypeWikipedia) Or .HasWebService(WebServiceTypeEnum.WebServiceTypeRouting) Then
                    objWrite.WriteLine("<script src=""embfiles/identify.js"" type=""text/javascript""></script>")
                End If
                If .DatabaseSettings.IsActivated Then
                    objWrite.WriteLine("<script src=""embfiles/db.js"" type=""text/javascript""></script>")
                End If
                If .Query.IsActivated Then
                    objWrite.WriteLine("<script src=""embfiles/query.js"" type=""text/javascript""></script>")
                End If
                ' webtools.js covers tile servers, WMS, WMTS, GPX, any web service, and maps that
                ' AOHelpers.IsWebMercator reports as Web Mercator. HasMapTileServers is called
                ' with False here but with True in WriteMapCredit.
                If .HasMapTileServers(False) Or .HasWmsLayers Or .HasWmtsLayers Or .HasGpxLayers Or .HasWebService Or AOHelpers.IsWebMercator(Me.Project) Then
                    objWrite.WriteLine("<script src=""embfiles/webtools.js"" type=""text/javascript""></script>")
                End If
                If .HasGpxLayers Then
                    objWrite.WriteLine("<script src=""embfiles/gpx.js"" type=""text/javascript""></script>")
                End If
                If .HasBingMaps Then
                    objWrite.WriteLine("<script src=""embfiles/bingmapkey.js"" type=""text/javascript""></script>")
                End If
                If .Gazetteer.IsActivated Then
                    objWrite.WriteLine("<script src=""embfiles/gazetteer.js"" type=""text/javascript""></script>")
                End If
                If .SharedLayers.HasSliders Then
                    objWrite.WriteLine("<script src=""embfiles/slider.js"" type=""text/javascript""></script>")
                End If
            End With
        End Sub

        ''' <summary>
        ''' Opens html and head but leaves head open for Save to fill. The lang attribute and the
        ''' Dojo locale in WriteDojoSection both come from Project.Language, so the document and the
        ''' widgets use the same language. The X-UA-Compatible line is written inside an HTML
        ''' comment, so browsers ignore it.
        ''' </summary>
        Private Sub WriteHtmlHeader(ByVal objWrite As System.IO.StreamWriter, ByVal blnFullHeader As Boolean)
            With objWrite
                .WriteLine("<!DOCTYPE HTML>")
                .WriteLine("<html lang=""" & Me.Project.Language & """>")
                .WriteLine("<head>")
                .WriteLine("<meta charset=""UTF-8"">")
                .WriteLine("<!-- <meta http-equiv=""X-UA-Compatible"" content=""IE=10""> -->")
                .WriteLine("<meta name=""viewport"" content=""width=device-width, initial-scale=1"">")
                ' The author, generator, date, description and keywords metas are written only
                ' when blnFullHeader is True. Their values are inserted into the attributes
                ' without escaping.
                If blnFullHeader Then
                    .WriteLine("<meta name=""author"" content=""" & My.Settings.LicenseAuthor & """>")
                    .WriteLine("<meta name=""generator"" content=""" & Helpers.Constants.SoftwareName(True) & " " & StringHelpers.CurrentSoftwareVersionShort & " by albefen (http://www.albefen.example)"">")
                    ' Clock.LocalTime.ToString uses the current culture's default format, so the
                    ' date text depends on the machine that runs the export.
                    .WriteLine("<meta name=""date"" content=""" & My.Computer.Clock.LocalTime.ToString & """>")
                    .WriteLine("<meta name=""description"" content=""" & GetDescriptionText() & """>")
                    .WriteLine("<meta name=""keywords"" content=""Mappetizer, albefen, SVG, ArcGIS"">")
                End If
            End With
        End Sub

        ''' <summary>
        ''' Returns the fixed introductory sentence followed directly by Project.Description. The
        ''' sentence already ends with a space, so none is added between the two.
        ''' </summary>
        Private Function GetDescriptionText() As String
            GetDescriptionText = "This is a Web Mapping solution created with Mappetizer for ArcGIS. " & Me.Project.Description
        End Function

        ''' <summary>
        ''' Writes the interactive body in this order: the body tag, an optional preloader, the
        ''' zoom-to store, then the BorderContainer with the title, side-panel and map regions.
        ''' After it come the floating-pane placeholders and hidden content blocks, which sit
        ''' outside the layout, and finally the closing body tag.
        ''' </summary>
        Private Sub WriteBodyDijit(ByVal objWrite As System.IO.StreamWriter)
            Dim strStyle As String = String.Empty
            'Write body
            Dim strLine As String = "<body id=""MVhtmlBody"" class=""" & Me.Project.DojoTemplate.DojoTheme.ToString.ToLower & """"
            strLine &= " style=""margin:0px;visibility:visible" & strStyle & """>"
            objWrite.WriteLine(strLine)

            ' The preloader shows TitleText and a spinning Font Awesome circle icon (fa-spin)
            ' inside the MVpreloader div, placed before the layout in document order.
            If Me.Project.MainTemplate.UsePreloader Then
                objWrite.WriteLine("<div id=""MVpreloader"">")
                objWrite.WriteLine("<section class=""preloader"">")
                objWrite.WriteLine("<p class=""preloaderIn"" style=""font-size:1.5em;"">" & Me.Project.MainTemplate.TitleText & "</p>")
                objWrite.WriteLine("<i class=""preloaderIn fa fa-circle-notch fa-spin fa-4x fa-fw""></i>")
                objWrite.WriteLine("</section>")
                objWrite.WriteLine("</div>")
            End If
            ' ZoomTo writes its store div right after the body opens, ahead of every layout
            ' region.
            If Me.Project.ZoomTo.IsActivated Then
                Me.Project.ZoomTo.WriteHtmlStoreDiv(objWrite, Me.Project)
            End If

            objWrite.WriteLine("")
            objWrite.WriteLine("<!-- Design -->")
            'Border container as starting point for all simulation of mobile theme...

            Dim blnGutters As Boolean = False
            ' The headline design makes the top region (the title) span the full width, while the
            ' side and center regions share the rest. With gutters false, the regions touch
            ' without spacing.
            objWrite.WriteLine("<div id=""MVborderContainer"" data-dojo-type=""dijit/layout/BorderContainer"" data-dojo-props=""design:'headline', gutters:" & blnGutters.ToString.ToLower & """>")
            ' The title region is left out only for NotVisible; every other TitlePaneVisibility
            ' value writes it.
            If Me.Project.MainTemplate.TitlePaneVisibility <> TitlePaneVisibilityEnum.NotVisible Then
                WriteDivTitle(objWrite)
            End If
            ' Inside the BorderContainer, placement comes from each child's region property, not
            ' from the order written. The left container may itself take the right side.
            WriteDivLeftContainer(objWrite)
            WriteDivMainSite(objWrite)
            ' Closes MVborderContainer. WriteDivTitle, WriteDivLeftContainer and WriteDivMainSite
            ' each close their own divs before this line.
            objWrite.WriteLine("</div>")

            objWrite.WriteLine("")
            objWrite.WriteLine("<!-- Content -->")
            'Write other divs
            If Me.Project.HasIdentifies(True) Then
                ' Uses the same HasIdentifies(True) test as the identify tab in
                ' WriteDivLeftContainer, so the tab and its floating-pane placeholder are always
                ' written together.
                WriteDivIdentifyWithoutTab(objWrite)
            End If
            If Me.Project.LegendTemplate.IsActivated Then
                ' The legend tab from WriteDivLegendInTab is an empty pane. The legend markup
                ' itself is written here into MVlegendContent, inside a container hidden with
                ' display:none.
                WriteDivLegendWithoutTab(objWrite)
            End If
            If Me.Project.Query.IsActivated Then
                ' Query follows the same split as the legend: an empty tab pane in the side panel,
                ' with the query form written here inside a hidden container.
                WriteDivQueryWithoutTab(objWrite)
            End If
            If Me.Project.SiteInfo.IsActivated Then
                ' Writes nothing into index.html; it creates embfiles/info.html, which the
                ' MVinfoContainer pane loads through its href.
                WriteSiteinfoWithoutTab(objWrite)
            End If
            If Me.Project.ToolbarTemplate.ShowHelp Then
                ' Also writes only a separate file, embfiles/help.html, which MVhelpContainer from
                ' WriteDivHelp loads through its href.
                WriteHelpWithoutTab(objWrite)
            End If

            ' When measurement is shown on the map, the hidden measure buttons go here. Otherwise
            ' WriteDivTools writes them in the tools pane. Both versions use the same element IDs,
            ' and ShowMeasurementOnMap decides which one is written, so each ID appears once.
            If Me.Project.ToolbarTemplate.ShowMeasurement And Me.Project.MainTemplate.ShowMeasurementOnMap Then
                WriteDivMeasureDijitWithoutTab(objWrite)
            End If

            ' Only advanced zoom-to gets the extra MVFPCategoriesContainer placeholder.
            If Me.Project.ZoomTo.IsActivated And Me.Project.ZoomTo.Advanced Then
                objWrite.WriteLine("<div id=""MVFPCategoriesContainer""></div>")
            End If

            'Close body
            strLine = "</body>"
            objWrite.WriteLine(strLine)
        End Sub

        ''' <summary>
        ''' Writes the top ContentPane, choosing the content from the first case that applies: the
        ''' GPX travel-diary heading, the title template file inserted verbatim, a text block with
        ''' an optional image when a subtext or image is set, and a plain h1 of TitleText otherwise.
        ''' </summary>
        Private Sub WriteDivTitle(ByVal objWrite As System.IO.StreamWriter)
            objWrite.WriteLine("<div id=""MVtitle"" data-dojo-type=""dijit/layout/ContentPane"" data-dojo-props=""region:'top'"">")

            If Me.Project.HasGpxLayers And Not String.IsNullOrEmpty(Me.Project.GpxDataName) Then
                objWrite.WriteLine("<h1>Travel Diary by " & Me.Project.GpxDataName & "</h1>")
            Else
                If Not String.IsNullOrEmpty(Me.Project.MainTemplate.TitleTemplatePath) Then
                    ' GetTitleTemplate returns an empty string for a missing, unreadable or empty
                    ' file. The next check then falls back to the plain TitleText heading, so a
                    ' bad template path still produces a title.
                    Dim strTemplate As String = GetTitleTemplate()
                    If Not String.IsNullOrEmpty(strTemplate) Then
                        objWrite.WriteLine(strTemplate)
                    Else
                        objWrite.WriteLine("<h1>" & Me.Project.MainTemplate.TitleText & "</h1>")
                    End If
                Else
                    ' For example, a TitleSubText set with no image gives the floatText block with
                    ' the title and a subtext h1, and no floatImg block.
                    If Not String.IsNullOrEmpty(Me.Project.MainTemplate.TitleSubText) Or Not String.IsNullOrEmpty(Me.Project.MainTemplate.TitleImagePath) Then
                        objWrite.WriteLine("<div class=""floatText"">")
                        objWrite.WriteLine("<div class=""titleText"">")
                        objWrite.WriteLine("<h1>" & Me.Project.MainTemplate.TitleText & "</h1>")
                        If Not String.IsNullOrEmpty(Me.Project.MainTemplate.TitleSubText) Then
                            objWrite.WriteLine("<h1 class=""subtext"">" & Me.Project.MainTemplate.TitleSubText & "</h1>")
                        End If
                        objWrite.WriteLine("</div>")
                        objWrite.WriteLine("</div>")
                        If Not String.IsNullOrEmpty(Me.Project.MainTemplate.TitleImagePath) Then
                            objWrite.WriteLine("<div class=""floatImg"">")
                            objWrite.WriteLine("<div class=""titleImg"">")
                            ' A set TitleImageSize gives explicit pixel attributes, so 120 by 40
                            ' becomes width="120px" height="40px". Without a size, the image takes
                            ' 100% of the height of its titleImg box and keeps its aspect ratio.
                            If Not Me.Project.MainTemplate.TitleImageSize.IsEmpty Then
                                objWrite.WriteLine("<img src=""" & Me.Project.MainTemplate.GetTitleImagePathAsUrl(True) & """ width=""" & Me.Project.MainTemplate.TitleImageSize.Width.ToString & "px"" height=""" & Me.Project.MainTemplate.TitleImageSize.Height.ToString & "px"" >")
                            Else
                                objWrite.WriteLine("<img src=""" & Me.Project.MainTemplate.GetTitleImagePathAsUrl(True) & """ height=""100%"" >")
                            End If
                            objWrite.WriteLine("</div>")
                            objWrite.WriteLine("</div>")
                        End If
                    Else
                        objWrite.WriteLine("<h1>" & Me.Project.MainTemplate.TitleText & "</h1>")
                    End If
                End If
            End If
            ' Closes MVtitle, whichever branch wrote the content.
            objWrite.WriteLine("</div>")
        End Sub

        ''' <summary>
        ''' Writes the side panel as a TabContainer or an AccordionContainer holding the feature
        ''' panes. When datagraphs are always visible, it first opens an outer BorderContainer so
        ''' the chart pane can sit beneath the tabs.
        ''' </summary>
        Private Sub WriteDivLeftContainer(ByVal objWrite As System.IO.StreamWriter)
            'Write div container id
            Dim strAlignment As String = "left"
            ' The default "left" also covers any alignment value other than the two handled cases.
            Select Case Me.Project.MainTemplate.TabContainerAlignment
                Case AlignmentEnum.AlignmentLeft
                    strAlignment = "left"
                Case AlignmentEnum.AlignmentRight
                    strAlignment = "right"
            End Select

            Dim blnWriteBorderContainer As Boolean = False
            ' Both conditions are needed: charts that are always visible but absent would leave
            ' the outer container with only the tabs.
            If Me.Project.MainTemplate.DatagraphsAlwaysVisible And Me.Project.HasDatagraphs Then blnWriteBorderContainer = True

            If blnWriteBorderContainer Then
                ' For example, right alignment with always-visible charts gives
                ' MVborderTabContainer the region 'right'. The tab container then takes region
                ' 'top' inside it, and the chart pane takes 'center' below.
                objWrite.WriteLine("<div id=""MVborderTabContainer"" data-dojo-type=""dijit/layout/BorderContainer"" data-dojo-props=""region:'" & strAlignment.ToLower & "', design:'headline', splitter:true, gutters:false"">")
            End If

            ' The accordion case also turns off parseOnLoad in WriteDojoSection, so the two checks
            ' on ContainerThemeEnum.AccordionContainer must stay in step.
            Dim strContainer As String = "dijit/layout/TabContainer"
            If Me.Project.MainTemplate.ContainerTheme = ContainerThemeEnum.AccordionContainer Then
                strContainer = "dijit/layout/AccordionContainer"
            End If
            Dim strAdd As String = String.Empty

            If blnWriteBorderContainer Then
                ' Inside the outer BorderContainer, the tab container must become its top region,
                ' replacing the left or right value chosen above.
                strAlignment = "top"
            End If
            objWrite.WriteLine("<div id=""MVtabContainer"" data-dojo-type=""" & strContainer & """ " & strAdd & " data-dojo-props=""region:'" & strAlignment.ToLower & "', tabStrip: false, persist:false, useMenu: false, splitter:true"" >")

            'Following the tabs:
            If Me.Project.LegendTemplate.IsActivated Then
                ' The panes appear in the order they are written here: legend, charts, shared
                ' layers, identify, tools, query, info, help.
                WriteDivLegendInTab(objWrite)
            End If

            ' The charts tab is written here only when the charts are not always visible.
            ' Otherwise they are written after the tab container closes, as the center region of
            ' the outer container.
            If Not Me.Project.MainTemplate.DatagraphsAlwaysVisible And Me.Project.HasDatagraphs Then
                WriteDivDatagraphs(objWrite)
            End If
            If Me.Project.SharedLayers.IsActivated And Me.Project.SharedLayers.UseOwnTab Then
                Me.Project.SharedLayers.SaveInOwnTab(objWrite, Me.Project)
            End If
            If Me.Project.HasIdentifies(True) Then
                WriteDivIdentify(objWrite)
            End If
            ' The tools pane is written when any feature that WriteDivTools can place inside it is
            ' on. WriteDivTools then checks each feature again to decide which blocks go in.
            If Me.Project.ScalingTool.MapscaleChangeable Or Me.Project.ToolbarTemplate.ShowMeasurement Or Me.Project.ToolbarTemplate.ShowCoordinates Or (Me.Project.ZoomTo.IsActivated And (Not Me.Project.ZoomTo.ShowInToolbar(Me.Project) Or Me.Project.ZoomTo.Advanced)) Or Me.Project.Gazetteer.IsActivated Or Me.Project.ParcelSearch.IsActivated Or Me.Project.HasWebService(WebServiceTypeEnum.WebServiceTypeRouting) Then
                WriteDivTools(objWrite)
            End If
            If Me.Project.Query.IsActivated Then
                WriteDivQuery(objWrite)
            End If
            If Me.Project.SiteInfo.IsActivated Then
                WriteDivSiteinfo(objWrite)
            End If
            If Me.Project.ToolbarTemplate.ShowHelp Then
                WriteDivHelp(objWrite)
            End If

            ' Closes MVtabContainer.
            objWrite.WriteLine("</div>")

            ' When the outer BorderContainer is used, the chart pane follows the tab container
            ' inside it, and the next closing tag ends MVborderTabContainer.
            If blnWriteBorderContainer Then
                If Me.Project.HasDatagraphs Then
                    WriteDivDatagraphs(objWrite)
                End If
                objWrite.WriteLine("</div>")
            End If
        End Sub

        ''' <summary>
        ''' Writes the center LayoutContainer with the toolbar as its top region and the MVmap
        ''' ContentPane as its center. The map pane holds the credit, the overview title pane and
        ''' the mobile toolbar. The two closing tags at the end close MVmap and then MVmainSite.
        ''' Travel-diary projects get a fixed background colour on the container.
        ''' </summary>
        Private Sub WriteDivMainSite(ByVal objWrite As System.IO.StreamWriter)
            Dim strStyle As String = String.Empty
            If Me.Project.HasGpxLayers And Not String.IsNullOrEmpty(Me.Project.GpxDataName) Then
                strStyle = " style=""background-color:rgb(181,208,208)"""
            End If
            objWrite.WriteLine("<div id=""MVmainSite"" data-dojo-type=""dijit/layout/LayoutContainer""  data-dojo-props=""region:'center', design:'headline'""" & strStyle & ">")
            WriteDivToolbarDijit(objWrite)
            objWrite.WriteLine("<div id=""MVmap"" class=""MVmap"" data-dojo-type=""dijit/layout/ContentPane""  data-dojo-props=""region:'center'"">")

            Me.WriteMapCredit(objWrite)
            If Me.Project.Overview.IsActivated Then
                Dim strTitle As String = StringHelpers.GetLanguageText(Me.Project.Language, "DojoDijit/TabOverview")
                ' The title goes inside a single-quoted value in data-dojo-props, so single quotes
                ' are backslash-escaped. For example, "l'aperçu" becomes "l\'aperçu".
                objWrite.WriteLine("<div id=""MVoverviewFrame"" data-dojo-type=""dijit/TitlePane"" data-dojo-props=""title:'" & strTitle.Replace("'", "\'") & "',open:true"">")
                objWrite.WriteLine("  <div id=""MVoverview""></div>")
                objWrite.WriteLine("</div>")
            End If
            ' The mobile toolbar is written inside MVmap, after the credit and the overview.
            Me.Project.ToolbarTemplate.WriteMobileToolbar(objWrite, Me.Project)
            objWrite.WriteLine("</div>")
            objWrite.WriteLine("</div>")
        End Sub

        ''' <summary>
        ''' Used by both pages. MVCredit is written when tile servers (checked with
        ''' HasMapTileServers(True)), WMTS layers or credit text exist. With only tile or WMTS
        ''' sources it is an empty div. Credits are inserted as raw HTML.
        ''' </summary>
        Private Sub WriteMapCredit(ByVal objWrite As System.IO.StreamWriter)
            If Me.Project.HasMapTileServers(True) Or Me.Project.HasWmtsLayers Or Not String.IsNullOrEmpty(Me.Project.Credits) Then
                Dim strCredit As String = String.Empty
                If Not String.IsNullOrEmpty(Me.Project.Credits) Then strCredit = Me.Project.Credits
                objWrite.WriteLine("<div id=""MVCredit"">" & strCredit & "</div>")
            End If
        End Sub

        ''' <summary>
        ''' Writes the MVlegendFPContainer placeholder plus the legend content inside a container
        ''' hidden with display:none. SaveHtmlLegend gets False here, while the print legend passes
        ''' True.
        ''' </summary>
        Private Sub WriteDivLegendWithoutTab(ByVal objWrite As System.IO.StreamWriter)
            objWrite.WriteLine("<div id=""MVlegendFPContainer""></div>")
            objWrite.WriteLine("<div id=""MVlegendContentContainer"" style=""display:none"">")
            objWrite.WriteLine("<div id=""MVlegendContent"">")
            'Legende einzufügen
            LegendContainer.SaveHtmlLegend(objWrite, Me.Project, False)
            ' The web-service legend is added inside MVLegSmartphone, after the regular legend,
            ' only when HasWebService is set.
            If Me.Project.HasWebService Then
                objWrite.WriteLine("<div id=""MVLegSmartphone"">")
                LegendContainer.SaveHtmlLegendForWebservices(objWrite, Me.Project)
                objWrite.WriteLine("</div>")
            End If
            objWrite.WriteLine("</div>")
            objWrite.WriteLine("</div>")
        End Sub

        ''' <summary>
        ''' An empty tab pane titled from the language text key "DojoDijit/TabLegend". The legend
        ''' content itself is in MVlegendContent, written by WriteDivLegendWithoutTab.
        ''' </summary>
        Private Sub WriteDivLegendInTab(ByVal objWrite As System.IO.StreamWriter)
            Dim strTitle As String = StringHelpers.GetLanguageText(Me.Project.Language, "DojoDijit/TabLegend")
            objWrite.WriteLine("<div id=""MVlegendContainer"" data-dojo-type=""dijit/layout/ContentPane"" data-dojo-props=""title:'" & strTitle & "'""></div>")
        End Sub

        ''' <summary>
        ''' Print legend: an empty MVlegend1 div comes first when shared layers are active, followed
        ''' by the legend written with SaveHtmlLegend(..., True).
        ''' </summary>
        Private Sub WriteDivLegendPrint(ByVal objWrite As System.IO.StreamWriter)
            objWrite.WriteLine("<div id=""MVlegend"">")
            If Me.Project.SharedLayers.IsActivated Then
                objWrite.WriteLine("<div id=""MVlegend1""></div>")
            End If
            'Legende einzufügen
            LegendContainer.SaveHtmlLegend(objWrite, Me.Project, True)
            objWrite.WriteLine("</div>")
        End Sub

        ''' <summary>
        ''' The identify tab gets the title "Info" for travel diaries. Its close button calls
        ''' mv_deleteTPs with mv_Map.Identifys. The hint and the MVidentifyList container are added
        ''' only when HasIdentifies without an argument is true, although the tab itself is written
        ''' under HasIdentifies(True).
        ''' </summary>
        Private Sub WriteDivIdentify(ByVal objWrite As System.IO.StreamWriter)
            Dim strTitle As String = StringHelpers.GetLanguageText(Me.Project.Language, "DojoDijit/TabIdentify")
            If Me.Project.HasGpxLayers And Not String.IsNullOrEmpty(Me.Project.GpxDataName) Then strTitle = "Info"
            objWrite.WriteLine("<div id=""MVidentifyContainer"" data-dojo-type=""dijit/layout/ContentPane"" data-dojo-props=""title:'" & strTitle & "'"">")
            strTitle = StringHelpers.GetLanguageText(Me.Project.Language, "DojoDijit/TabIdentifyClearRecords")
            ' With showLabel false, the button displays only the fa-times icon, and the language
            ' text is kept as the button's label.
            objWrite.WriteLine("<div id=""MVidentifyClose""><button data-dojo-type=""dijit/form/Button"" type=""button"" data-dojo-props=""iconClass:'fa fa-times MVfa-but', showLabel:false, onClick:function() { mv_deleteTPs(mv_Map.Identifys); }"">" & strTitle & "</button></div>")
            If Me.Project.HasIdentifies Then
                strTitle = StringHelpers.GetLanguageText(Me.Project.Language, "DojoDijit/TabIdentifyHelp")
                objWrite.WriteLine("<div id=""MVidentifyHint"">" & strTitle & "</div>")
                objWrite.WriteLine("<div id=""MVidentifyList""></div>")
            End If
            objWrite.WriteLine("</div>")
        End Sub

        Private Sub WriteDivIdentifyWithoutTab(ByVal objWrite As System.IO.StreamWriter)
            objWrite.WriteLine("<div id=""MVidentifyFPContainer""></div>")
        End Sub

        ''' <summary>
        ''' Writes the chart pane. It is the center region of MVborderTabContainer when charts are
        ''' always visible, and a titled tab otherwise. A selection list is added only when the
        ''' graph collection holds more than one entry, followed by the MVgraphContent and
        ''' MVgraphLegend containers.
        ''' </summary>
        Private Sub WriteDivDatagraphs(ByVal objWrite As System.IO.StreamWriter)
            Dim strCallSelect As String = "mv_makeDatagraph(this.value);"

            If Me.Project.MainTemplate.DatagraphsAlwaysVisible Then
                objWrite.WriteLine("<div id=""MVgraphContainer"" data-dojo-type=""dijit/layout/ContentPane"" data-dojo-props=""region:'center'"">")
            Else
                objWrite.WriteLine("<div id=""MVgraphContainer"" data-dojo-type=""dijit/layout/ContentPane"" data-dojo-props=""title:'" & StringHelpers.GetLanguageText(Me.Project.Language, "DojoDijit/TabChart") & "'"">")
            End If
            If Me.Project(False).Count > 1 Then
                'Display list of layers
                Dim blnVisible As Boolean = True
                Dim strLayerList As String = String.Empty
                ' hsLayer maps each layer ID to the index of that layer's latest graph. For graphs
                ' on layers A, A, B, the options get the values "A,g0", "A,g1" and "B,g0".
                Dim hsLayer As New Hashtable
                For Each objGraph As MVGraph In Me.Project(False)
                    Dim strLayerID As String = objGraph.LayerID
                    If hsLayer.ContainsKey(strLayerID) Then
                        Dim intPosition As Integer = CInt(hsLayer(strLayerID))
                        hsLayer.Remove(strLayerID)
                        hsLayer.Add(strLayerID, intPosition + 1)
                    Else
                        hsLayer.Add(strLayerID, 0)
                    End If
                    ' Graphs whose layer is missing, is not an MVFeatureLayer, or is not active
                    ' and valid get no option. The per-layer counter above has already advanced
                    ' for them, so "g" indices count all graphs of a layer in collection order.
                    Dim objLayer As Layers.MVFeatureLayer = TryCast(Me.Project.GetLayerById(strLayerID), Layers.MVFeatureLayer)
                    If objLayer IsNot Nothing AndAlso objLayer.IsActiveAndValid Then
                        ' blnVisible stays True only while every listed layer uses one of the two
                        ' combobox shared-geometry types.
                        If Not objLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomAsCombobox And Not objLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomGroupCombobox Then
                            blnVisible = False
                        End If
                        Dim strGraphId As String = "g" & hsLayer(strLayerID).ToString
                        strLayerList &= "<option value=""" & strLayerID & "," & strGraphId & """>" & objGraph.Name & "</option>"
                    End If
                Next
                objWrite.WriteLine("<div style=""margin-bottom:20px;"">")
                Dim strWidth As String = "style=""width:calc(100% - 50px);"""
                If Me.Project.MainTemplate.DatagraphsAlwaysVisible Then
                    strWidth = "style=""width:100%;"
                End If
                ' The display:none suffix is added when DatagraphSelectionIsVisible is off and
                ' every listed layer uses a combobox shared-geometry type. In any other case only
                ' the closing quote is appended.
                If Not Me.Project.MainTemplate.DatagraphSelectionIsVisible And blnVisible Then
                    strWidth &= "display:none;"""
                Else
                    strWidth &= """"
                End If
                ' onChange passes the selected "layerID,gN" value to mv_makeDatagraph. The first
                ' option has an empty value and is preselected, so no chart is chosen at load.
                objWrite.WriteLine("<select  id=""MVlistGraphObject"" class=""MVselect MVselLabel"" " & strWidth & " data-dojo-type=""dijit/form/Select"" data-dojo-props=""onChange:function() { " & strCallSelect & " }"">")
                objWrite.WriteLine("<option value="""" selected="""">" & StringHelpers.GetLanguageText(Me.Project.Language, "Charts/Select") & " ...</option>")
                objWrite.WriteLine(strLayerList)
                objWrite.WriteLine("</select>")

                ' The close button, which calls mv_deleteTPs with mv_Doc.Datagraphs, is added only
                ' when the charts live in a tab.
                If Not Me.Project.MainTemplate.DatagraphsAlwaysVisible Then
                    Dim strTempText As String = StringHelpers.GetLanguageText(Me.Project.Language, "DojoDijit/TabIdentifyClearRecords")
                    objWrite.WriteLine("<div id=""MVgraphClose""><button data-dojo-type=""dijit/form/Button"" type=""button"" data-dojo-props=""iconClass:'fa fa-times MVfa-but', showLabel:false, onClick:function() { mv_deleteTPs(mv_Doc.Datagraphs); }"">" & strTempText & "</button></div>")
                End If
                objWrite.WriteLine("</div>")
            End If
            objWrite.WriteLine("<div id=""MVgraphContent""></div>")


            objWrite.WriteLine("<div id=""MVgraphLegend""></div>")
            objWrite.WriteLine("</div>")
        End Sub

        ''' <summary>
        ''' Writes the tools pane with optional blocks: scale input, zoom-to, a routing title pane
        ''' for the gazetteer and routing service, parcel search, measurement and coordinates. The
        ''' routing TitlePane is opened and closed under the same condition, and the two conditions
        ''' must stay identical or the divs no longer balance.
        ''' </summary>
        Private Sub WriteDivTools(ByVal objWrite As System.IO.StreamWriter)
            Dim strTitle As String = StringHelpers.GetLanguageText(Me.Project.Language, "DojoDijit/TabTools")
            objWrite.WriteLine("<div id=""MVtoolsContainer"" data-dojo-type=""dijit/layout/ContentPane"" data-dojo-props=""title:'" & strTitle & "'"">")
            If Me.Project.ScalingTool.MapscaleChangeable Then
                WriteDivScaleInput(objWrite)
            End If

            ' Zoom-to goes here only when it is not shown in the toolbar.
            If Me.Project.ZoomTo.IsActivated And Not Me.Project.ZoomTo.ShowInToolbar(Me.Project) Then
                Me.Project.ZoomTo.Save(objWrite, Me.Project)
            End If

            'Route
            If Me.Project.Gazetteer.IsActivated Or Me.Project.HasWebService(WebServiceTypeEnum.WebServiceTypeRouting) Then
                strTitle = StringHelpers.GetLanguageText(Me.Project.Language, "Routing/Title")
                objWrite.WriteLine("<div id=""MVrouteContainer"" data-dojo-type=""dijit/TitlePane"" data-dojo-props=""title:'" & strTitle.Replace("'", "\'") & "',open:false"">")
            End If
            If Me.Project.Gazetteer.IsActivated Then
                Me.Project.Gazetteer.Save(objWrite, Me.Project)
            End If
            If Me.Project.HasWebService(WebServiceTypeEnum.WebServiceTypeRouting) Then
                Me.Project.WebServices.Save(objWrite, Me.Project, WebServiceTypeEnum.WebServiceTypeRouting)
            End If
            If Me.Project.Gazetteer.IsActivated Or Me.Project.HasWebService(WebServiceTypeEnum.WebServiceTypeRouting) Then
                objWrite.WriteLine("</div>")
            End If

            ' Parcel search gets its own TitlePane, closed at load, with its title quotes escaped
            ' like the others.
            If Me.Project.ParcelSearch.IsActivated Then
                strTitle = StringHelpers.GetLanguageText(Me.Project.Language, "ParcelSearch/Title")
                objWrite.WriteLine("<div data-dojo-type=""dijit/TitlePane"" data-dojo-props=""title:'" & strTitle.Replace("'", "\'") & "',open:false"">")
                Me.Project.ParcelSearch.Save(objWrite, Me.Project)
                objWrite.WriteLine("</div>")
            End If
            ' The measure and coordinate panes appear here only when the map does not show them,
            ' so the checks on ShowMeasurementOnMap and ShowCoordinatesOnMap decide their place.
            If Me.Project.ToolbarTemplate.ShowMeasurement And Not Me.Project.MainTemplate.ShowMeasurementOnMap Then
                WriteDivMeasureDijit(objWrite)
            End If
            If Me.Project.ToolbarTemplate.ShowCoordinates And Not Me.Project.MainTemplate.ShowCoordinatesOnMap Then
                WriteDivCoordinateDijit(objWrite)
            End If
            objWrite.WriteLine("</div>")
        End Sub

        ''' <summary>
        ''' Writes nothing into the page stream. Because blnMakeInfoByText is the constant True,
        ''' each call overwrites help.html in the embfiles path from ExportFactory with the help
        ''' table.
        ''' </summary>
        Private Sub WriteHelpWithoutTab(ByVal objWrite As System.IO.StreamWriter)
            Const blnMakeInfoByText As Boolean = True

            If blnMakeInfoByText Then
                Dim strPath As String = System.IO.Path.Combine(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathEmbfiles), "help.html")
                Using objWriteTemp As New System.IO.StreamWriter(strPath, False, IOHelpers.GetEncoding(EncodingEnum.EncodingUTF8WithoutBOM))
                    WriteHelpThings(objWriteTemp)
                    objWriteTemp.Close()
                End Using
            End If
        End Sub

        ''' <summary>
        ''' The pane loads embfiles/help.html through its href. In the accordion layout the pane
        ''' gets a text title. In the tab layout it gets a question-mark icon with the title as
        ''' tooltip.
        ''' </summary>
        Private Sub WriteDivHelp(ByVal objWrite As System.IO.StreamWriter)
            Const blnMakeInfoByText As Boolean = True
            Dim strTitle As String = StringHelpers.GetLanguageText(Me.Project.Language, "Help/Title")
            'Division by Text
            If blnMakeInfoByText Then
                If Me.Project.MainTemplate.ContainerTheme = ContainerThemeEnum.AccordionContainer Then
                    objWrite.WriteLine("<div id=""MVhelpContainer"" data-dojo-type=""dijit/layout/ContentPane"" data-dojo-props=""title:'" & strTitle & "'"" href=""embfiles/help.html""></div>")
                Else
                    objWrite.WriteLine("<div id=""MVhelpContainer"" data-dojo-type=""dijit/layout/ContentPane"" data-dojo-props=""iconClass:'fa fa-question fa-lg', tooltip:'" & strTitle & "'"" href=""embfiles/help.html""></div>")
                End If
            End If
        End Sub

        ''' <summary>
        ''' Writes a two-column table with an icon cell and a text cell per row. Rows for optional
        ''' toolbar features appear only when those features are on. The legend, overview and tool
        ''' sections each start with a blank spacer row and an h3 heading. Every text passes through
        ''' MakeBreakes first.
        ''' </summary>
        Private Sub WriteHelpThings(ByVal objWrite As System.IO.StreamWriter)
            With objWrite
                .WriteLine("<table>")
                .WriteLine("<tr><td colspan=""2""><h3>" & MakeBreakes(StringHelpers.GetLanguageText(Me.Project.Language, "Help/MapHelp")) & "</h3></td></tr>")
                .WriteLine("<tr><td><i class=""fa fa-plus fa-lg fa-fw""></i></td>")
                Dim strText As String = MakeBreakes(StringHelpers.GetLanguageText(Me.Project.Language, "Help/MapHelpZoomIn"))
                .WriteLine("<td>" & strText & "</td></tr>")
                .WriteLine("<tr><td><i class=""fa fa-minus fa-lg fa-fw""></i></td>")
                strText = MakeBreakes(StringHelpers.GetLanguageText(Me.Project.Language, "Help/MapHelpZoomOut"))
                .WriteLine("<td>" & strText & "</td></tr>")
                If Me.Project.Bookmarks.IsActivated Then
                    .WriteLine("<tr><td><i class=""fa fa-binoculars fa-lg fa-fw""></i></td>")
                    strText = MakeBreakes(StringHelpers.GetLanguageText(Me.Project.Language, "Help/MapHelpBookmark"))
                    .WriteLine("<td>" & strText & "</td></tr>")
                End If
                .WriteLine("<tr><td><i class=""fa fa-globe fa-lg fa-fw""></i></td>")
                .WriteLine("<td>" & MakeBreakes(StringHelpers.GetLanguageText(Me.Project.Language, "Help/MapHelpFullExtent")) & "</td></tr>")
                .WriteLine("<tr><td><i class=""fa fa-arrows-alt fa-lg fa-fw""></i></td>")
                .WriteLine("<td>" & MakeBreakes(StringHelpers.GetLanguageText(Me.Project.Language, "Help/MapHelpFullScreen")) & "</td></tr>")
                If Me.Project.ToolbarTemplate.ShowPreviousNext Then
                    .WriteLine("<tr><td><i class=""fa fa-arrow-left fa-lg fa-fw""></i><i class=""fa fa-arrow-right fa-lg fa-fw""></i></td>")
                    .WriteLine("<td>" & MakeBreakes(StringHelpers.GetLanguageText(Me.Project.Language, "Help/MapHelpPreviousNextExtent")) & "</td></tr>")
                End If
                If Me.Project.ToolbarTemplate.ShowPrint Then
                    .WriteLine("<tr><td><i class=""fa fa-print fa-lg fa-fw""></i></td>")
                    .WriteLine("<td>" & MakeBreakes(StringHelpers.GetLanguageText(Me.Project.Language, "Help/MapHelpShowPrint")) & "</td></tr>")
                End If
                If Me.Project.ToolbarTemplate.ShowPosition Then
                    .WriteLine("<tr><td><i class=""fa fa-map-pin fa-lg fa-fw""></i></td>")
                    .WriteLine("<td>" & MakeBreakes(StringHelpers.GetLanguageText(Me.Project.Language, "Help/MapHelpShowPosition")) & "</td></tr>")
                End If
                If Me.Project.ToolbarTemplate.ShowShare Then
                    .WriteLine("<tr><td><i class=""fa fa-share-alt fa-lg fa-fw""></i></td>")
                    .WriteLine("<td>" & MakeBreakes(StringHelpers.GetLanguageText(Me.Project.Language, "Help/MapHelpShowShare")) & "</td></tr>")
                End If
                ' The identify row depends on NeedsIdentifyButton, not on HasIdentifies, so it
                ' follows the toolbar button rather than the identify pane.
                If Me.Project.NeedsIdentifyButton Then
                    Dim strHelpText As String = "<tr><td>"
                    strHelpText &= "<i class=""fa fa-hand-pointer-o fa-lg fa-fw""></i></td>"
                    .WriteLine(strHelpText)
                    .WriteLine("<td>" & MakeBreakes(StringHelpers.GetLanguageText(Me.Project.Language, "Help/MapHelpIdentify")) & "</td></tr>")
                End If
                Dim strText2 As String = MakeBreakes(StringHelpers.GetLanguageText(Me.Project.Language, "Help/MapHelpPan"))
                .WriteLine("<tr><td colspan=""2"">" & strText2 & "</td></tr>")
                If Me.Project.LegendTemplate.IsActivated Then
                    ' Indices 0 and 1 are read, so LayerActivatingIcons must hold at least two
                    ' entries. The second row repeats the same icons at 0.4 opacity for layers
                    ' that are visible only at some scales.
                    Dim arrIcons As String() = Me.Project.LegendTemplate.LayerActivatingIcons
                    .WriteLine("<tr><td colspan=""2"">&nbsp;</td></tr>")
                    .WriteLine("<tr><td colspan=""2""><h3>" & MakeBreakes(StringHelpers.GetLanguageText(Me.Project.Language, "Help/LegendHelp")) & "</h3></td></tr>")
                    .WriteLine("<tr><td style=""display:flex;""><i class=""fa " & arrIcons(0) & " fa-lg fa-fw""></i><i class=""fa " & arrIcons(1) & " fa-lg fa-fw""></i></td>")
                    .WriteLine("<td>" & MakeBreakes(StringHelpers.GetLanguageText(Me.Project.Language, "Help/LegendThemeVisible")) & "</td></tr>")
                    .WriteLine("<tr><td style=""display:flex; opacity:0.4;""><i class=""fa " & arrIcons(0) & " fa-lg fa-fw""></i><i class=""fa " & arrIcons(1) & " fa-lg fa-fw""></i></td>")
                    .WriteLine("<td>" & MakeBreakes(StringHelpers.GetLanguageText(Me.Project.Language, "Help/LegendThemeScaleVisible")) & "</td></tr>")
                    If Me.Project.HasDescriptions Then
                        .WriteLine("<tr><td><i class=""fa fa-info fa-lg fa-fw""></i></td>")
                        .WriteLine("<td>" & MakeBreakes(StringHelpers.GetLanguageText(Me.Project.Language, "Help/LegendDescHelp")) & "</td></tr>")
                    End If
                    If Me.Project.HasTables Then
                        .WriteLine("<tr><td><i class=""fa fa-th fa-lg fa-fw""></i></td>")
                        .WriteLine("<td>" & MakeBreakes(StringHelpers.GetLanguageText(Me.Project.Language, "Help/LegendTable")) & "</td></tr>")
                    End If
                End If

                If Me.Project.Overview.IsActivated Then
                    .WriteLine("<tr><td colspan=""2"">&nbsp;</td></tr>")
                    .WriteLine("<tr><td colspan=""2""><h3>" & MakeBreakes(StringHelpers.GetLanguageText(Me.Project.Language, "Help/OverviewHelp")) & "</h3></td></tr>")
                    .WriteLine("<tr><td colspan=""2"">" & MakeBreakes(StringHelpers.GetLanguageText(Me.Project.Language, "Help/OverviewMove")) & "</td></tr>")
                End If
                ' The tool section appears when coordinates or measurement are shown, and each of
                ' the two then adds its own row.
                Dim blnNeed As Boolean = False
                If Me.Project.ToolbarTemplate.ShowCoordinates Or Me.Project.ToolbarTemplate.ShowMeasurement Then
                    blnNeed = True
                End If
                If blnNeed Then
                    .WriteLine("<tr><td colspan=""2"">&nbsp;</td></tr>")
                    .WriteLine("<tr><td colspan=""2""><h3>" & MakeBreakes(StringHelpers.GetLanguageText(Me.Project.Language, "Help/ToolHelp")) & "</h3></td></tr>")
                    If Me.Project.ToolbarTemplate.ShowCoordinates Then
                        .WriteLine("<tr><td><i class=""fa fa-crosshairs fa-lg fa-fw""></i></td>")
                        .WriteLine("<td>" & MakeBreakes(StringHelpers.GetLanguageText(Me.Project.Language, "Help/HelpShowKoord")) & "</td></tr>")
                    End If
                    If Me.Project.ToolbarTemplate.ShowMeasurement Then
                        .WriteLine("<tr><td><i class=""fa fa-crop fa-lg fa-fw""></i></td>")
                        .WriteLine("<td>" & MakeBreakes(StringHelpers.GetLanguageText(Me.Project.Language, "Help/HelpMeasure")) & "</td></tr>")
                    End If
                End If
                .WriteLine("</table>")
            End With
        End Sub

        ''' <summary>
        ''' Returns the whole template file, or an empty string when the file is missing or any
        ''' exception occurs while reading it. StreamReader reads UTF-8 unless a byte order mark
        ''' says otherwise. Exit Function inside Using still disposes the reader.
        ''' </summary>
        Private Function GetTitleTemplate() As String
            Dim strPath As String = Me.Project.MainTemplate.TitleTemplatePath
            If Not System.IO.File.Exists(strPath) Then
                GetTitleTemplate = String.Empty
                Exit Function
            End If

            Try
                Using objReader As System.IO.StreamReader = New System.IO.StreamReader(strPath)
                    GetTitleTemplate = objReader.ReadToEnd
                    Exit Function
                End Using
            Catch ex As Exception
                GetTitleTemplate = String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Order matters: "||" must become a line break before single pipes are removed. For
        ''' example, "Zoom||in|" becomes "Zoom&lt;br /&gt;in", and doubled quote characters are
        ''' collapsed to one.
        ''' </summary>
        Private Function MakeBreakes(ByVal strString As String) As String
            strString = strString.Replace("||", "<br />")
            strString = strString.Replace("""""", """")
            Return strString.Replace("|", "")
        End Function

        ''' <summary>
        ''' The info pane is titled "About" for travel diaries. Its content comes from
        ''' embfiles/info.html, written by WriteSiteinfoWithoutTab.
        ''' </summary>
        Private Sub WriteDivSiteinfo(ByVal objWrite As System.IO.StreamWriter)
            Dim strTitle As String = StringHelpers.GetLanguageText(Me.Project.Language, "DojoDijit/TabInfo")
            If Me.Project.HasGpxLayers And Not String.IsNullOrEmpty(Me.Project.GpxDataName) Then strTitle = "About"
            objWrite.WriteLine("<div id=""MVinfoContainer"" data-dojo-type=""dijit/layout/ContentPane"" data-dojo-props=""title:'" & strTitle & "'"" href=""embfiles/info.html""></div>")
        End Sub

        Private Sub WriteSiteinfoWithoutTab(ByVal objWrite As System.IO.StreamWriter)
            Dim strPath As String = System.IO.Path.Combine(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathEmbfiles), "info.html")
            Using objWriteTemp As New System.IO.StreamWriter(strPath, False, IOHelpers.GetEncoding(EncodingEnum.EncodingUTF8WithoutBOM))
                Me.Project.SiteInfo.Save(objWriteTemp, Me.Project, False)
                objWriteTemp.Close()
            End Using
        End Sub

        ''' <summary>
        ''' Writes the MVqueryFPContainer placeholder followed by a hidden container into which
        ''' Query.Save writes the query form.
        ''' </summary>
        Private Sub WriteDivQueryWithoutTab(ByVal objWrite As System.IO.StreamWriter)
            objWrite.WriteLine("<div id=""MVqueryFPContainer""></div>")
            Dim strTitle As String = StringHelpers.GetLanguageText(Me.Project.Language, "DojoDijit/TabQuery")
            objWrite.WriteLine("<div id=""MVqueryContentContainer"" style=""display:none"">")
            objWrite.WriteLine("<div id=""MVqueryContent"">")
            Me.Project.Query.Save(objWrite, Me.Project)
            objWrite.WriteLine("</div>")
            objWrite.WriteLine("</div>")
        End Sub

        ''' <summary>
        ''' An empty tab pane. The query form is written into MVqueryContent by
        ''' WriteDivQueryWithoutTab.
        ''' </summary>
        Private Sub WriteDivQuery(ByVal objWrite As System.IO.StreamWriter)
            Dim strTitle As String = StringHelpers.GetLanguageText(Me.Project.Language, "DojoDijit/TabQuery")
            objWrite.WriteLine("<div id=""MVqueryContainer"" data-dojo-type=""dijit/layout/ContentPane"" data-dojo-props=""title:'" & strTitle & "'""></div>")
        End Sub

        ''' <summary>
        ''' The toolbar is the top region of MVmainSite, and its buttons come from
        ''' ToolbarTemplate.Save.
        ''' </summary>
        Private Sub WriteDivToolbarDijit(ByVal objWrite As System.IO.StreamWriter)
            objWrite.WriteLine("<div id=""MVtoolbar"" data-dojo-type=""dijit/layout/ContentPane"" data-dojo-props=""region:'top'"">")
            Me.Project.ToolbarTemplate.Save(objWrite, Me.Project)
            objWrite.WriteLine("</div>")
        End Sub

        ''' <summary>
        ''' Wraps the scale input from ScalingTool with 10px margins above and below.
        ''' </summary>
        Private Sub WriteDivScaleInput(ByVal objWrite As System.IO.StreamWriter)
            objWrite.WriteLine("<div id=""MVmassstabContainer"" style=""margin-top:10px;margin-bottom:10px"">")
            Me.Project.ScalingTool.SaveScaleInput(objWrite, Me.Project)
            objWrite.WriteLine("</div>")
        End Sub

        ''' <summary>
        ''' Writes the measure TitlePane, closed at load, which calls mv_toolsTPClick when clicked.
        ''' Inside are a toggle button that calls mv_measureTool, the information text (written with
        ''' Write, so no line break follows it), the line/area/sum toggles with line checked
        ''' initially, a clear button and a four-row read-only-style textarea named MVshowMeasure.
        ''' </summary>
        Private Sub WriteDivMeasureDijit(ByVal objWrite As System.IO.StreamWriter)
            Dim intWidth As Integer = Me.Project.MainTemplate.TabContainerWidth - 50
            With objWrite
                Dim strText As String = StringHelpers.GetLanguageText(Me.Project.Language, "Toolbar/Measure")
                'Make TitlePane
                .WriteLine("<div id=""MVmeasure"" data-dojo-type=""dijit/TitlePane"" data-dojo-props=""title:'" & strText.Replace("'", "\'") & "',open:false, onClick:function() { mv_toolsTPClick(this); }"">")
                .WriteLine("<div data-dojo-type=""dijit/form/ToggleButton"" class=""MVtbButton MVtbButton2"" id=""MVtoolbar.measure2"" data-dojo-props=""iconClass:'fa fa-crop MVfa-but', showLabel:false, onClick:function() { mv_measureTool(); }"">" & StringHelpers.GetLanguageText(Me.Project.Language, "Toolbar/Measure") & "</div>")

                .WriteLine("<p>")
                .Write(StringHelpers.GetLanguageText(Me.Project.Language, "Measure/Information"))
                .WriteLine("</p>")

                .WriteLine("<div id=""MVmeasureToolbar"" data-dojo-type=""dijit/Toolbar"">")
                .WriteLine("<div data-dojo-type=""dijit/form/ToggleButton"" id=""MVmeasureToolbar.line"" data-dojo-props=""iconClass:'dijitMapViewIcon dijitMapViewIconLine', showLabel:false, checked:'checked'"">" & StringHelpers.GetLanguageText(Me.Project.Language, "Measure/Line") & "</div>")
                .WriteLine("<div data-dojo-type=""dijit/form/ToggleButton"" id=""MVmeasureToolbar.area"" data-dojo-props=""iconClass:'dijitMapViewIcon dijitMapViewIconArea', showLabel:false"">" & StringHelpers.GetLanguageText(Me.Project.Language, "Measure/Area") & "</div>")

                .WriteLine("<div data-dojo-type=""dijit/form/ToggleButton"" id=""MVmeasureToolbar.sum"" data-dojo-props=""iconClass:'dijitMapViewIcon dijitMapViewIconSum', showLabel:false"">" & StringHelpers.GetLanguageText(Me.Project.Language, "Measure/Sum") & "</div>")

                .WriteLine("<div data-dojo-type=""dijit/form/Button"" id=""MVmeasureToolbar.clear"" data-dojo-props=""iconClass:'fa fa-times MVfa-but', showLabel:false"">" & StringHelpers.GetLanguageText(Me.Project.Language, "Measure/Clear") & "</div>")
                .WriteLine("</div>")

                'Do the textarea
                .WriteLine("<textarea id=""MVshowMeasure"" style=""width:100%; padding:0; resize:none"" data-dojo-type=""dijit/form/SimpleTextarea"" data-dojo-props=""rows:4""></textarea>")
                .WriteLine("</div>")
            End With
        End Sub

        ''' <summary>
        ''' The on-map variant writes the same four buttons with the same IDs inside a container
        ''' hidden with display:none, without the title pane, the information text or the textarea.
        ''' </summary>
        Private Sub WriteDivMeasureDijitWithoutTab(ByVal objWrite As System.IO.StreamWriter)
            objWrite.WriteLine("<div id=""MVMeasureContentContainer"" style=""display:none"">")
            objWrite.WriteLine("<div data-dojo-type=""dijit/form/ToggleButton"" id=""MVmeasureToolbar.line"" data-dojo-props=""iconClass:'dijitMapViewIcon dijitMapViewIconLine', showLabel:false, checked:'checked'"">" & StringHelpers.GetLanguageText(Me.Project.Language, "Measure/Line") & "</div>")
            objWrite.WriteLine("<div data-dojo-type=""dijit/form/ToggleButton"" id=""MVmeasureToolbar.area"" data-dojo-props=""iconClass:'dijitMapViewIcon dijitMapViewIconArea', showLabel:false"">" & StringHelpers.GetLanguageText(Me.Project.Language, "Measure/Area") & "</div>")
            objWrite.WriteLine("<div data-dojo-type=""dijit/form/ToggleButton"" id=""MVmeasureToolbar.sum"" data-dojo-props=""iconClass:'dijitMapViewIcon dijitMapViewIconSum', showLabel:false"">" & StringHelpers.GetLanguageText(Me.Project.Language, "Measure/Sum") & "</div>")
            objWrite.WriteLine("<div data-dojo-type=""dijit/form/Button"" id=""MVmeasureToolbar.clear"" data-dojo-props=""iconClass:'fa fa-times MVfa-but', showLabel:false"">" & StringHelpers.GetLanguageText(Me.Project.Language, "Measure/Clear") & "</div>")
            objWrite.WriteLine("</div>")
        End Sub

        ''' <summary>
        ''' The coordinate textbox is TabContainerWidth minus 50 pixels wide, so 300 gives 250px.
        ''' The label is "Longitude : Latitude" for Web Mercator maps and "x : y" otherwise.
        ''' </summary>
        Private Sub WriteDivCoordinateDijit(ByVal objWrite As System.IO.StreamWriter)
            Dim intWidth As Integer = Me.Project.MainTemplate.TabContainerWidth - 50
            With objWrite
                Dim strText As String = StringHelpers.GetLanguageText(Me.Project.Language, "Toolbar/ShowKoord")
                'Make TitlePane
                .WriteLine("<div id=""MVkoord"" data-dojo-type=""dijit/TitlePane"" data-dojo-props=""title:'" & strText.Replace("'", "\'") & "',open:false, onClick:function() { mv_toolsTPClick(this); }"">")
                .Write("<div data-dojo-type=""dijit/form/ToggleButton"" class=""MVtbButton MVtbButton2"" id=""MVtoolbar.koord2"" data-dojo-props=""iconClass:'fa fa-crosshairs MVfa-but', showLabel:false, onClick:function() { mv_coordinateTool(); }"">" & strText & "</div>")
                .Write("<p>")
                .Write(StringHelpers.GetLanguageText(Me.Project.Language, "Coord/Information"))
                .Write("</p>")
                strText = "x : y"
                If AOHelpers.IsWebMercator(Me.Project) Then strText = "Longitude : Latitude"
                .WriteLine("<p>" & strText & "</p>")
                'Do the textarea
                .WriteLine("<input data-dojo-type=""dijit/form/TextBox"" id=""MVshowKoord"" type=""text"" name="""" value="""" style=""width:" & intWidth.ToString & "px"" data-dojo-props=""readOnly:true"" />")
                .WriteLine("</div>")
            End With
        End Sub

        ''' <summary>
        ''' Lays out the print page in millimetres. With a page 300 wide and 200 high, the side
        ''' column is 300/4 - 2.5 = 72.5, the map is 300 - 72.5 - 20 = 207.5 wide, and both boxes
        ''' are 200 - 10 - 10 = 180 high. The map starts at 5 and the column at 207.5 + 10 = 217.5,
        ''' which ends at 290.
        ''' </summary>
        Private Sub WriteBodyPrint(ByVal objWrite As System.IO.StreamWriter)
            Dim intBorderSpace As Integer = 5
            objWrite.WriteLine("<body style=""margin:0px;background-color:white"">")
            Dim dblRegionWidthCM As Double = Me.Project.MainTemplate.GetPrintPageWidthMM / 4 - intBorderSpace / 2
            Dim dblMapWidthCM As Double = Me.Project.MainTemplate.GetPrintPageWidthMM - dblRegionWidthCM - intBorderSpace * 4
            Dim dblRegionHeightCM As Double = Me.Project.MainTemplate.GetPrintPageHeightMM - 10 - intBorderSpace * 2
            ' The outer container has the full print page size, and all boxes are absolutely
            ' positioned inside it.
            objWrite.WriteLine("<div style=""position:relative; width:" & Me.Project.MainTemplate.GetPrintPageWidthMM.ToXmlString & "mm; height:" & Me.Project.MainTemplate.GetPrintPageHeightMM.ToXmlString & "mm;"">")
            'Map div
            objWrite.WriteLine("<div style=""position:absolute;left:" & intBorderSpace.ToString & "mm;top:" & intBorderSpace.ToString & "mm;width:" & Math.Round(dblMapWidthCM, 1).ToXmlString & "mm;height:" & dblRegionHeightCM.ToXmlString & "mm;border:1px solid black;"">")

            ' MVmap fills the bordered map box and holds the credit and, when active, the overview
            ' in its top-left corner.
            objWrite.WriteLine("<div id=""MVmap"" style=""left:0cm;top:0cm;width:100%;height:100%;"">")
            Me.WriteMapCredit(objWrite)
            If Me.Project.Overview.IsActivated Then
                objWrite.WriteLine("<div id=""MVoverview"" style=""position:absolute;left:10px;top:10px;border:1px solid black;""></div>")
            End If

            objWrite.WriteLine("</div>")
            objWrite.WriteLine("</div>")
            'Titel und Legende div
            Dim strStyleDiv As String = "position:absolute;left:" & Math.Round(dblMapWidthCM + intBorderSpace * 2, 1).ToXmlString & "mm;top:" & intBorderSpace.ToString & "mm;width:" & Math.Round(dblRegionWidthCM, 1).ToXmlString & "mm;height:" & dblRegionHeightCM.ToXmlString & "mm;border:1px solid black;overflow:hidden;"
            If Me.Project.MainTemplate.PrintingMetaInformation Then
                objWrite.WriteLine("<div style=""position:absolute;left:" & Math.Round(dblMapWidthCM + intBorderSpace * 2, 1).ToXmlString & "mm;top:" & intBorderSpace.ToString & "mm;width:" & Math.Round(dblRegionWidthCM, 1).ToXmlString & "mm;height:" & dblRegionHeightCM.ToXmlString & "mm;"">")
                strStyleDiv = "border:1px solid black;overflow:hidden;padding:0;height:calc(80% - 2.5mm);"
            End If
            objWrite.WriteLine("<div style=""" & strStyleDiv & """>")
            objWrite.WriteLine("<div style=""margin:2mm;"">")
            ' The print heading uses the travel-diary text or the project name, and the name is
            ' not HTML-encoded here.
            If Me.Project.HasGpxLayers And Not String.IsNullOrEmpty(Me.Project.GpxDataName) Then
                objWrite.WriteLine("<h1 class=""print"">Travel Diary by " & Me.Project.GpxDataName & "</h1>")
            Else
                objWrite.WriteLine("<h1 class=""print"">" & Me.Project.Name & "</h1>")
            End If
            If Me.Project.LegendTemplate.IsActivated Then
                WriteDivLegendPrint(objWrite)
            End If
            objWrite.WriteLine("</div>")
            If Me.Project.MainTemplate.PrintingMetaInformation Then
                objWrite.WriteLine("</div>")
                WriteCopyrightPrint(objWrite)
            End If
            objWrite.WriteLine("</div>")
            objWrite.WriteLine("</div>")
            'Print button div
            Dim strText As String = StringHelpers.GetLanguageText(Me.Project.Language, "Toolbar/Print")
            ' The button in the top-right corner prints the page and then closes the window.
            objWrite.WriteLine("<div id=""MVprintButton"" style=""position:absolute;right:0;top:0cm;padding:20px;"">")
            objWrite.WriteLine("<input type=""button"" value=""" & strText & """ onclick=""window.print();window.close();"">")
            objWrite.WriteLine("</div>")
            ' This block is hidden with display:none. Once shown, page-break-before:always would
            ' start it on a new printed page.
            objWrite.WriteLine("<div style=""display:none; page-break-before:always; margin-left:5mm; width:" & Me.Project.MainTemplate.GetPrintPageWidthMM.ToXmlString & "mm; height:" & Me.Project.MainTemplate.GetPrintPageHeightMM.ToXmlString & "mm;"">")
            If Me.Project.HasIdentifies Then
                objWrite.WriteLine("<div id=""MVidentifyContainer""></div>")
            End If
            ' One empty MVdatagraphN div is written per entry in the graph collection, so three
            ' graphs give MVdatagraph0, MVdatagraph1 and MVdatagraph2.
            Dim intDivCount As Integer = 0
            If Me.Project.HasDatagraphs Then
                For Each objGraph As MVGraph In Me.Project(False)
                    objWrite.WriteLine("<div id=""MVdatagraph" & intDivCount.ToString & """></div>")
                    intDivCount += 1
                Next
            End If
            objWrite.WriteLine("</div>")
            objWrite.WriteLine("</body>")
        End Sub

        Private Sub WriteCopyrightPrint(ByVal objWrite As System.IO.StreamWriter)
            objWrite.WriteLine("<div style=""border:1px solid black;height:calc(20% - 2.5mm);padding:0;margin-top:5mm;"">")
            objWrite.WriteLine("<div style=""margin:2mm;"">")
            Me.Project.SiteInfo.Save(objWrite, Me.Project, True)
            objWrite.WriteLine("</div>")
            objWrite.WriteLine("</div>")
        End Sub

    End Class

End Namespace

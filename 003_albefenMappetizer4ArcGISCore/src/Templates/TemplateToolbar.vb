' Writes the HTML markup and the JavaScript click wiring for a web map page's toolbar, driven by
' the boolean settings below and by the state of the MVProject passed in. Save writes the desktop
' toolbar as Dojo dijit divs in a fixed order and delegates a small-screen block, the
' measure/coordinate buttons and a basemap select to private helpers. WriteMobileToolbar writes a
' separate smartphone bar whose buttons carry inline onClick handlers, while WriteJSDocSettings
' writes dojo.connect lines that find desktop buttons by id, so its ids and conditions pair with
' those used when the markup is written. Measure and coordinate buttons go either on the map bar
' or into the small-screen block, chosen by MainTemplate flags, with one helper serving both
' places. The settings are read from and written to a "Toolbar" XML element through IOHelpers.
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Xml.Linq
Imports System.Drawing
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports albefen.Mappetizer4ArcGIS.Core.Helpers

Namespace Templates

    Public Class TemplateToolbar

        ''' <summary>
        ''' The property initialisers below run before this body, so the ShowPosition = False
        ''' default is replaced here by the projection check: a Web Mercator project starts with the
        ''' geolocation button on, any other projection with it off.
        ''' </summary>
        Public Sub New(mvProject As MVProject)
            'Show Kopordinates on map if we are in WebMercator
            If (AOHelpers.IsWebMercator(mvProject)) Then
                ShowPosition = True
            Else
                ShowPosition = False
            End If
        End Sub

        Public Property MeasurePensize As Integer = 1
        ''' <summary>
        ''' Turns on the coordinate toggle button; whether it lands on the map bar or in the
        ''' small-screen block depends on MainTemplate.ShowCoordinatesOnMap.
        ''' </summary>
        Public Property ShowCoordinates As Boolean = False
        ''' <summary>
        ''' Combined with SiteInfo.IsActivated, this picks between a help button, an info button or
        ''' a help/info dropdown in the small-screen block.
        ''' </summary>
        Public Property ShowHelp As Boolean = True
        Public Property ShowMeasurement As Boolean = True
        Public Property ShowNavigation As Boolean = True
        Public Property ShowPreviousNext As Boolean = False
        Public Property ShowPrint As Boolean = False
        Public Property ShowShare As Boolean = True
        Public Property ShowPosition As Boolean = False

        ''' <summary>
        ''' Buttons appear in the page in the order they are written here: zoom in/out, bookmarks,
        ''' full extent, previous/next, the small-screen block, on-map measure tools, web-service
        ''' toggles, geolocation, print, share, fullscreen, ZoomTo and the basemap select.
        ''' </summary>
        Friend Sub Save(objWrite As StreamWriter, mvProject As MVProject)
            Dim sToolTip As String
            Dim strLanguage As String = mvProject.Language

            'Zoom In
            sToolTip = StringHelpers.GetLanguageText(strLanguage, "Toolbar/ZoomIn")
            ' The language text is placed raw between the tags and becomes the dijit's label;
            ' showLabel:false leaves only the Font Awesome icon visible.
            objWrite.WriteLine("<div class=""MVtbButton"" data-dojo-type=""dijit/form/ToggleButton"" id=""MVtoolbar.zoomin"" data-dojo-props=""iconClass:'fa fa-plus fa-lg', showLabel:false"">" & sToolTip & "</div>")

            'Zoom Out
            sToolTip = StringHelpers.GetLanguageText(strLanguage, "Toolbar/ZoomOut")
            objWrite.WriteLine("<div class=""MVtbButton"" data-dojo-type=""dijit/form/ToggleButton"" id=""MVtoolbar.zoomout"" data-dojo-props=""iconClass:'fa fa-minus fa-lg', showLabel:false"">" & sToolTip & "</div>")

            'Bookmarks
            If (mvProject.Bookmarks.IsActivated) Then
                ' Bookmarks writes its own markup into the same stream, so it sits between the
                ' zoom buttons and the full-extent button.
                mvProject.Bookmarks.Save(objWrite, mvProject)
            End If

            'Fullextent
            sToolTip = StringHelpers.GetLanguageText(strLanguage, "Toolbar/FullExtent")
            objWrite.WriteLine("<div class=""MVtbButton"" data-dojo-type=""dijit/form/Button"" id=""MVtoolbar.fullextent"" data-dojo-props=""iconClass:'fa fa-globe fa-lg', showLabel:false"">" & sToolTip & "</div>")

            ' The same flag gates the two dojo.connect lines in WriteJSDocSettings, so these ids
            ' exist whenever those handlers are attached.
            If (ShowPreviousNext) Then
                'zoom to previous extent
                sToolTip = StringHelpers.GetLanguageText(strLanguage, "Toolbar/PreviousExtent")
                objWrite.WriteLine("<div class=""MVtbButton"" data-dojo-type=""dijit/form/Button"" id=""MVtoolbar.previousextent"" data-dojo-props=""iconClass:'fa fa-arrow-left fa-lg', showLabel:false"">" & sToolTip & "</div>")

                'zoom to next extent
                sToolTip = StringHelpers.GetLanguageText(strLanguage, "Toolbar/NextExtent")
                objWrite.WriteLine("<div class=""MVtbButton"" data-dojo-type=""dijit/form/Button"" id=""MVtoolbar.nextextent"" data-dojo-props=""iconClass:'fa fa-arrow-right fa-lg', showLabel:false"">" & sToolTip & "</div>")
            End If

            'Write SmallScreen Stuff
            WriteSmallScreenThings(objWrite, mvProject)

            'Write Measure Stuff
            If ((ShowMeasurement And mvProject.MainTemplate.ShowMeasurementOnMap) Or (ShowCoordinates And mvProject.MainTemplate.ShowCoordinatesOnMap)) Then
                ' The outer test only asks whether any tool belongs on the map bar; the helper
                ' re-checks each tool against blnOnMap = True. Example: ShowMeasurement and
                ' ShowMeasurementOnMap True, ShowCoordinates True but ShowCoordinatesOnMap False
                ' writes only the measure dropdown here, and the coordinate button goes into the
                ' small-screen block.
                WriteMeasureCoordinateThings(objWrite, mvProject, True)
            End If

            'Panoramio Button 
            If (mvProject.HasWebService(WebServiceTypeEnum.WebServiceTypePanoramio)) Then
                sToolTip = StringHelpers.GetLanguageText(strLanguage, "Toolbar/Panoramio")
                ' Written only when the project has a Panoramio web service, the same test
                ' WriteJSDocSettings uses before connecting mv_getPanoramioLayerBB to this id.
                objWrite.WriteLine("<div class=""MVtbButton"" data-dojo-type=""dijit/form/ToggleButton"" id=""MVtoolbar.panoramio"" data-dojo-props=""iconClass:'fa fa-picture-o fa-lg', showLabel:false"">" & sToolTip & "</div>")
            End If

            'Wikipedia Button 
            If (mvProject.HasWebService(WebServiceTypeEnum.WebServiceTypeWikipedia)) Then
                sToolTip = StringHelpers.GetLanguageText(strLanguage, "Toolbar/Wikipedia")
                objWrite.WriteLine("<div class=""MVtbButton"" data-dojo-type=""dijit/form/ToggleButton"" id=""MVtoolbar.wikipedia"" data-dojo-props=""iconClass:'fa fa-wikipedia-w fa-lg', showLabel:false"">" & sToolTip & "</div>")
            End If

            'GeoLocation Button 
            If (ShowPosition) Then
                sToolTip = StringHelpers.GetLanguageText(strLanguage, "Toolbar/Geolocation")
                ' Uses the desktop id MVtoolbar.zoomlocation, which WriteJSDocSettings wires to
                ' mv_zoomToDeviceLocation under the same ShowPosition test.
                objWrite.WriteLine("<div class=""MVtbButton"" data-dojo-type=""dijit/form/ToggleButton"" id=""MVtoolbar.zoomlocation"" data-dojo-props=""iconClass:'fa fa-map-pin fa-lg', showLabel:false"">" & sToolTip & "</div>")
            End If

            'Print Button 
            If (ShowPrint) Then
                sToolTip = StringHelpers.GetLanguageText(strLanguage, "Toolbar/Print")
                objWrite.WriteLine("<div class=""MVtbButton"" data-dojo-type=""dijit/form/Button"" id=""MVtoolbar.print"" data-dojo-props=""iconClass:'fa fa-print fa-lg', showLabel:false"">" & sToolTip & "</div>")
            End If

            'Share Button 
            If (ShowShare) Then
                ' Positioned absolutely 25px from the right so that it sits beside the fullscreen
                ' button, which is pinned at right:0 further down.
                objWrite.WriteLine("<div class=""MVtbButton"" style=""position:absolute;right:25px;top:0px"" data-dojo-type=""dijit/form/DropDownButton"" id=""MVtoolbar.share"" data-dojo-props=""iconClass:'fa fa-share-alt fa-lg', showLabel:false"">")
                sToolTip = StringHelpers.GetLanguageText(strLanguage, "Toolbar/Share")
                objWrite.WriteLine("<label for=""MVtoolbar.share"">" & sToolTip & "</label>")
                objWrite.WriteLine("<div data-dojo-type=""dijit/layout/ContentPane"" style=""border:2px solid darkgrey"">")
                ' The share buttons carry inline onClick handlers passing a channel name to
                ' mv_share, so they have no ids and need no dojo.connect lines.
                objWrite.WriteLine("<div class=""MVtbButton"" data-dojo-type=""dijit/form/Button"" data-dojo-props=""iconClass:'fas fa-envelope fa-lg', onClick:function(){ mv_share('email'); }"" ></div>")
                objWrite.WriteLine("<div class=""MVtbButton"" data-dojo-type=""dijit/form/Button"" data-dojo-props=""iconClass:'fab fa-facebook-square fa-lg', onClick:function(){ mv_share('facebook'); }""></div>")
                objWrite.WriteLine("<div class=""MVtbButton"" data-dojo-type=""dijit/form/Button"" data-dojo-props=""iconClass:'fab fa-twitter fa-lg', onClick:function(){ mv_share('twitter'); }""></div>")

                ' Closes the ContentPane first, then the DropDownButton; both closes belong to
                ' this branch.
                objWrite.WriteLine("</div>")
                objWrite.WriteLine("</div>")
            End If

            'Fullscreen Button
            sToolTip = StringHelpers.GetLanguageText(strLanguage, "Toolbar/FullScreen")
            ' Downlevel-revealed conditional comment: browsers that do not parse IE conditional
            ' comments treat both markers as plain comments and render the button, while old
            ' Internet Explorer skips it.
            objWrite.WriteLine("<!--[IF !IE]> -->")
            objWrite.WriteLine("<div style=""position:absolute;right:0px;top:0px"" class=""MVtbButton"" data-dojo-type=""dijit/form/Button"" id=""MVtoolbar.fullscreen"" data-dojo-props=""iconClass:'fa fa-arrows-alt fa-lg', showLabel:false"">" & sToolTip & "</div>")
            objWrite.WriteLine("<!-- <![ENDIF]-->")

            ' Write ZoomTo-OptionButton into toolbar
            If (mvProject.ZoomTo.IsActivated And mvProject.ZoomTo.ShowInToolbar(mvProject)) Then
                ' ZoomTo is written in exactly one place when activated: here when ShowInToolbar
                ' is true, otherwise inside the small-screen block.
                mvProject.ZoomTo.SaveInToolbar(objWrite, mvProject)
            End If

            'Write Basemap as Select
            If (mvProject.HasMapTileServers(True)) Then
                ' HasMapTileServers(True) is only the first gate; WriteToolbarFormSelectDijit
                ' writes nothing unless at least two background layers are active.
                WriteToolbarFormSelectDijit(objWrite, mvProject)
            End If
        End Sub

        ''' <summary>
        ''' Separate bar wrapped in MVtbSmartphone; ids use the MVtbSmartphone prefix so they do not
        ''' clash with the desktop ids, and handlers are inline so WriteJSDocSettings need not wire
        ''' them.
        ''' </summary>
        Friend Sub WriteMobileToolbar(objWrite As StreamWriter, mvProject As MVProject)
            objWrite.WriteLine("<div id=""MVtbSmartphone"">")
            'Toolbar for Mobilphone
            Dim sToolTip As String
            Dim strLanguage As String = mvProject.Language
            'Zoom In
            sToolTip = StringHelpers.GetLanguageText(strLanguage, "Toolbar/ZoomIn")
            objWrite.WriteLine("<div class=""MVtbButtonMob"" data-dojo-type=""dijit/form/Button"" id=""MVtbSmartphone.zoomin"" data-dojo-props=""iconClass:'fa fa-plus MVfa-but', showLabel:false, onClick:function() { mv_zoomInButton(); }"">" & sToolTip & "</div>")

            'Zoom Out
            sToolTip = StringHelpers.GetLanguageText(strLanguage, "Toolbar/ZoomOut")
            objWrite.WriteLine("<div class=""MVtbButtonMob"" data-dojo-type=""dijit/form/Button"" id=""MVtbSmartphone.zoomout"" data-dojo-props=""iconClass:'fa fa-minus MVfa-but', showLabel:false, onClick:function() { mv_zoomOutButton(); }"">" & sToolTip & "</div>")

            'Fullextent
            sToolTip = StringHelpers.GetLanguageText(strLanguage, "Toolbar/FullExtent")
            objWrite.WriteLine("<div class=""MVtbButtonMob"" data-dojo-type=""dijit/form/Button"" id=""MVtbSmartphone.fullextent"" data-dojo-props=""iconClass:'fa fa-globe MVfa-but', showLabel:false, onClick:function() { mv_fullExtent(); }"">" & sToolTip & "</div>")

            'GeoLocation Button 
            If (ShowPosition) Then
                sToolTip = StringHelpers.GetLanguageText(strLanguage, "Toolbar/Geolocation")
                ' ToolbarColor is spliced inside single quotes as the second JavaScript argument,
                ' next to this, the clicked dijit.
                objWrite.WriteLine("<div class=""MVtbButtonMob"" data-dojo-type=""dijit/form/ToggleButton"" id=""MVtbSmartphone.zoomlocation"" data-dojo-props=""iconClass:'fa fa-map-pin MVfa-but', showLabel:false, onClick:function() { mv_zoomToDeviceLocation(this,'" & mvProject.MainTemplate.ToolbarColor & "'); }"">" & sToolTip & "</div>")
            End If

            'Share Button 
            If (ShowShare) Then
                ' The dropdown contents repeat the desktop share pane, with MVfa-but icon sizing
                ' in place of fa-lg.
                objWrite.WriteLine("<div class=""MVtbButtonMob"" data-dojo-type=""dijit/form/DropDownButton"" id=""MVtbSmartphone.share"" data-dojo-props=""iconClass:'fa fa-share-alt MVfa-but', showLabel:false"">")
                sToolTip = StringHelpers.GetLanguageText(strLanguage, "Toolbar/Share")
                objWrite.WriteLine("<label for=""MVtbSmartphone.share"">" & sToolTip & "</label>")
                objWrite.WriteLine("<div data-dojo-type=""dijit/layout/ContentPane"" style=""border:2px solid darkgrey"">")
                objWrite.WriteLine("<div class=""MVtbButton"" data-dojo-type=""dijit/form/Button"" data-dojo-props=""iconClass:'fas fa-envelope MVfa-but', onClick:function(){ mv_share('email'); }"" ></div>")
                objWrite.WriteLine("<div class=""MVtbButton"" data-dojo-type=""dijit/form/Button"" data-dojo-props=""iconClass:'fab fa-facebook-square MVfa-but', onClick:function(){ mv_share('facebook'); }""></div>")
                objWrite.WriteLine("<div class=""MVtbButton"" data-dojo-type=""dijit/form/Button"" data-dojo-props=""iconClass:'fab fa-twitter MVfa-but', onClick:function(){ mv_share('twitter'); }""></div>")

                objWrite.WriteLine("</div>")
                objWrite.WriteLine("</div>")
            End If

            'Overview Button 
            If (mvProject.Overview.IsActivated) Then
                sToolTip = StringHelpers.GetLanguageText(strLanguage, "Toolbar/Overview")
                ' Written only when the project's Overview is activated; like the other mobile
                ' buttons it passes itself and the toolbar colour to its handler.
                objWrite.WriteLine("<div class=""MVtbButtonMob"" data-dojo-type=""dijit/form/ToggleButton"" id=""MVtbSmartphone.overview"" data-dojo-props=""iconClass:'fa fa-picture-o MVfa-but', showLabel:false, onClick:function() { mv_showOverview(this,'" & mvProject.MainTemplate.ToolbarColor & "'); }"">" & sToolTip & "</div>")
            End If
            objWrite.WriteLine("</div>")
        End Sub

        ''' <summary>
        ''' Each emitted line looks up a desktop button by id, so each condition here mirrors the
        ''' one under which Save or its helpers write that id. Measure and coordinate wiring test
        ''' only ShowMeasurement and ShowCoordinates, because those buttons are written in one of
        ''' the two places whatever the OnMap flags say.
        ''' </summary>
        Friend Sub WriteJSDocSettings(objWrite As StreamWriter, mvProject As MVProject)
            With objWrite
                .WriteLine("  // Add functions to toolbar")

                .WriteLine("  dojo.connect(dojo.byId(""MVtoolbar.zoomin""),""onclick"",mv_zoomInTool);")
                .WriteLine("  dojo.connect(dojo.byId(""MVtoolbar.zoomout""),""onclick"",mv_zoomOutTool);")
                .WriteLine("  dojo.connect(dojo.byId(""MVtoolbar.fullextent""),""onclick"",mv_fullExtent);")
                .WriteLine("  dojo.connect(dojo.byId(""MVtoolbar.fullscreen""),""onclick"",mv_fullScreen);")

                If (ShowPreviousNext) Then
                    .WriteLine("  dojo.connect(dojo.byId(""MVtoolbar.previousextent""),""onclick"",mv_zoomPreviousExtentTool);")
                    .WriteLine("  dojo.connect(dojo.byId(""MVtoolbar.nextextent""),""onclick"",mv_zoomNextExtentTool);")
                End If

                'Query Button
                If (mvProject.Query.IsActivated) Then
                    ' The query button itself is written inside the small-screen block under the
                    ' same Query.IsActivated test.
                    .WriteLine("  dojo.connect(dojo.byId(""MVtoolbar.query""),""onclick"",mv_queryTool);")
                End If

                'Panoramio Button 
                If (mvProject.HasWebService(WebServiceTypeEnum.WebServiceTypePanoramio)) Then
                    .WriteLine("  dojo.connect(dojo.byId(""MVtoolbar.panoramio""),""onclick"",mv_getPanoramioLayerBB);")
                End If

                'Wikipedia Button 
                If (mvProject.HasWebService(WebServiceTypeEnum.WebServiceTypeWikipedia)) Then
                    .WriteLine("  dojo.connect(dojo.byId(""MVtoolbar.wikipedia""),""onclick"",mv_getWikipediaLayerBB);")
                End If

                'GeoLocation Button 
                If (ShowPosition) Then
                    .WriteLine("  dojo.connect(dojo.byId(""MVtoolbar.zoomlocation""),""onclick"",mv_zoomToDeviceLocation);")
                End If

                'Print Button 
                If (ShowPrint) Then
                    .WriteLine("  dojo.connect(dojo.byId(""MVtoolbar.print""),""onclick"",mv_print);")
                End If

                'Legend Button 
                If (mvProject.LegendTemplate.IsActivated) Then
                    .WriteLine("  dojo.connect(dojo.byId(""MVtoolbar.legend""),""onclick"",mv_showLegendInFP);")
                End If

                'Siteinfo or Help Button
                If ((ShowHelp = False) And (mvProject.SiteInfo.IsActivated)) Then
                    ' Only the single-button cases are wired: info only connects
                    ' MVtoolbar.siteinfo, help only connects MVtoolbar.help, both to mv_showInfo.
                    ' With both active neither branch runs, and the combined dropdown relies on
                    ' its inline menu-item handlers.
                    objWrite.WriteLine("  dojo.connect(dojo.byId(""MVtoolbar.siteinfo""),""onclick"",mv_showInfo);")
                ElseIf ((mvProject.SiteInfo.IsActivated = False) And (ShowHelp)) Then
                    objWrite.WriteLine("  dojo.connect(dojo.byId(""MVtoolbar.help""),""onclick"",mv_showInfo);")
                End If

                'Show Coordinates
                If (ShowCoordinates) Then
                    .WriteLine("  dojo.connect(dojo.byId(""MVtoolbar.koord""),""onclick"",mv_coordinateTool);")
                End If

                'Messgingbutton
                If (ShowMeasurement) Then
                    .WriteLine("  dojo.connect(dojo.byId(""MVtoolbar.measure""),""onclick"",mv_measureTool);")
                    .WriteLine("  dojo.connect(dojo.byId(""MVmeasureToolbar.line""),""onclick"",mv_measureLineTool);")
                    .WriteLine("  dojo.connect(dojo.byId(""MVmeasureToolbar.area""),""onclick"",mv_measureAreaTool);")
                    .WriteLine("  dojo.connect(dojo.byId(""MVmeasureToolbar.sum""),""onclick"",mv_measureSumTool);")
                    .WriteLine("  dojo.connect(dojo.byId(""MVmeasureToolbar.clear""),""onclick"",mv_measureClearTool);")
                End If
            End With
        End Sub

        ''' <summary>
        ''' Wraps legend, query, help/info, off-map measure/coordinate tools, ZoomTo when not shown
        ''' in the main toolbar, and the advanced categories placeholder in one MVtbSmallScreen div,
        ''' so they can be handled as a group.
        ''' </summary>
        Private Sub WriteSmallScreenThings(objWrite As StreamWriter, objProject As MVProject)
            Dim sToolTip = String.Empty
            Dim strLanguage As String = objProject.Language

            objWrite.WriteLine("<div id=""MVtbSmallScreen"">")

            'Legend Button 
            If (objProject.LegendTemplate.IsActivated) Then
                ' Legend and query labels come from the DojoDijit language keys rather than the
                ' Toolbar ones.
                sToolTip = StringHelpers.GetLanguageText(strLanguage, "DojoDijit/TabLegend")
                objWrite.WriteLine("<div class=""MVtbButton"" data-dojo-type=""dijit/form/Button"" id=""MVtoolbar.legend"" data-dojo-props=""iconClass:'fa fa-list fa-lg', showLabel:false"">" & sToolTip & "</div>")
            End If

            'Query Button
            If (objProject.Query.IsActivated) Then
                sToolTip = StringHelpers.GetLanguageText(strLanguage, "DojoDijit/TabQuery")
                objWrite.WriteLine("<div class=""MVtbButton"" data-dojo-type=""dijit/form/Button"" id=""MVtoolbar.query"" data-dojo-props=""iconClass:'fa fa-search fa-lg', showLabel:false"">" & sToolTip & "</div>")
            End If

            ' Three-way choice: help and info together become one dropdown with two menu items;
            ' otherwise a single info or help button is written; with both off nothing is written.
            If (ShowHelp And objProject.SiteInfo.IsActivated) Then
                'two Buttons for Help and Info 
                sToolTip = StringHelpers.GetLanguageText(strLanguage, "Toolbar/Help")
                objWrite.WriteLine("<div class=""MVtbButton"" data-dojo-type=""dijit/form/DropDownButton""  id=""MVtoolbar.help_info"" data-dojo-props=""iconClass:'fa fa-question fa-lg', showLabel:false"">")
                objWrite.WriteLine("<label for=""MVtoolbar.help_info"">" & sToolTip & "</label>")
                objWrite.WriteLine("<div data-dojo-type=""dijit/DropDownMenu"">")
                ' The menu items use inline onClick handlers and have no ids, so
                ' WriteJSDocSettings does not need to wire them.
                objWrite.WriteLine("<div data-dojo-type=""dijit/MenuItem"" data-dojo-props=""iconClass:'fa-fw fa fa-question fa-lg', onClick:function(){ mv_showHelp(this); }"">" & sToolTip & "</div>")

                sToolTip = StringHelpers.GetLanguageText(strLanguage, "DojoDijit/TabInfo")
                objWrite.WriteLine("<div data-dojo-type=""dijit/MenuItem"" data-dojo-props=""iconClass:'fa-fw fa fa-info fa-lg', onClick:function(){ mv_showInfo(this); }"">" & sToolTip & "</div>")
                objWrite.WriteLine("</div>")
                objWrite.WriteLine("</div>")

            ElseIf (objProject.SiteInfo.IsActivated) Then
                'If only Siteinfo is activated
                sToolTip = StringHelpers.GetLanguageText(strLanguage, "DojoDijit/TabInfo")
                objWrite.WriteLine("<div class=""MVtbButton"" data-dojo-type=""dijit/form/Button"" id=""MVtoolbar.siteinfo"" data-dojo-props=""iconClass:'fa-fw fa fa-info fa-lg', showLabel:false"">" & sToolTip & "</div>")

            ElseIf (ShowHelp) Then
                'If only Help is activated
                sToolTip = StringHelpers.GetLanguageText(strLanguage, "Toolbar/Help")
                objWrite.WriteLine("<div class=""MVtbButton"" data-dojo-type=""dijit/form/Button"" id=""MVtoolbar.help"" data-dojo-props=""iconClass:'fa-fw fa fa-question fa-lg', showLabel:false"">" & sToolTip & "</div>")
            End If


            'Write Measure and Coordinate buttons into toolbar
            If ((ShowMeasurement And Not objProject.MainTemplate.ShowMeasurementOnMap) Or (ShowCoordinates And Not objProject.MainTemplate.ShowCoordinatesOnMap)) Then
                ' Exact inverse of the on-map test in Save: the helper is called with blnOnMap =
                ' False, so only tools whose OnMap flag is False are written here.
                WriteMeasureCoordinateThings(objWrite, objProject, False)
            End If

            'Write ZoomTo-OptionButton into toolbar
            If (objProject.ZoomTo.IsActivated And Not objProject.ZoomTo.ShowInToolbar(objProject)) Then
                ' The complement of the ZoomTo call in Save: activated ZoomTo lands here only when
                ' ShowInToolbar returns false.
                objProject.ZoomTo.SaveInToolbar(objWrite, objProject)
            End If

            'Write ZoomTo-Advcanced-OptionButton into toolbar
            If (objProject.ZoomTo.IsActivated And objProject.ZoomTo.Advanced) Then
                ' Only an empty element with this id is written; its content is not produced by
                ' this class.
                objWrite.WriteLine("<span id=""MVCategoriesMenu""></span>")
            End If

            objWrite.WriteLine("</div>")

        End Sub

        ''' <summary>
        ''' blnOnMap selects the location being written. Each tool is written only when its
        ''' MainTemplate OnMap flag equals blnOnMap, so across the call from Save (True) and the
        ''' call from the small-screen block (False) each enabled tool appears exactly once.
        ''' </summary>
        Private Sub WriteMeasureCoordinateThings(objWrite As StreamWriter, objProject As MVProject, blnOnMap As Boolean)
            Dim sToolTip = String.Empty
            Dim strLanguage As String = objProject.Language

            'MeasureButton
            If (ShowMeasurement And (objProject.MainTemplate.ShowMeasurementOnMap = blnOnMap)) Then
                sToolTip = StringHelpers.GetLanguageText(strLanguage, "Toolbar/Measure")
                objWrite.WriteLine("<div class=""MVtbButton"" data-dojo-type=""dijit/form/DropDownButton""  id=""MVtoolbar.measure"" data-dojo-props=""iconClass:'fa fa-crop fa-lg', showLabel:false"">")
                objWrite.WriteLine("<label for=""MVtoolbar.measure"">" & sToolTip & "</label>")
                objWrite.WriteLine("<div data-dojo-type=""dijit/DropDownMenu"">")
                ' The two menu items call mv_measureTool with 'Line' or 'Polygon' inline, instead
                ' of the per-item ids wired in WriteJSDocSettings.
                objWrite.WriteLine("<div data-dojo-type=""dijit/MenuItem"" data-dojo-props=""iconClass:'dijitMapViewIcon dijitMapViewIconLine', onClick:function(){ mv_measureTool('Line'); }""></div>")
                objWrite.WriteLine("<div data-dojo-type=""dijit/MenuItem"" data-dojo-props=""iconClass:'dijitMapViewIcon dijitMapViewIconArea', onClick:function(){ mv_measureTool('Polygon'); }""></div>")
                objWrite.WriteLine("</div>")
                objWrite.WriteLine("</div>")
            End If

            'Coordinate Button
            If (ShowCoordinates And (objProject.MainTemplate.ShowCoordinatesOnMap = blnOnMap)) Then
                sToolTip = StringHelpers.GetLanguageText(strLanguage, "Toolbar/ShowKoord")
                objWrite.WriteLine("<div class=""MVtbButton"" data-dojo-type=""dijit/form/ToggleButton"" id=""MVtoolbar.koord"" data-dojo-props=""iconClass:'fa fa-crosshairs fa-lg', showLabel:false"">" & sToolTip & "</div>")
            End If
        End Sub

        ''' <summary>
        ''' Alternative basemap chooser as a drop-down menu: it takes the active background layers,
        ''' requires at least two, and gives each menu item a handler calling mv_changeBaseLayer
        ''' with the group id and the layer name. The menu text is the raw Name, unlike the select
        ''' variant, which shows AliasName.
        ''' </summary>
        Private Sub WriteToolbarDropdownButtonDijit(objWrite As StreamWriter, mvProject As MVProject)
            ' ToList then FindAll build a new list, so filtering does not touch the project's
            ' layer collection; layer order is preserved and decides menu order.
            Dim lstBasemaps As List(Of MVLayer) = mvProject.BackgroundLayers.ToList.FindAll(Function(l) l.IsActive = True)
            'Only if there are at least 2 Maps
            If (lstBasemaps.Count >= 2) Then
                With objWrite
                    .WriteLine("<div data-dojo-type=""dijit/form/DropDownButton"" id=""MVtoolbar.MapService"" data-dojo-props=""showLabel:true"">")
                    .WriteLine("<span>Maps</span>")
                    .WriteLine("<div data-dojo-type=""dijit/Menu"">")

                    For Each mvLayer As MVLayer In lstBasemaps
                        ' Spaces in the layer name become underscores, e.g. "Street Map" becomes
                        ' Street_Map, the same identifier the select variant uses as option value.
                        Dim functionString As String = "function() { mv_changeBaseLayer('" & mvProject.BackgroundGroupID & "','" & mvLayer.Name.Replace(" ", "_") & "'); }"
                        objWrite.WriteLine("<div data-dojo-type=""dijit/MenuItem"" data-dojo-props=""onClick:" & functionString & """ >" & mvLayer.Name & "</div>")
                    Next

                    .WriteLine("</div>")
                    .WriteLine("</div>")
                End With
            End If
        End Sub

        ''' <summary>
        ''' Builds the option list first so the select's width can be computed before its opening
        ''' tag is written. The first active layer is pre-selected, and changing the selection
        ''' passes the chosen option value to mv_changeBaseLayer.
        ''' </summary>
        Private Sub WriteToolbarFormSelectDijit(objWrite As StreamWriter, mvProject As MVProject)
            Dim lstBasemaps As List(Of MVLayer) = mvProject.BackgroundLayers.ToList.FindAll(Function(l) l.IsActive = True)
            'Only if there are at least 2 Maps
            If (lstBasemaps.Count >= 2) Then
                Dim fntNormal As Font = mvProject.MainTemplate.FontNormal
                Dim sb As New System.Text.StringBuilder
                Dim maxValue As Integer = 0
                Dim firstone As Boolean = True
                For Each mvLayer As MVLayer In lstBasemaps
                    ' Each active background layer must be convertible to MVMapTileServer; the
                    ' converted object supplies AliasName, the text shown to the user.
                    Dim tms As MVMapTileServer = mvLayer
                    ' This tracks the widest displayed alias name in pixels, measured in the
                    ' template's normal font.
                    maxValue = System.Math.Max(StringHelpers.GetTextLength(tms.AliasName, fntNormal), maxValue)
                    ' Option value is the layer Name with spaces replaced by underscores, while
                    ' the visible text is AliasName; mv_changeBaseLayer receives the value, not
                    ' the alias.
                    Dim value As String = mvLayer.Name.Replace(" ", "_")
                    If (firstone) Then
                        sb.Append("<option value=""" & value & """ selected=""selected"">")
                        firstone = False
                    Else
                        sb.Append("<option value=""" & value & """>")
                    End If
                    sb.Append(tms.AliasName)
                    sb.AppendLine("</option>")
                Next
                ' Width is the widest alias plus 35px of padding, capped at 150px. Example: widest
                ' alias 90px gives 125px; 140px gives 175px, which is capped to 150px.
                maxValue = System.Math.Min(maxValue + 35, 150)

                ' this.value inside the Select's onChange is the selected option's underscored
                ' layer name.
                Dim functionString As String = "function() { mv_changeBaseLayer('" & mvProject.BackgroundGroupID & "',this.value); }"

                With objWrite
                    .WriteLine("<select data-dojo-type=""dijit/form/Select"" id=""MVtoolbar.MapService"" class=""MVselect"" style=""margin-left:10px; width:" & maxValue & "px"" data-dojo-props=""onChange:" & functionString & """ >")
                    ' WriteLine adds a line break after the last option's own line break; it only
                    ' adds whitespace inside the select.
                    .WriteLine(sb.ToString)
                    .WriteLine("</select>")
                End With
            End If
        End Sub


#Region "IO"

        ''' <summary>
        ''' XML element names are case-sensitive, so both "Toolbar" and "toolbar" are tried. If
        ''' neither exists, every property keeps its current value, i.e. the initialisers and the
        ''' constructor's ShowPosition choice.
        ''' </summary>
        Friend Sub DeSerialize(rootEle As XElement)
            Dim toolbarSettings As XElement = rootEle.Element("Toolbar")
            If toolbarSettings Is Nothing Then toolbarSettings = rootEle.Element("toolbar")
            'Load xml if template exists
            If toolbarSettings IsNot Nothing Then
                IOHelpers.DoDeSerialize(Me, toolbarSettings)
            End If
        End Sub

        ''' <summary>
        ''' Writes the element name DeSerialize looks for first, with the properties filled in by
        ''' IOHelpers.DoSerialize; Flush pushes any buffered output to the writer's target.
        ''' </summary>
        Friend Sub Serialize(xmlWriter As XmlWriter)
            xmlWriter.WriteStartElement("Toolbar")
            IOHelpers.DoSerialize(Me, xmlWriter)
            xmlWriter.WriteEndElement()
            xmlWriter.Flush()
        End Sub
#End Region

    End Class
End Namespace

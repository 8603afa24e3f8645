' Produces a project's legend output in two forms: HTML legend markup written into a
' caller-supplied StreamWriter, and one SVG legend file per eligible layer in the embedded-files
' export folder. On the HTML path, the site's legend meta text is written before and after the
' layer legends, and shared layers can be inserted between them. The layer legends are collected
' and written in ascending Position order. On the SVG path, each layer is walked recursively
' through group sublayers; each file gets a defs and style heading and then the legend's own SVG
' code. As a side effect, the project's LegendTemplate width and height grow with every legend it
' handles.
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Carto
Imports System.Xml.Linq
Imports System.IO
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports albefen.Mappetizer4ArcGIS.Core.Coretools
Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports albefen.Mappetizer4ArcGIS.Core.Helpers

Namespace Legend
    Friend Class LegendContainer
        ''' <summary>
        ''' Writes one toggle-button entry for each enabled web service, Wikipedia and Panoramio.
        ''' Both entries read icons(1), so LayerActivatingIcons must hold at least two elements when
        ''' either service is active.
        ''' </summary>
        Public Shared Sub SaveHtmlLegendForWebservices(ByVal objWrite As StreamWriter, ByVal exportProject As MVProject)
            Dim icons() As String = exportProject.LegendTemplate.LayerActivatingIcons

            If exportProject.HasWebService(WebServiceTypeEnum.WebServiceTypeWikipedia) Then
                objWrite.WriteLine("<div id=""MVthwpLegend"" class=""MVlegC"">")
                ' The dijit ToggleButton calls mv_changeLayerVis with itself on click; its id
                ' (thwpCheck or thprCheck) distinguishes the two services.
                objWrite.WriteLine("<div id=""thwpCheck"" class=""MVcheckBut"" data-dojo-type=""dijit/form/ToggleButton"" data-dojo-props=""onClick:function(){ mv_changeLayerVis(this); },iconClass:'" & icons(1) & " fa-lg',showLabel:false""></div>")
                objWrite.WriteLine("<div class=""MVLegPanel"">")
                objWrite.WriteLine("<label>Wikipedia</label>")
                objWrite.WriteLine("</div>")
                objWrite.WriteLine("</div>")
            End If

            If exportProject.HasWebService(WebServiceTypeEnum.WebServiceTypePanoramio) Then
                objWrite.WriteLine("<div id=""MVthprLegend"" class=""MVlegC"">")
                objWrite.WriteLine("<div id=""thprCheck"" class=""MVcheckBut"" data-dojo-type=""dijit/form/ToggleButton"" data-dojo-props=""onClick:function(){ mv_changeLayerVis(this); },iconClass:'" & icons(1) & " fa-lg',showLabel:false""></div>")
                objWrite.WriteLine("<div class=""MVLegPanel"">")
                objWrite.WriteLine("<label>Panoramio</label>")
                objWrite.WriteLine("</div>")
                objWrite.WriteLine("</div>")
            End If

        End Sub


        ''' <summary>
        ''' ' Erstellt die html-files der legendtemplates
        ''' </summary>
        ''' <param name="objWrite">Streamwriter to write to</param>
        Public Shared Sub SaveHtmlLegend(ByVal objWrite As StreamWriter, ByVal exportProject As MVProject, ByVal forPrinting As Boolean)

            ' The legend body is framed by two meta-text calls, with False before the layer
            ' legends and True after them.
            exportProject.SiteInfo.SaveLegendMetaText(objWrite, False)

            ' Shared layers are written inline only when they are activated, have no tab of their
            ' own and the output is not for printing. The non-short-circuit And evaluates all
            ' three operands.
            If exportProject.SharedLayers.IsActivated And Not exportProject.SharedLayers.UseOwnTab And Not forPrinting Then
                exportProject.SharedLayers.Save(objWrite, exportProject)
            End If

            WriteLegends(objWrite, exportProject, forPrinting)

            exportProject.SiteInfo.SaveLegendMetaText(objWrite, True)

        End Sub

        ''' <summary>
        ''' ' Erstellt die svg-files der legendtemplates
        ''' </summary>
        Public Shared Sub SaveSeparateLegendsForLayers(ByVal exportProject As MVProject)
            ' Only top-level layers are visited here; group sublayers are reached by the recursion
            ' inside WriteSeparateLegendForLayer.
            For Each mvLayer As MVLayer In exportProject.Layers
                WriteSeparateLegendForLayer(mvLayer, exportProject)
            Next

        End Sub

        ''' <summary>
        ''' A Nothing layer gathers styles from every legend layer of the project; otherwise only
        ''' that layer's styles are added to the base legend styles. The joined CSS is wrapped in
        ''' CDATA inside an SVG-namespaced style element, which then goes through CleanUpNS.
        ''' </summary>
        Private Shared Function GetStyles(ByVal objInMVLayer As MVLayer, ByVal objMVProject As MVProject) As XElement
            Dim lstStyles As List(Of String) = ExportFactory.GetBaseStyles(StyleTypeEnum.StyleForLegend, objMVProject)

            If (objInMVLayer Is Nothing) Then
                For Each objMVLayer As MVLayer In objMVProject.Layers
                    If objMVLayer.IsLayerPartOfLegend Then
                        lstStyles.AddRange(GetLayerStyles(objMVLayer))
                    End If
                Next
            ElseIf objInMVLayer.IsLayerPartOfLegend Then
                lstStyles.AddRange(GetLayerStyles(objInMVLayer))
            End If

            Dim xmlXElement As XElement = <style type="text/css" xmlns="http://www.w3.org/2000/svg"><%= New XCData(StringHelpers.ConvertListToString(lstStyles).ToString) %></style>
            Return xmlXElement.CleanUpNS
        End Function

        ''' <summary>
        ''' Group layers recurse into their sublayers. A non-group layer contributes CSS only when
        ''' it has a legend that can be expanded.
        ''' </summary>
        Private Shared Function GetLayerStyles(ByVal objMVLayer As MVLayer) As List(Of String)
            Dim lstStyles As New List(Of String)

            Dim objMVLegend As MVLegend = Nothing
            If (objMVLayer.LayerType = LayerTypeEnum.LayerTypeGroup) Then

                For Each objSubMVLayer As MVLayer In DirectCast(objMVLayer, MVGroupLayer).SubLayers
                    lstStyles.AddRange(GetLayerStyles(objSubMVLayer))
                Next
            Else

                objMVLegend = objMVLayer.Legend
                If (objMVLegend IsNot Nothing) AndAlso objMVLegend.CanExpanded Then
                    lstStyles.AddRange(objMVLegend.GetCSSStyles(True))
                End If
            End If

            Return lstStyles
        End Function

        ''' <summary>
        ''' Returns Nothing when no legend layer yields any def symbol, so no defs element is built
        ''' for an empty list.
        ''' </summary>
        Private Shared Function GetDefinitions(ByVal objMVProject As MVProject) As XElement
            Dim lstDefs As New List(Of XElement)

            For Each objMVLayer As MVLayer In objMVProject.Layers
                If (objMVLayer.IsLayerPartOfLegend) Then
                    lstDefs.AddRange(GetLayerDefSymbols(objMVLayer))
                    lstDefs.AddRange(GetLayerSVGFonts(objMVLayer))
                End If
            Next

            If (lstDefs.Count > 0) Then
                Return MVParser.GetSVGElement("defs", lstDefs)
            End If

            Return Nothing
        End Function

        Private Shared Function GetLayerDefSymbols(ByVal objMVLayer As MVLayer) As List(Of XElement)
            Dim lstDefs As New List(Of XElement)

            Dim objMVLegend As MVLegend = Nothing

            If (objMVLayer.LayerType = LayerTypeEnum.LayerTypeGroup) Then
                For Each objSubMVLayer As MVLayer In DirectCast(objMVLayer, MVGroupLayer).SubLayers
                    lstDefs.AddRange(GetLayerDefSymbols(objSubMVLayer))
                Next
            Else
                objMVLegend = objMVLayer.Legend
                If (objMVLegend IsNot Nothing) Then
                    lstDefs.AddRange(objMVLegend.GetDefSymbols(True))
                End If
            End If

            Return lstDefs
        End Function
        Private Shared Function GetLayerSVGFonts(ByVal objMVLayer As MVLayer) As List(Of XElement)

            Return New List(Of XElement)

        End Function

        ''' <summary>
        ''' Flushes the writer first so that text already buffered reaches the stream before the
        ''' legend markup follows.
        ''' </summary>
        Private Shared Sub WriteLegends(ByVal objWrite As StreamWriter, ByVal objMVProject As MVProject, ByVal forPrinting As Boolean)
            objWrite.Flush()


            ' Keyed by legend Position, so the legends come out in ascending position order.
            ' SortedList.Add throws ArgumentException if two collected legends share a Position.
            Dim lstLegends As New SortedList(Of Integer, MVLegend)
            For Each objMVLayer As MVLayer In objMVProject.Layers
                If (objMVLayer.IsActiveAndValid And objMVLayer.IsLayerPartOfLegend) Then
                    Select Case objMVLayer.SharedGeometryType
                        ' The range case matches every enum value from SharedGeomAsSlider through
                        ' SharedGeomScaledLegend in declaration order, plus SharedGeomNothing.
                        ' Other shared-geometry types, and GPX layers, get no HTML legend.
                        Case SharedGeometryEnum.SharedGeomNothing, SharedGeometryEnum.SharedGeomAsSlider To SharedGeometryEnum.SharedGeomScaledLegend
                            If (objMVLayer.LayerType <> LayerTypeEnum.LayerTypeGPX) Then
                                Dim objMVLegend = objMVLayer.Legend
                                If (objMVLegend IsNot Nothing) Then
                                    lstLegends.Add(objMVLegend.Position, objMVLegend)
                                End If
                            End If
                    End Select
                End If
            Next

            For Each objMVLegend As MVLegend In lstLegends.Values
                ' Each legend takes the template's Handling before it writes, so the template
                ' setting overrides whatever the legend held.
                objMVLegend.Handling = objMVProject.LegendTemplate.Handling
                objMVLegend.WriteHtmlLegend(objWrite, objMVProject, forPrinting)
            Next

        End Sub

        ''' <summary>
        ''' Definitions are added before styles. For a group-slider raster, the sublayer passed here
        ''' selects which styles are included.
        ''' </summary>
        Private Shared Sub WriteSVGHeading(ByVal objSVGParser As MVParser, ByVal objMVLayer As MVLayer, ByVal objMVProject As MVProject)
            objSVGParser.AddElement(GetDefinitions(objMVProject))
            objSVGParser.AddElement(GetStyles(objMVLayer, objMVProject))
        End Sub

        ''' <summary>
        ''' The file name uses the layer's own ID. The three-argument overload lets a caller
        ''' substitute another ID.
        ''' </summary>
        Private Shared Sub WriteSeparateLegendForLayer(ByVal objMVLayer As MVLayer, ByVal objMVProject As MVProject)
            WriteSeparateLegendForLayer(objMVLayer, objMVLayer.ID, objMVProject)
        End Sub

        Private Shared Sub WriteSeparateLegendForLayer(ByVal objMVLayer As MVLayer, ByVal strLayerID As String, ByVal objMVProject As MVProject)

            Dim strPath As String = ExportFactory.GetProjectPath(ExportPathEnum.ExportPathEmbfiles)
            Dim strHTMLCode As String = String.Empty

            If (objMVLayer.IsActiveAndValid AndAlso objMVLayer.Legend IsNot Nothing) Then
                If (objMVLayer.LayerType = LayerTypeEnum.LayerTypeGroup) Then
                    Dim objMVGroupLayer As MVGroupLayer = DirectCast(objMVLayer, MVGroupLayer)

                    ' For a slider group whose first sublayer is a raster, only that first
                    ' sublayer's legend is written, under the group's ID; for example, group G1
                    ' yields legendG1.svg. The remaining sublayers are skipped.
                    If (objMVGroupLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider AndAlso objMVGroupLayer.SubLayers.Count > 0 AndAlso objMVGroupLayer.SubLayers(0).LayerType = LayerTypeEnum.LayerTypeRaster) Then
                        WriteSeparateLegendForLayer(objMVGroupLayer.SubLayers(0), objMVGroupLayer.ID, objMVProject)
                        Exit Sub
                    ElseIf (objMVGroupLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomScaledLegend) Then
                        ' A scaled-legend group initializes its own legend with its ID before its
                        ' sublayers are processed.
                        objMVLayer.Legend.Initialize(objMVProject, objMVLayer.ID)
                    End If

                    For Each subLayer As MVLayer In objMVGroupLayer.SubLayers

                        ' If the group legend cannot expand, each sublayer legend is forced
                        ' non-expandable, which later stops that sublayer from writing an SVG and
                        ' from adding to the template size.
                        If (Not objMVGroupLayer.Legend.CanExpanded And subLayer.Legend IsNot Nothing) Then
                            subLayer.Legend.CanExpanded = False
                        End If

                        WriteSeparateLegendForLayer(subLayer, objMVProject)
                    Next
                Else

                    ' Initialization must come before the CanExpanded, Width, Height and SVG-code
                    ' reads below.
                    objMVLayer.Legend.Initialize(objMVProject, objMVLayer.ID)

                    If (objMVLayer.IsLayerPartOfLegend AndAlso objMVLayer.Legend.CanExpanded) Then
                        Dim objMVFeatureLayer As MVFeatureLayer = TryCast(objMVLayer, albefen.Mappetizer4ArcGIS.Core.Layers.MVFeatureLayer)
                        ' Feature layers that use database legend rendering are excluded;
                        ' non-feature layers pass because TryCast yields Nothing.
                        If (objMVFeatureLayer Is Nothing OrElse objMVFeatureLayer.DatabaseAccessUseLegendRendering = False) Then
                            ' WMS and WMTS layers get no SVG file, but they still add to the
                            ' template size further down.
                            If Not (objMVLayer.LayerType = LayerTypeEnum.LayerTypeWMS Or objMVLayer.LayerType = LayerTypeEnum.LayerTypeWMTS) Then
                                ' For a shared-geometry layer, a non-expandable shared legend ends
                                ' the method, so there is no file and no size change. Otherwise
                                ' the file ID becomes the concatenation of the first two strings
                                ' returned for the layer's shared ID field.
                                If (objMVLayer.SharedGeometryType <> SharedGeometryEnum.SharedGeomNothing) Then
                                    'handling left for shared layers
                                    If (Not objMVProject.SharedLayers.LegendCanExpanded) Then
                                        Exit Sub
                                    Else
                                        Dim objRootMVLayer As MVFeatureLayer = Nothing
                                        objMVProject.SharedLayers.GetRootLayer(objMVLayer, objMVProject.Layers.ToList(), objRootMVLayer)
                                        Dim arrtemp() As String = objMVProject.SharedLayers.GetSharedLayerIDFieldForLayer(objMVLayer, objRootMVLayer, objMVProject.DatabaseSettings, False)
                                        strLayerID = arrtemp(0) & arrtemp(1)
                                    End If
                                End If
                                ' The target is legend plus the ID plus .svg in the embedded-files
                                ' export path; an ID of L3 gives legendL3.svg.
                                Dim objSVGParserLayercontent As MVParser = MVParser.Instance(Path.Combine(strPath, "legend" & strLayerID & ".svg"))

                                Dim attribs As New List(Of XAttribute)
                                attribs.Add(New XAttribute("width", objMVLayer.Legend.Width))
                                attribs.Add(New XAttribute("height", objMVLayer.Legend.Height))

                                ' Writing must follow this order: start the document with the
                                ' width and height attributes, add the heading, add the legend SVG
                                ' code, then stop.
                                objSVGParserLayercontent.StartDocumentWriting(False, attribs)
                                WriteSVGHeading(objSVGParserLayercontent, objMVLayer, objMVProject)

                                objSVGParserLayercontent.AddElement(objMVLayer.Legend.GetSVGCode)

                                objSVGParserLayercontent.StopDocumentWriting()
                            End If

                            ' This grows the shared template. A slider resets the width to
                            ' LegendNewPageWidth; any other layer keeps the larger of the two
                            ' widths. For example, a template width of 200 and a legend width of
                            ' 150 stays at 200. Every handled legend adds its HeightWithHeader to
                            ' the template height, so the height accumulates across layers and
                            ' calls.
                            If (Not objMVLayer.Legend Is Nothing) Then    'Slider
                                If (objMVLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider) Then
                                    objMVProject.LegendTemplate.Width = objMVProject.LegendTemplate.LegendNewPageWidth
                                Else
                                    objMVProject.LegendTemplate.Width = Math.Max(objMVProject.LegendTemplate.Width, objMVLayer.Legend.Width)
                                End If
                                objMVProject.LegendTemplate.Height += objMVLayer.Legend.HeightWithHeader
                            End If   'slider
                        End If
                    End If
                End If
            End If

        End Sub

    End Class

End Namespace

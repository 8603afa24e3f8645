' Writes map.svg for an export. Save opens the document through MVParser with a DOCTYPE and root
' attributes, then builds one in-memory svg element with id map. That element is filled in three
' stages: the heading (defs with symbols and filters, CSS, script), the mapContent group with the
' background and layer SVG, and the closing interaction elements such as the address marker, map
' tip and coordinate rectangle. Layers are walked recursively through group sublayers in several
' passes, and while their SVG is collected their attributes or descriptions are also saved. Tiles
' are saved only after map.svg has been closed, and every method reads the single project passed
' to the constructor.
Imports albefen.Mappetizer4ArcGIS.Core.Attributes
Imports albefen.Mappetizer4ArcGIS.Core.Coretools
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Legend
Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports System.Collections.Generic
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq

Namespace Layers
''' <summary>
''' This class wraps the reference to a project. This class implements the
''' method Save() which creates the map.svg file that contains the complete information
''' about the map itself.
''' </summary>
''' <remarks></remarks>
Public Class LayerContainer
    ''' <summary>
    ''' Project whose layers, templates and tool settings drive every part of the export; it is set
    ''' once in the constructor and not replaced afterwards.
    ''' </summary>
    Private _objMVProject As MVProject

    Public Sub New(ByVal exportProject As MVProject)
        _objMVProject = exportProject
    End Sub

    ''' <summary>
    ''' exportPath is the folder, and the file name map.svg is fixed. StartDocumentWriting comes
    ''' before any AddElement and StopDocumentWriting after the last one, so the map element is
    ''' completed in memory (heading, layers, closing elements) and then added as a single element.
    ''' </summary>
    Public Sub Save(ByVal exportPath As String)
        Dim objSvgParser As MVParser = MVParser.Instance(IO.Path.Combine(exportPath, "map.svg"))
        objSvgParser.StartDocumentWriting(False, GetDocTypeForMap, GetRootAttributes)

        'Write SVG and JavaScript
        Dim objMapSVGElement As XElement = BeginWriteSVGMap(objSvgParser)

        ' Layers are appended after the heading that BeginWriteSVGMap already added, so defs,
        ' styles and scripts precede the map content inside the map svg.
        WriteSvgLayers(objMapSVGElement)

        ' Interaction elements are appended after mapContent, so in SVG paint order they lie above
        ' all layers; the pan-and-zoom rectangle ends up as the last child.
        EndWriteSVGMap(objMapSVGElement)

        objSvgParser.AddElement(objMapSVGElement.CleanUpNS)
        ' Cursor images start off-screen at -100,-100, hidden and with pointer events off, so they
        ' catch no clicks. The group is a sibling of the map svg, not a child of it.
        objSvgParser.AddElement(<g id="cursorBut" xmlns:xlink="http://www.w3.org/1999/xlink" xmlns="http://www.w3.org/2000/svg">
                                    <image id="curpan" xlink:href="../pictures/pancur.png" x="-100" y="-100" width="16" height="16" visibility="hidden" pointer-events="none"/>
                                    <image id="curzoomin" xlink:href="../pictures/zoomincur.png" x="-100" y="-100" width="16" height="16" visibility="hidden" pointer-events="none"/>
                                    <image id="curzoomout" xlink:href="../pictures/zoomoutcur.png" x="-100" y="-100" width="16" height="16" visibility="hidden" pointer-events="none"/>
                                </g>.CleanUpNS)

        ' The scale bar is added only when the scaling tool is activated, and GetStyles adds the
        ' scale bar styles under the same test.
        If _objMVProject.ScalingTool.IsActivated Then
            objSvgParser.AddElement(_objMVProject.ScalingTool.GetSVGCode(_objMVProject))
        End If

        objSvgParser.StopDocumentWriting()
        objSvgParser = Nothing

        ' Tiles are written after map.svg has been stopped, so tile output never interleaves with
        ' the map document.
        LookForTiledLayers(exportPath)
    End Sub

    ''' <summary>
    ''' Returns a desc marker and an empty background group that carries the project's background
    ''' group id and the full scale range from the constants, with empty scaleEle and styleprop.
    ''' WriteSvgLayers calls it only when at least one background layer exists, which puts both
    ''' elements first in mapContent.
    ''' </summary>
    Private Function GetSvgCodeForBaseMap(ByVal _objMVProject As MVProject) As List(Of XElement)
        Dim lstSvgCode As New List(Of XElement)
        lstSvgCode.Add(<desc xmlns="http://www.w3.org/2000/svg">BaseLayerSVG</desc>.CleanUpNS)

        Dim objBackgroundGroup As XElement = Nothing

        objBackgroundGroup = <g id=<%= _objMVProject.BackgroundGroupID %> display="inline"
                                 mvns:minscale=<%= Constants.LowerScalerangeValue %>
                                 mvns:maxscale=<%= Constants.UpperScalerangeValue %>
                                 mvns:scaleEle="" mvns:styleprop=""
                                 xmlns:mvns="http://www.mapns.example"
                                 xmlns="http://www.w3.org/2000/svg">
                             </g>
        lstSvgCode.Add(objBackgroundGroup.CleanUpNS)

        Return lstSvgCode
    End Function

    ''' <summary>
    ''' Builds the DOCTYPE internal subset for the mvns attributes used in the output: the namespace
    ''' declaration on svg, fixed to ProjectFactory.ProjectNamespace; the scale and style attributes
    ''' on g; and recIds on path and circle. mvns attributes are declared only for these four
    ''' element types.
    ''' </summary>
    Private Function GetDocTypeForMap() As XDocumentType
        Dim strInternalSubset As String = "<!ATTLIST svg" & vbCrLf _
            & "xmlns:mvns CDATA #FIXED """ & ProjectFactory.ProjectNamespace.ToString _
            & """>" & vbCrLf _
            & "<!ATTLIST g" & vbCrLf _
            & "mvns:scaleEle CDATA #IMPLIED" & vbCrLf _
            & "mvns:minscale CDATA #IMPLIED" & vbCrLf _
            & "mvns:maxscale CDATA #IMPLIED" & vbCrLf _
            & "mvns:styleprop CDATA #IMPLIED>" & vbCrLf _
            & "<!ATTLIST path" & vbCrLf _
            & "mvns:recIds CDATA #IMPLIED>" & vbCrLf _
            & "<!ATTLIST circle" & vbCrLf _
            & "mvns:recIds CDATA #IMPLIED>"

        Return New XDocumentType("svg", Nothing, Nothing, strInternalSubset)
    End Function

    ''' <summary>
    ''' Attributes for the svg document element: zoomAndPan is disabled, and xml:lang comes from the
    ''' project language. The XNamespace.Xml prefix makes it serialize as xml:lang rather than as a
    ''' plain lang attribute.
    ''' </summary>
    Private Function GetRootAttributes() As List(Of XAttribute)
        'Set up the svg Element covering the entire svg
        Dim lstSvgRootAttributes As New List(Of XAttribute)
        lstSvgRootAttributes.Add(New XAttribute("zoomAndPan", "disable"))
        lstSvgRootAttributes.Add(New XAttribute(XNamespace.Xml + "lang", _objMVProject.Language))

        Return lstSvgRootAttributes
    End Function

    ''' <summary>
    ''' Writes the svg element to map.svg. The element covers the entire svg but contains no
    ''' geodata
    ''' </summary>
    ''' <param name="objSVGParser"></param>
    ''' <remarks></remarks>
    Private Function BeginWriteSVGMap(ByVal objSVGParser As MVParser) As XElement
        ' Placeholder that the With block below always overwrites.
        Dim viewBox As String = "0,0,0,0"

        With _objMVProject.ViewboxExtent
            ' viewBox is the project's viewbox extent scaled by NormalizeFactor, space separated.
            ' For example, Left 10, Top 20, Width 100, Height 50 and a factor of 2 give "20 40 200
            ' 100".
            viewBox = String.Format("{0} {1} {2} {3}", _
                                    (.Left * _objMVProject.NormalizeFactor).ToXmlString, _
                                    (.Top * _objMVProject.NormalizeFactor).ToXmlString, _
                                    (.Width * _objMVProject.NormalizeFactor).ToXmlString, _
                                    (.Height * _objMVProject.NormalizeFactor).ToXmlString)
        End With

        'Fixed to pixel before, now flexible to any size
        Dim width As String = "100%"
        ' Width and height of 100% let the map fill its container. xMinYMin keeps the aspect ratio
        ' and anchors the view at the top-left corner when the container's proportions differ.
        Dim height As String = "100%"

        Dim objSVGMap As XElement = <svg id="map" width=<%= width %> height=<%= height %> viewBox=<%= viewBox %> preserveAspectRatio="xMinYMin" xmlns="http://www.w3.org/2000/svg"/>

        ' The heading is added straight after creation, so defs, style and scripts become the
        ' first children of the map svg, ahead of what WriteSvgLayers appends.
        WriteSVGHeading(objSVGMap)

        Return objSVGMap
    End Function

    ''' <summary>
    ''' Finishes the svg code building of the base element: writes the address marker of the gazetteer,
    ''' lets the database settings write additional things, then the measurement group, the map tip,
    ''' the coordinate rectangle and the pan and zoom rectangle.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub EndWriteSVGMap(ByVal objSVGMap As XElement)
        ' The address marker is a hidden circle at the origin, filled with the highlight color and
        ' sized by AddressMarkerRadius. Its scaleEle is "path" when DoAddressMarkerScale is set
        ' and empty otherwise.
        If _objMVProject.Gazetteer.IsActivated Then
            Dim addressMarkerScale As String = String.Empty
            If _objMVProject.DoAddressMarkerScale Then addressMarkerScale = "path"

            objSVGMap.Add(<a focusHighlight="none" xmlns:mvns="http://www.mapns.example" xmlns="http://www.w3.org/2000/svg">
                              <circle id="addressMarker" mvns:scaleEle=<%= addressMarkerScale %>
                                  fill=<%= _objMVProject.MainTemplate.HighlightColor %>
                                  visibility="hidden"
                                  cx="0" cy="0"
                                  r=<%= _objMVProject.AddressMarkerRadius.ToXmlString %>
                                  onclick=""
                                  cursor="pointer"/>
                          </a>.CleanUpNS)
        End If

        If _objMVProject.DatabaseSettings.IsActivated Then
            _objMVProject.DatabaseSettings.WriteAdditionalThings(_objMVProject)
        End If

        With _objMVProject
            If .ToolbarTemplate.ShowMeasurement Then
                objSVGMap.Add(<g id="measure" xmlns="http://www.w3.org/2000/svg"></g>)
            End If

            ' The map tip is added under the same four conditions that make GetDefinitions add
            ' rectFilter, which its rectangle style references. Both tests have to change
            ' together, or the style points at a filter that is not in defs.
            If .HasTooltips Or .HasClusterSymbolic Or .ToolbarTemplate.ShowMeasurement Or .ToolbarTemplate.ShowCoordinates Then
                Dim strBackColorContrast As String = "#000"
                ' The stroke contrast is black by default and white only when the color scheme is
                ' exactly "anthracite".
                If .MainTemplate.ColorScheme = "anthracite" Then strBackColorContrast = "#FFF"
                Dim strStyleMapTip As String = "fill:" & .MainTemplate.BackgroundColor & ";filter:url(#rectFilter);stroke-width:1;stroke:" & strBackColorContrast & ";shape-rendering:optimizeSpeed"
                ' The tip starts hidden, with an identity transform and a zero-width rectangle, so
                ' nothing shows until its size, position and text are set.
                objSVGMap.Add(<g id="mapTip" visibility="hidden" pointer-events="none" transform="matrix(1,0,0,1,0,0)"
                                 xmlns="http://www.w3.org/2000/svg">
                                  <rect id="mapTipRect" x="0" y="0" width="0" height="20" style=<%= strStyleMapTip %>/>
                                  <text id="mapTipText" x="8" y="14"/>
                              </g>.CleanUpNS)
            End If

            If .ToolbarTemplate.ShowCoordinates Or .ToolbarTemplate.ShowMeasurement Then
                Dim strPropUnits As String = String.Empty
                ' The coordinate rectangle covers the viewbox width and height, the same scaled
                ' values used in viewBox. It always forwards mouse moves to the parent page's
                ' mv_doKoordMeasure.
                Dim objKoordRect As XElement = <rect
                                                   id="koordrect"
                                                   fill="none"
                                                   pointer-events="none"
                                                   x="0"
                                                   y="0"
                                                   width=<%= (.ViewboxExtent.Width * _objMVProject.NormalizeFactor).ToXmlString %>
                                                   height=<%= (.ViewboxExtent.Height * _objMVProject.NormalizeFactor).ToXmlString %>
                                                   cursor="crosshair"
                                                   onmousemove="parent.mv_doKoordMeasure(evt);"
                                                   xmlns="http://www.w3.org/2000/svg"/>

                ' The mouse-out handler belongs to coordinate display, while the click handler and
                ' the disabled focus highlight belong to measurement. With both tools on, the
                ' rectangle gets all three.
                If .ToolbarTemplate.ShowCoordinates Then objKoordRect.Add(New XAttribute("onmouseout", "parent.mv_endKoord();"))
                If .ToolbarTemplate.ShowMeasurement Then
                    objKoordRect.Add(New XAttribute("focusHighlight", "none"))
                    objKoordRect.Add(New XAttribute("onclick", "parent.mv_doMeasure(evt);"))
                End If
                objSVGMap.Add(objKoordRect.CleanUpNS)
            End If

            ' Always added, even when no tool is on. Unlike koordrect it is sized by
            ' FullExtentWithBoundary, and with pointer events off it never receives clicks.
            objSVGMap.Add(<rect
                              id="panAndZoomRect"
                              focusHighlight="none"
                              x="0"
                              y="0"
                              width=<%= (.FullExtentWithBoundary.Width * _objMVProject.NormalizeFactor).ToXmlString %>
                              height=<%= (.FullExtentWithBoundary.Height * _objMVProject.NormalizeFactor).ToXmlString %>
                              fill="none" pointer-events="none"
                              xmlns="http://www.w3.org/2000/svg"/>.CleanUpNS)
        End With
    End Sub

    ''' <summary>
    ''' Saves tiles in two passes: first the map layers with blnGraphics False, then the layers
    ''' returned by Layers(LayerTypeAllTypes, True) with blnGraphics True. An inactive or invalid
    ''' top-level layer is skipped together with its whole subtree.
    ''' </summary>
    Private Sub LookForTiledLayers(ByVal strExportPath As String)
        Dim lstConfigs As New List(Of XElement)
        For Each objMvLayer As MVLayer In _objMVProject.Layers
            If objMvLayer.IsActiveAndValid Then LookForTiledLayer(objMvLayer, strExportPath, lstConfigs, False)
        Next

        For Each objMvLayer As MVLayer In _objMVProject.Layers(LayerTypeEnum.LayerTypeAllTypes, True)
            If objMvLayer.IsActiveAndValid Then LookForTiledLayer(objMvLayer, strExportPath, lstConfigs, True)
        Next
    End Sub

    ''' <summary>
    ''' Recurses through group layers, following only active and valid children, and calls SaveTiles
    ''' on each leaf; groups themselves save no tiles. lstConfigs is passed down unchanged.
    ''' </summary>
    Private Sub LookForTiledLayer(ByVal objMvLayer As MVLayer, ByVal strExportPath As String, _
                                  ByVal lstConfigs As List(Of XElement), ByVal blnGraphics As Boolean)
        If objMvLayer.LayerType = LayerTypeEnum.LayerTypeGroup Then
            For Each childLayer As MVLayer In DirectCast(objMvLayer, MVGroupLayer).SubLayers
                If childLayer.IsActiveAndValid Then LookForTiledLayer(childLayer, strExportPath, lstConfigs, blnGraphics)
            Next
        Else
            objMvLayer.SaveTiles(_objMVProject, blnGraphics)
        End If
    End Sub

    ''' <summary>
    ''' Feature layers save their attributes through the project, and other leaf layers save a layer
    ''' description. Unlike the tile and SVG passes, group children are visited whether or not they
    ''' are active, and a group's own description is written after all of its children.
    ''' </summary>
    Private Sub LookForAttributesInLayer(ByVal objMvLayer As MVLayer)
        If objMvLayer.LayerType = LayerTypeEnum.LayerTypeGroup Then
            For Each childLayer As MVLayer In DirectCast(objMvLayer, MVGroupLayer).SubLayers
                LookForAttributesInLayer(childLayer)
            Next
            XMLExport.SaveLayerDescription(objMvLayer)
        Else
            Dim objMvFeatureLayer As MVFeatureLayer
            ' TypeOf, not LayerType, picks the save path here, so any leaf that is an
            ' MVFeatureLayer saves attributes.
            If TypeOf objMvLayer Is MVFeatureLayer Then
                objMvFeatureLayer = objMvLayer
                objMvFeatureLayer.SaveAttributes(_objMVProject)
            Else
                XMLExport.SaveLayerDescription(objMvLayer)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Explores all layers and collects their svg code, on top the background layer, then
    ''' the map layers and the graphic layers.
    ''' Idea is to let the user switch layer on and off and give them unique ids
    ''' to manage that with JavaScript
    ''' </summary>
    ''' <param name="objSVGMap"></param>
    ''' <remarks></remarks>
    Private Sub WriteSvgLayers(ByVal objSVGMap As XElement)
        ' Elements are collected here and wrapped in mapContent at the end, so their list order is
        ' paint order: base map first, then map layers, then graphics, with later elements drawn
        ' on top.
        Dim lstSvgCode As New List(Of XElement)

        If _objMVProject.BackgroundLayers.Count > 0 Then lstSvgCode.AddRange(GetSvgCodeForBaseMap(_objMVProject))

        ' Walks from last to first, so the last layer in the collection is painted first and the
        ' first layer ends up on top. For each active layer, ChangeLayer runs and attributes are
        ' saved before GetSvgCode supplies its SVG.
        For index As Integer = _objMVProject.Layers.Count - 1 To 0 Step -1
            Dim objLayer As MVLayer = _objMVProject.Layers.Item(index)

            If objLayer.IsActiveAndValid Then
                objLayer.ChangeLayer()

                'Loops down into the layer and collects attributes
                LookForAttributesInLayer(objLayer)

                lstSvgCode.AddRange(objLayer.GetSvgCode(_objMVProject))
            End If
        Next

        ' add code only once
        If _objMVProject.SharedLayers.IsActivated Then _objMVProject.SharedLayers.WriteSymbologySettings(_objMVProject.Layers, _objMVProject.DatabaseSettings)

        ' Graphics layers are also walked in reverse. Their SVG follows all map layer SVG, so
        ' graphics lie above the map layers.
        For index As Integer = _objMVProject.Layers(LayerTypeEnum.LayerTypeAllTypes, True).Count - 1 To 0 Step -1
            Dim objLayer As MVLayer = _objMVProject.Layers(LayerTypeEnum.LayerTypeAllTypes, True).Item(index)

            If objLayer.IsActiveAndValid Then lstSvgCode.AddRange(objLayer.GetSvgCodeForGraphics(_objMVProject))
        Next

        Dim lngMinScale As Long = _objMVProject.MinimumScale
        Dim lngMaxScale As Long = _objMVProject.MaximumScale

        ' For decimal-degree maps both scale limits are divided by 1.11195, and assigning to Long
        ' rounds the result; for example, 100000 becomes 89932. A minimum equal to the upper range
        ' constant, or a maximum equal to the lower one, is kept as it is.
        If _objMVProject.MapUnits = ESRI.ArcGIS.esriSystem.esriUnits.esriDecimalDegrees Then
            If lngMinScale <> Constants.UpperScalerangeValue Then lngMinScale = lngMinScale / 1.11195
            If lngMaxScale <> Constants.LowerScalerangeValue Then lngMaxScale = lngMaxScale / 1.11195
        End If

        'Background color is written here only
        Dim strBackgroundColor As String = AOHelpers.GetMapBackgroundColorAsHtml(_objMVProject, String.Empty)
        ' Without a map background color the fill falls back to white at opacity 0, so no
        ' background shows. With a color, the fill uses that color at opacity 1.
        Dim intBackgroundOpacity As Integer = 0
        If String.IsNullOrEmpty(strBackgroundColor) Then
            strBackgroundColor = "fill:white"
        Else
            strBackgroundColor = "fill:" & strBackgroundColor
            intBackgroundOpacity = 1
        End If

        ' Set up the svg Element
        Dim objSVGMapContent As XElement = <g id="mapContent"
                                               mvns:minscale=<%= lngMaxScale.ToString %>
                                               mvns:maxscale=<%= lngMinScale.ToString %>
                                               xmlns="http://www.w3.org/2000/svg"
                                               xmlns:mvns="http://www.mapns.example">
                                               <rect
                                                   x="-1280000%"
                                                   y="-1280000%"
                                                   width="2560000%"
                                                   height="2560000%"
                                                   fill-opacity=<%= intBackgroundOpacity %>
                                                   style=<%= strBackgroundColor %>/>
                                               <%= From ele As XElement In lstSvgCode Select ele %>
                                           </g>

        ' mapContent holds the background rectangle first, then every collected element. The
        ' rectangle's -1280000% offsets and 2560000% size extend it far past the view in every
        ' direction. Its mvns:minscale receives lngMaxScale and its mvns:maxscale receives
        ' lngMinScale.
        objSVGMap.Add(objSVGMapContent.CleanUpNS)
    End Sub

    ''' <summary>
    ''' Writes the content of the tag <defs></defs>
    ''' All layers are exposed and a gaussian symbol is generated for each layer
    ''' Highlighting is generated for the general layer with gaussian symbols, the correct
    ''' setting is done with the highlighting (creates gray when highlighted)
    ''' </summary>
    ''' <param name="objSVG"></param>
    ''' <remarks></remarks>
    Private Sub WriteSVGHeading(ByVal objSVG As XElement)
        ' Definitions come first, then CSS, the inline script and the linked viewboxtile.js.
        ' Definitions and script are built with blnForLegend False, so the map-only highlight
        ' filters are included.
        objSVG.Add(GetDefinitions(False))
        objSVG.Add(GetStyles())

        'Writing Javascript
        objSVG.Add(GetJavascripts(False))
        ' The script is referenced by a relative path, so it resolves against the location of
        ' map.svg in the export folder.
        objSVG.Add(<script
                       xlink:href="viewboxtile.js"
                       type="text/javascript"
                       xmlns:xlink="http://www.w3.org/1999/xlink"
                       xmlns="http://www.w3.org/2000/svg"/>.CleanUpNS)
    End Sub

    ''' <summary>
    ''' Builds an inline script that forwards mv_showWindow calls from inside the SVG to the
    ''' function of the same name on the parent window. The code sits in a CDATA section, so
    ''' characters such as &lt; or &amp; in added script need no escaping.
    ''' </summary>
    Private Function GetJavascripts(ByVal blnForLegend As Boolean) As XElement
        Dim sbr As StringBuilder = New StringBuilder()

        sbr.AppendLine("function mv_showWindow(file) {")
        sbr.AppendLine("  parent.mv_showWindow(file);")
        sbr.AppendLine("}")

        Dim objCData As XCData = New XCData(sbr.ToString)

        ' set svg namespace as default namespace to the current element
        Dim objResult As XElement = <script xmlns="http://www.w3.org/2000/svg"><%= objCData %></script>

        Return objResult.CleanUpNS
    End Function

    ''' <summary>
    ''' Explores all layers in MapLayers and writes the definition symbols of all found layers to the svg.
    ''' Adds the highlight filters to defs
    ''' </summary>
    ''' <remarks></remarks>
    Private Function GetDefinitions(ByVal blnForLegend As Boolean) As XElement
        ' Every layer contributes definition symbols and fonts whether or not it is active, unlike
        ' the style and SVG passes, which check IsActiveAndValid.
        Dim lstSvgCode As New List(Of XElement)

        'At first loop: looks for all layers in MapLayers and gets their definition symbols
        For Each objLayer As MVLayer In _objMVProject.Layers
            lstSvgCode.AddRange(GetLayerDefSymbols(objLayer, blnForLegend))
            lstSvgCode.AddRange(GetLayerSVGFonts(objLayer))
        Next

        'If tooltips, identifies, queries, gazetteer, parcel search or similar tools are active
        'the highlight filters are added
        If (_objMVProject.HasTooltips Or _objMVProject.HasWebService Or _objMVProject.HasIdentifies Or _
                _objMVProject.HasTables Or _objMVProject.Query.IsActivated Or _objMVProject.ZoomTo.IsActivated Or _
                _objMVProject.HasIdentifies Or _objMVProject.Gazetteer.IsActivated Or _objMVProject.ParcelSearch.IsActivated Or _
            _objMVProject.HasDatagraphs Or _objMVProject.HasClusterSymbolic) And Not blnForLegend Then

            'Map filters aka highlighting
            Dim strColor As String = GetHighlightMatrix(_objMVProject.MainTemplate.HighlightColor)

            ' imgHover recolors the source graphic with the matrix derived from the highlight
            ' color. It is added only for the map (not the legend) and only when at least one tool
            ' that highlights features is active.
            lstSvgCode.Add(<filter id="imgHover" filterUnits="objectBoundingBox" x="0%" y="0%" width="100%" height="100%"
                               xmlns="http://www.w3.org/2000/svg">
                               <feColorMatrix type="matrix" in="SourceGraphic" values=<%= strColor %>/>
                           </filter>.CleanUpNS)

            'change for better visibility for color yellow
            If ProjectFactory.GetProject().MainTemplate.HighlightColor = "yellow" Then
                ' imgHoverHi uses a fixed matrix, with a different one only when the highlight
                ' color name is exactly "yellow". That color is read from
                ' ProjectFactory.GetProject() rather than from the wrapped project.
                strColor = ".2 .1 0 0 .8 .2 .1 0 0 .2 .2 .1 0 0 0 0 0 0 1 0"
            Else
                strColor = ".2 .2 0 0 .8 .2 .2 0 0 .8 .2 .2 0 0 0 0 0 0 1 0"
            End If

            lstSvgCode.Add(<filter id="imgHoverHi" filterUnits="objectBoundingBox" x="0%" y="0%" width="100%" height="100%"
                               xmlns="http://www.w3.org/2000/svg">
                               <feColorMatrix type="matrix" in="SourceGraphic" values=<%= strColor %>/>
                           </filter>.CleanUpNS)
        End If

        If _objMVProject.HasTooltips Or _objMVProject.HasClusterSymbolic Or _objMVProject.ToolbarTemplate.ShowMeasurement Or _objMVProject.ToolbarTemplate.ShowCoordinates Then
            ' rectFilter blurs the alpha channel into a shadow, offsets it 4 units right and down,
            ' and composites the graphic over it. The 150% region leaves room for the offset
            ' shadow.
            lstSvgCode.Add(<filter id="rectFilter" height="150%" width="150%"
                               xmlns="http://www.w3.org/2000/svg">
                               <feGaussianBlur in="SourceAlpha" stdDeviation="2" result="schatten"/>
                               <feOffset in="schatten" dx="4" dy="4" result="move"/>
                               <feComposite in="SourceGraphic" in2="move" operator="over"/>
                           </filter>.CleanUpNS)
        End If

        'Adds all these defined elements to defs and returns it
        Return MVParser.GetSVGElement("defs", lstSvgCode)
    End Function

    ''' <summary>
    ''' Turns a color name into the 20 values of an feColorMatrix. Each color row gets the same
    ''' first three entries (0.2 times red, green and blue), 0 for alpha, and 0.8 times its own
    ''' channel as the offset, each rounded to one decimal; the alpha row passes alpha through. For
    ''' "red" (255,0,0) this gives ".2 0 0 0 .8 .2 0 0 0 0 .2 0 0 0 0 0 0 0 1 0". An unknown name
    ''' yields a color with all channels 0, so every color row becomes "0 0 0 0 0".
    ''' </summary>
    Private Function GetHighlightMatrix(ByVal strColorName As String) As String
        Dim objColor As System.Drawing.Color = System.Drawing.Color.FromName(strColorName)
        ' (x * 100 / 255) / 100 equals x / 255, a fraction from 0 to 1; for 128 it is about 0.502.
        Dim dblRedPercent As Double = (objColor.R * 100 / 255) / 100
        Dim dblGreenPercent As Double = (objColor.G * 100 / 255) / 100
        Dim dblBluePercent As Double = (objColor.B * 100 / 255) / 100

        ' precise the amount of highlighting added
        '                              red part of color       filter form:
        '                              green part of color     transparency          red       blue         green          0     alpha level
        '                          <--red factor--------><----------isometric 3x3 matrix----------------------------------><-------------> <----------------alpha filter---------------->
        '                         |                      |      |                                         |          |               | |                                              |
        '                         |                      |      |     |                                   | |        | |             | |     | |        |                             | |
        '<feColorMatrix type="matrix" values=".2 .2 0 0 .8  .2 .2 0 0 .8  .2 .2 0 0 .8 0 0 0 1 0" in="SourceGraphic"/>

        Dim strHighlightMatrix As String

        ' Three-section format: positive values are written without a leading zero, such as .2,
        ' and zero as 0. Math.Round defaults to banker's rounding, so 0.25 becomes .2.
        Dim strFormatString As String = ".#;0;0"

        Dim strRedLine As String
        strRedLine = Math.Round(dblRedPercent * 0.2, 1).ToXmlString(strFormatString) & " " _
                    & Math.Round(dblGreenPercent * 0.2, 1).ToXmlString(strFormatString) & " " _
                    & Math.Round(dblBluePercent * 0.2, 1).ToXmlString(strFormatString) & " 0 " _
                    & Math.Round(dblRedPercent * 0.8, 1).ToXmlString(strFormatString)

        Dim strGreenLine As String
        strGreenLine = Math.Round(dblRedPercent * 0.2, 1).ToXmlString(strFormatString) & " " _
                    & Math.Round(dblGreenPercent * 0.2, 1).ToXmlString(strFormatString) & " " _
                    & Math.Round(dblBluePercent * 0.2, 1).ToXmlString(strFormatString) & " 0 " _
                    & Math.Round(dblGreenPercent * 0.8, 1).ToXmlString(strFormatString)

        Dim strBlueLine As String
        strBlueLine = Math.Round(dblRedPercent * 0.2, 1).ToXmlString(strFormatString) & " " _
                    & Math.Round(dblGreenPercent * 0.2, 1).ToXmlString(strFormatString) & " " _
                    & Math.Round(dblBluePercent * 0.2, 1).ToXmlString(strFormatString) & " 0 " _
                    & Math.Round(dblBluePercent * 0.8, 1).ToXmlString(strFormatString)

        Dim strAlphaLine As String = "0 0 0 1 0"

        strHighlightMatrix = strRedLine & " " & strGreenLine & " " & strBlueLine & " " & strAlphaLine

        Return strHighlightMatrix
    End Function

    ''' <summary>
    ''' Collects definition symbols from the legends of leaf layers and recurses into every group
    ''' child regardless of its active state. A leaf without a legend adds nothing.
    ''' </summary>
    Private Function GetLayerDefSymbols(ByVal objMVLayer As MVLayer, ByVal blnForLegend As Boolean) As List(Of XElement)
        Dim lstSvgCode As New List(Of XElement)
        Dim objMVLegend As MVLegend = Nothing

        'Resolve group and check subLayers
        If objMVLayer.LayerType = LayerTypeEnum.LayerTypeGroup Then
            For Each childLayer As MVLayer In DirectCast(objMVLayer, MVGroupLayer).SubLayers
                lstSvgCode.AddRange(GetLayerDefSymbols(childLayer, blnForLegend))
            Next
        Else
            objMVLegend = objMVLayer.Legend
            If objMVLegend IsNot Nothing Then lstSvgCode.AddRange(objMVLegend.GetDefSymbols(blnForLegend))
        End If

        Return lstSvgCode
    End Function

    ''' <summary>
    ''' Returns an empty list, so no font definitions reach defs.
    ''' </summary>
    Private Function GetLayerSVGFonts(ByVal objMVLayer As MVLayer) As List(Of XElement)
        Return New List(Of XElement)
    End Function

    Private Function GetStyles() As XElement
        ' Styles are ordered as base map styles, then optimized raster and scale bar styles when
        ' those features are on, then the hover-scaling rules, then per-layer styles. All of them
        ' are joined into one CDATA style block.
        Dim lstStyle As List(Of String) = ExportFactory.GetBaseStyles(StyleTypeEnum.StyleForMap, _objMVProject)

        If _objMVProject.HasOptimizedRasters Then lstStyle.AddRange(ExportFactory.GetBaseStyles(StyleTypeEnum.StyleForOptimizedRaster, _objMVProject))
        If _objMVProject.ScalingTool.IsActivated Then lstStyle.AddRange(ExportFactory.GetBaseStyles(StyleTypeEnum.StyleForScalebar, _objMVProject))
        If _objMVProject.PictureResizeOnMouseOver Then
            ' With PictureResizeOnMouseOver, elements of class imgScale grow to 1.5 times their
            ' size after a one-second hover, scaling about their center.
            lstStyle.Add(".imgScale { transform: scale(1); transition-duration: 1s; transition-timing-function: ease-out; transform-origin: center; }")
            lstStyle.Add(".imgScale:hover { transition-delay: 1s; transition-duration: 2s; transform: scale(1.5); }")
        End If

        ' now get styles in all layers
        For Each objMVLayer As MVLayer In _objMVProject.Layers
            If objMVLayer.IsActiveAndValid Then lstStyle.AddRange(GetLayerStyles(objMVLayer))
        Next

        ' set svg namespace as default namespace to the current element
        Dim result As XElement = <style type="text/css" xmlns="http://www.w3.org/2000/svg"><%= New XCData(StringHelpers.ConvertListToString(lstStyle).ToString) %></style>

        Return result.CleanUpNS
    End Function

    ''' <summary>
    ''' Raster and raster catalog layers return an empty list before any recursion. Groups recurse
    ''' into all children, mashup layers supply one CSS string built from the highlight color, and
    ''' other layers take their legend's CSS, passing False; a missing legend adds nothing.
    ''' </summary>
    Private Function GetLayerStyles(ByVal objMVLayer As MVLayer) As List(Of String)
        Dim lstStyles As New List(Of String)

        ' no styles in raster layers
        If objMVLayer.LayerType = LayerTypeEnum.LayerTypeRaster Or _
           objMVLayer.LayerType = LayerTypeEnum.LayerTypeRasterCatalog Then Return lstStyles

        Dim objMVLegend As MVLegend = Nothing

        'Resolve group and check subLayers
        If objMVLayer.LayerType = LayerTypeEnum.LayerTypeGroup Then
            For Each childLayer As MVLayer In DirectCast(objMVLayer, MVGroupLayer).SubLayers
                lstStyles.AddRange(GetLayerStyles(childLayer))
            Next
        Else
            If objMVLayer.LayerType = LayerTypeEnum.LayerTypeMashup Then
                lstStyles.Add(DirectCast(objMVLayer, MVMashupLayer).GetCSSSettings(_objMVProject.MainTemplate.HighlightColor))
            Else
                objMVLegend = objMVLayer.Legend
                If objMVLegend IsNot Nothing Then lstStyles.AddRange(objMVLegend.GetCSSStyles(False))
            End If
        End If

        Return lstStyles
    End Function

End Class
End Namespace

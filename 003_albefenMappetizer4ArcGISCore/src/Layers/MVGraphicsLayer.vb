' Turns a graphics layer, or the labels or charts of a feature layer, into SVG elements for the
' map export. The SVG is either appended to the layer group or handed to a tiling scheme.
' GetSvgCode stores the project, adds attributes to the group element built by the base class, and
' then calls GetGeometriesAsSvg. That method picks the graphics, label or chart path by LayerType.
' Graphics and labels both pass each element through CheckElement, which emits text as a
' background plus a text record, and other elements from their symbol or an exported picture via
' MVRecord. When an associated feature layer is set, tiling, clipping, feature count and chart
' scale are read from it. The element methods read the project field that GetSvgCode sets, so they
' depend on it having run first.
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Xml.Linq
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Maplex
Imports ESRI.ArcGIS.esriSystem
Imports albefen.Mappetizer4ArcGIS.Core.Coretools
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Logging
Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports albefen.Mappetizer4ArcGIS.Core.Tiling
Imports albefen.Mappetizer4ArcGIS.Core.Tracing
Imports albefen.Mappetizer4ArcGIS.Core.Legend

Namespace Layers
    ''' <summary>
    ''' Serves two cases. It wraps a real graphics layer (second constructor), or it acts as a
    ''' label, graphics or chart view over an existing layer (third constructor). In the view case
    ''' Layer is the other layer's ILayer itself, and _strName gets a suffix so the view has its own
    ''' name.
    ''' </summary>
    Public Class MVGraphicsLayer
        Inherits MVLayer

        Private Const SCALE_TEXTSIZE As Double = 1

        ''' <summary>
        ''' Cached element count, where -1 means not counted. With -1, FeatureCount falls back to
        ''' the related layer or to the table or composite count. Only CountGraphics sets a real
        ''' value.
        ''' </summary>
        Private _intFeatureCount As Integer

        ''' <summary>
        ''' Feature layer this object belongs to. It is set only when the related MVLayer has
        ''' feature type; otherwise it stays Nothing and the delegating properties fall back to base
        ''' or default values.
        ''' </summary>
        Private _objRelationLayer As MVFeatureLayer

        ''' <summary>
        ''' Legend entry built from marker text backgrounds. GetLabelsAsSVG clears it before each
        ''' label export.
        ''' </summary>
        Protected _objLegendEntry As MVLegendEntry

        ''' <summary>
        ''' Project captured at the start of GetSvgCode. Text sizing, screen display lookups and the
        ''' clip extent for labels read it later.
        ''' </summary>
        Private _objMVProject As MVProject

        ''' <summary>
        ''' Name override; when empty, Name returns the base class name.
        ''' </summary>
        Private _strName As String

        ''' <summary>
        ''' Index of the annotation class whose placed labels GetLabelsAsSVG reads back with
        ''' QueryItem.
        ''' </summary>
        Private _useTextLevel As Integer

        ''' <summary>
        ''' Constructor for subclasses. It does no counting and sets no relation layer, so
        ''' FeatureCount stays -1 unless the layer is a table or a composite layer.
        ''' </summary>
        Protected Sub New(layer As ILayer, layerType As LayerTypeEnum, ID As String)
            MyBase.New(layer, layerType, ID)
            _intFeatureCount = -1
            _strName = String.Empty
        End Sub

        ''' <summary>
        ''' Wraps a standalone graphics layer. Its elements are counted once here, unless the layer
        ''' is also a table or composite layer; those are counted by FeatureCount instead. Graphics
        ''' layers are kept out of the legend.
        ''' </summary>
        Public Sub New(graphicsLayer As IGraphicsLayer, ID As String, relationLayer As MVLayer)
            MyBase.New(CType(graphicsLayer, ILayer), LayerTypeEnum.LayerTypeGraphics, ID)
            _intFeatureCount = -1
            _strName = String.Empty
            If (Not TypeOf Layer Is ITable) And (Not TypeOf Layer Is ICompositeLayer) Then
                Me.CountGraphics(CType(Layer, IGraphicsContainer))
            End If
            ' A related layer that is not a feature layer is ignored, so the delegating properties
            ' use their defaults.
            If relationLayer IsNot Nothing AndAlso relationLayer.LayerType = LayerTypeEnum.LayerTypeFeature Then
                _objRelationLayer = CType(relationLayer, MVFeatureLayer)
            End If
            IsLayerPartOfLegend = False
        End Sub

        ''' <summary>
        ''' Builds a graphics, label or chart view over an existing layer. The view shares that
        ''' layer's ILayer and takes its current visibility.
        ''' </summary>
        Public Sub New(relationLayer As MVLayer, layerType As LayerTypeEnum, ID As String)
            MyBase.New(relationLayer.Layer, layerType, ID)
            _intFeatureCount = -1
            _strName = String.Empty

            Me.IsLayerVisible = relationLayer.IsLayerVisible

            ' Any other layer type keeps an empty name, so Name falls back to the base name.
            Select Case layerType
                Case LayerTypeEnum.LayerTypeGraphics
                    _strName = Layer.Name & " (graphics)"
                Case LayerTypeEnum.LayerTypeLabel
                    _strName = Layer.Name & " (labels)"
                Case LayerTypeEnum.LayerTypeElementChart
                    _strName = Layer.Name & " (charts)"
            End Select

            If relationLayer.LayerType = LayerTypeEnum.LayerTypeFeature Then
                _objRelationLayer = CType(relationLayer, MVFeatureLayer)
            End If
            IsLayerPartOfLegend = False
        End Sub

        ''' <summary>
        ''' Chart scaling comes from the feature layer; with no feature layer the factor is 1.
        ''' GetSvgCode writes this value into the chart group's onmouseout handler.
        ''' </summary>
        Friend ReadOnly Property ChartsScaleFactor As Integer
            Get
                If _objRelationLayer IsNot Nothing Then
                    Return _objRelationLayer.ChartsScaleFactor
                Else
                    Return 1
                End If
            End Get
        End Property


        Public ReadOnly Property AssociatedLayer As MVLayer
            Get
                Return _objRelationLayer
            End Get
        End Property

        ''' <summary>
        ''' The getter follows the feature layer whenever one is set. A value assigned through the
        ''' setter is therefore only read back for objects without a feature layer.
        ''' </summary>
        Friend Overrides Property NeedsClipping As Boolean
            Get
                If _objRelationLayer IsNot Nothing Then
                    Return _objRelationLayer.NeedsClipping
                Else
                    Return MyBase.NeedsClipping
                End If
            End Get
            Set(value As Boolean)
                MyBase.NeedsClipping = value
            End Set
        End Property


        ''' <summary>
        ''' Same delegation as NeedsClipping: a view over a feature layer tiles exactly when that
        ''' feature layer does.
        ''' </summary>
        Friend Overrides Property DoTile As Boolean
            Get
                If _objRelationLayer IsNot Nothing Then
                    Return _objRelationLayer.DoTile
                Else
                    Return MyBase.DoTile
                End If
            End Get
            Set(value As Boolean)
                MyBase.DoTile = value
            End Set
        End Property

        ''' <summary>
        ''' Defaults to True without a feature layer. GetTextBackground copies it into the legend
        ''' entry built for marker backgrounds.
        ''' </summary>
        Public ReadOnly Property DoCharacter2Picture As Boolean
            Get
                If _objRelationLayer IsNot Nothing Then
                    Return _objRelationLayer.DoCharacterToPicture
                Else
                    Return True
                End If
            End Get
        End Property

        ''' <summary>
        ''' Lookup order: the cached graphics count, then the feature layer's filtered count, then
        ''' the row count of a table layer or the child count of a composite layer, and -1 when none
        ''' applies. For example, a graphics layer counted with 12 elements returns 12 whatever
        ''' filter is passed.
        ''' </summary>
        Default Friend Overrides ReadOnly Property FeatureCount(ByVal queryFilter As IQueryFilter) As Integer
            Get
                If _intFeatureCount > -1 Then
                    Return _intFeatureCount
                ElseIf _objRelationLayer IsNot Nothing Then
                    Return _objRelationLayer.FeatureCount(queryFilter)
                Else
                    If Layer IsNot Nothing Then
                        If TypeOf (Layer) Is ITable Then
                            Return CType(Layer, ITable).RowCount(queryFilter)
                        ElseIf TypeOf (Layer) Is ICompositeLayer Then
                            Return CType(Layer, ICompositeLayer).Count
                        End If
                    End If
                    Return -1
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property Name As String
            Get
                If String.IsNullOrEmpty(_strName) Then
                    Return MyBase.Name
                Else
                    Return _strName
                End If
            End Get
        End Property

        Friend Property useTextLevel() As Integer
            Get
                Return _useTextLevel
            End Get
            Set(value As Integer)
                _useTextLevel = value
            End Set
        End Property

        ''' <summary>
        ''' A view over a feature layer whose shared geometry type is anything but SharedGeomNothing
        ''' is hidden at every scale, regardless of the base visibility.
        ''' </summary>
        Public Overrides ReadOnly Property IsLayerVisible(mapScale As Double) As Boolean
            Get
                Dim blnVisible As Boolean = MyBase.IsLayerVisible(mapScale)
                If _objRelationLayer IsNot Nothing Then
                    If _objRelationLayer.SharedGeometryType <> SharedGeometryEnum.SharedGeomNothing Then
                        blnVisible = False
                    End If
                End If
                Return blnVisible
            End Get
        End Property

        Friend Overrides Function GetSvgCodeForGraphics(mvProject As MVProject) As List(Of XElement)
            Return GetSvgCode(mvProject)
        End Function
        ''' <summary>
        ''' Takes the base output and adds the scale, style and event attributes to its layer group.
        ''' Untiled layers get their geometry SVG appended to the group here. Tiled layers instead
        ''' get a GraphicTilingScheme, which SaveTiles later saves, and nothing is appended.
        ''' </summary>
        Public Overrides Function GetSvgCode(mvProject As MVProject) As List(Of XElement)
            _objMVProject = mvProject
            Dim svgLayer As List(Of XElement) = MyBase.GetSvgCode(mvProject)
            DoWorkingText(Name & ": exporting graphics/labels", False)
            ' Relies on the base list holding the layer group as its second element.
            Dim svgLayerGroup As XElement = svgLayer.Item(1)

            ' Graphics and label groups get an empty scaleEle marker. Labels additionally get
            ' pointer-events none, so the SVG viewer does not deliver mouse events to them.
            If LayerType <> LayerTypeEnum.LayerTypeElementChart Then
                svgLayerGroup.Add(New XAttribute(ProjectFactory.ProjectNamespace + "scaleEle", String.Empty))
                '<g> must have attribute pointer-events
                If LayerType <> LayerTypeEnum.LayerTypeGraphics Then
                    svgLayerGroup.Add(New XAttribute("pointer-events", "none"))
                End If
            Else

                ' Charts are marked for scaling only when the feature layer scales its symbols.
                ' The mouse-out script receives ChartsScaleFactor, which is 1 without a feature
                ' layer.
                If _objRelationLayer IsNot Nothing AndAlso _objRelationLayer.DoScaleSymbol Then
                    svgLayerGroup.Add(New XAttribute(ProjectFactory.ProjectNamespace + "scaleEle", "chart"))
                Else
                    svgLayerGroup.Add(New XAttribute(ProjectFactory.ProjectNamespace + "scaleEle", ""))
                End If

                svgLayerGroup.Add(New XAttribute("onmouseout", "parent.mv_mapTipOut();parent.mv_chartRecOut(evt," & ChartsScaleFactor & ")"))

            End If

            ' The shadow filter is added for every layer type handled here, not just charts,
            ' whenever the project has chart shadows enabled.
            If mvProject.HasChartShadow Then
                svgLayerGroup.Add(New XAttribute("filter", "url(#barFilter)"))

            End If
            svgLayerGroup.Add(New XAttribute(ProjectFactory.ProjectNamespace + "styleprop", String.Empty))
            If DoTile Then
                ' A new scheme is created on each export and kept in the base field. SaveTiles and
                ' the tile writes in the graphics, label and chart methods use it.
                _objTilingScheme = New GraphicTilingScheme(mvProject, Me)
            Else
                svgLayerGroup.Add(GetGeometriesAsSvg(mvProject))
            End If

            Return svgLayer
        End Function

        ''' <summary>
        ''' Picks the export path by LayerType. Each branch first asks the base class for its
        ''' element list. If that list is non-empty, the new content is nested inside its first
        ''' element; otherwise the new content becomes the result. Types not listed get the base
        ''' output unchanged.
        ''' </summary>
        Friend Overrides Function GetGeometriesAsSvg(mvProject As MVProject) As List(Of XElement)
            Dim objMap As IMap = mvProject.ArcGisHook.FocusMap
            Select Case LayerType
                Case LayerTypeEnum.LayerTypeLabel
                    Dim svgLabels As List(Of XElement) = MyBase.GetGeometriesAsSvg(mvProject)
                    If svgLabels.Count > 0 Then
                        svgLabels.Item(0).Add(GetLabelsAsSVG(objMap))
                    Else
                        svgLabels.AddRange(GetLabelsAsSVG(objMap))
                    End If
                    Return svgLabels
                Case LayerTypeEnum.LayerTypeGraphics
                    Dim svgGraphics As List(Of XElement) = MyBase.GetGeometriesAsSvg(mvProject)
                    If svgGraphics.Count > 0 Then
                        svgGraphics.Item(0).Add(GetGraphicsAsSVG(objMap.ClipGeometry))
                    Else
                        svgGraphics.AddRange(GetGraphicsAsSVG(objMap.ClipGeometry))
                    End If
                    Return svgGraphics

                Case LayerTypeEnum.LayerTypeElementChart, LayerTypeEnum.LayerTypePolygonPoint

                    ' This branch requires _objRelationLayer to be set. An inactive feature layer
                    ' yields an empty list, and the base output is dropped as well.
                    If _objRelationLayer.IsActive Then
                        Dim svgCharts As List(Of XElement) = MyBase.GetGeometriesAsSvg(mvProject)
                        If svgCharts.Count > 0 Then
                            svgCharts.Item(0).Add(GetChartsAsSvg())
                        Else
                            svgCharts.AddRange(GetChartsAsSvg())
                        End If
                        Return svgCharts
                    Else
                        Return New List(Of XElement)
                    End If

            End Select

            Return MyBase.GetGeometriesAsSvg(mvProject)

        End Function

        ''' <summary>
        ''' Returns False when there is nothing to save here. That is the case when the layer does
        ''' not tile, when an annotation layer is asked during the graphics pass, or when GetSvgCode
        ''' created no scheme. Otherwise it returns the scheme's own result.
        ''' </summary>
        Friend Overrides Function SaveTiles(mvProject As MVProject, blnGraphics As Boolean) As Boolean
            If Not DoTile Then
                Return False
            ElseIf LayerType = LayerTypeEnum.LayerTypeAnnotation And blnGraphics Then
                Return False
            ElseIf _objTilingScheme Is Nothing Then
                Return False
            Else
                Return CType(_objTilingScheme, GraphicTilingScheme).SaveTiledLayer()
            End If
        End Function

        ''' <summary>
        ''' Recursive handling of one element. CorrectGeometry runs first with the clip geometry,
        ''' and the emptiness check comes after it. Text yields background plus text, and other
        ''' non-group elements go through CheckGraphicElement. Group elements are flattened by
        ''' recursing into each child with the same clip geometry, keeping child order.
        ''' </summary>
        Protected Function CheckElement(objElement As IElement, objClipGeometry As IGeometry) As List(Of XElement)
            Dim svgElement As New List(Of XElement)
            CorrectGeometry(objElement, objClipGeometry)
            If objElement.Geometry Is Nothing OrElse objElement.Geometry.IsEmpty Then
                Return svgElement
            End If
            If TypeOf objElement Is ITextElement Then
                svgElement.AddRange(CheckTextElement(objElement))
            ElseIf TypeOf objElement Is IGroupElement Then
                Dim objGroupElement As IGroupElement = CType(objElement, IGroupElement)
                For intIndex As Integer = 0 To objGroupElement.ElementCount - 1
                    svgElement.AddRange(CheckElement(objGroupElement.Element(intIndex), objClipGeometry))
                Next intIndex
            Else
                svgElement.AddRange(CheckGraphicElement(objElement))
            End If
            Return svgElement
        End Function

        ''' <summary>
        ''' Returns the text angle in whole degrees. Polylines and Bezier curves use the direction
        ''' of the straight line from start to end point, and lines use their own angle. Other
        ''' geometries keep the symbol's Angle.
        ''' </summary>
        Protected Function GetTextAngle(objTextSymbol As ITextSymbol, objGeometry As IGeometry) As Double
            Dim dblAngle As Double = objTextSymbol.Angle
            Dim objLine As ILine = New LineClass
            Select Case objGeometry.GeometryType
                Case esriGeometryType.esriGeometryPolyline
                    Dim objPolyline As IPolyline = CType(objGeometry, IPolyline)
                    objLine.FromPoint = objPolyline.FromPoint
                    objLine.ToPoint = objPolyline.ToPoint
                    ' ILine.Angle is in radians; for example π/4 becomes 45 degrees.
                    dblAngle = 180 * objLine.Angle / Math.PI
                Case esriGeometryType.esriGeometryBezier3Curve
                    Dim objBezierCurve As IBezierCurve = CType(objGeometry, IBezierCurve)
                    objLine.FromPoint = objBezierCurve.FromPoint
                    objLine.ToPoint = objBezierCurve.ToPoint
                    dblAngle = 180 * objLine.Angle / Math.PI
                Case esriGeometryType.esriGeometryLine
                    objLine = CType(objGeometry, ILine)
                    dblAngle = 180 * objLine.Angle / Math.PI
            End Select
            ' Only one turn is added, so -90 becomes 270. Rounding can then give 360 for values
            ' just below 0, e.g. -0.2 → 359.8 → 360, which CorrectTextPosition handles as its own
            ' case.
            If dblAngle < 0 Then
                dblAngle += 360
            End If
            Return Math.Round(dblAngle, 0, MidpointRounding.AwayFromZero)
        End Function

        ''' <summary>
        ''' Computes the point a text element is anchored at, or Nothing for empty geometry.
        ''' Multi-line text is first shifted along X according to its alignment. A point returns
        ''' itself or a shifted point, and a polyline returns its start point. Paragraph text in an
        ''' area is centred on the area's label point. Any other geometry gets a point on its
        ''' envelope chosen from the text angle.
        ''' </summary>
        Protected Function GetTextCoordinates(objTextElement As ITextElement) As IPoint
            Dim objTextSymbol As ITextSymbol = objTextElement.Symbol
            Dim objGeometry As IGeometry = CType(objTextElement, IElement).Geometry
            If objGeometry.IsEmpty Then Return Nothing
            Dim dblXOffset As Double = 0
            CorrectTextPosition(objTextElement, objGeometry.Envelope, dblXOffset)
            Select Case objGeometry.GeometryType
                Case esriGeometryType.esriGeometryPoint
                    If dblXOffset <> 0 Then
                        Dim objPoint As IPoint = New PointClass
                        objPoint.X = CType(objGeometry, IPoint).X + dblXOffset
                        objPoint.Y = CType(objGeometry, IPoint).Y
                        Return objPoint
                    End If
                    Return CType(objGeometry, IPoint)
                Case esriGeometryType.esriGeometryPolyline
                    Dim objFromPoint As IPoint = CType(objGeometry, IPolyline).FromPoint
                    If dblXOffset <> 0 Then
                        Dim dblX As Double = objFromPoint.X
                        Dim dblY As Double = objFromPoint.Y
                        objFromPoint = New PointClass
                        objFromPoint.X = dblX + dblXOffset
                        objFromPoint.Y = dblY
                    End If
                    Return objFromPoint
            End Select
            If TypeOf objTextElement Is IParagraphTextElement AndAlso TypeOf objGeometry Is IArea Then
                Dim objFont As Font = _objMVProject.MainTemplate.FontNormal
                Dim objLabelPoint As IPoint = CType(objGeometry, IArea).LabelPoint
                ' The text length measured with the template's normal font is scaled by the
                ' window-to-map ratio and the reference-scale ratio, divided by the normalize
                ' factor, and halved. For example, length 100, ratio 2, reference ratio 1 and
                ' factor 1 move the point 100 units left.
                objLabelPoint.X = objLabelPoint.X - StringHelpers.GetTextLength(objTextElement.Text, objFont) * _objMVProject.GetWindowToMapSizeRatio() * ReferenceScaleRatio / _objMVProject.NormalizeFactor / 2 + dblXOffset
                Return objLabelPoint
            Else
                Return CorrectTextPosition(GetTextAngle(objTextSymbol, objGeometry), objGeometry.Envelope)
            End If
        End Function

        'Charts
        Private Function GetChartsAsSvg() As List(Of XElement)
            ' Each chart from the feature layer is a pair: item 0 is its anchor geometry and item
            ' 1 its SVG elements. Tiled layers write each chart into the tiling scheme by its
            ' geometry and return an empty list. Untiled layers return all chart elements in
            ' order.
            Dim svgCharts As New List(Of XElement)
            Dim listOfCharts As List(Of ArrayList) = _objRelationLayer.GetSvgCodeForCharts
            If listOfCharts Is Nothing OrElse listOfCharts.Count = 0 Then Return svgCharts

            For Each chart As ArrayList In listOfCharts
                Dim chartGeom As List(Of XElement) = CType(chart.Item(1), List(Of XElement))
                If DoTile Then
                    _objTilingScheme.WriteGeometryIntoTile(CType(chart.Item(0), IGeometry), chartGeom)
                Else
                    svgCharts.AddRange(chartGeom)
                End If
            Next chart


            Return svgCharts
        End Function

        ''' <summary>
        ''' Walks the container and converts each element through CheckElement. Untiled output is
        ''' collected directly. Tiled output is buffered with its element so it can be placed in
        ''' tiles afterwards. A layer that is not an IGraphicsLayer gives an empty list.
        ''' </summary>
        Private Function GetGraphicsAsSVG(objClipGeometry As IGeometry) As List(Of XElement)
            Dim objGraphicsLayer As IGraphicsLayer = TryCast(Layer, IGraphicsLayer)
            If objGraphicsLayer Is Nothing Then Return New List(Of XElement)
            Dim svgGraphics As New List(Of XElement)
            Dim listOfGraphics As New List(Of ArrayList)
            Dim objGCContainer As IGraphicsContainer = objGraphicsLayer
            ' Reset is needed before Next so the walk starts at the first element.
            objGCContainer.Reset()
            Dim objElement As IElement = objGCContainer.Next
            While objElement IsNot Nothing
                Dim objElementGeometry As List(Of XElement) = CheckElement(objElement, objClipGeometry)
                If DoTile Then
                    Dim GraphicData As New ArrayList
                    GraphicData.Add(objElement)
                    GraphicData.Add(objElementGeometry)
                    listOfGraphics.Add(GraphicData)
                Else
                    objElementGeometry.Reverse()
                    svgGraphics.AddRange(objElementGeometry)
                End If
                objElement = objGCContainer.Next
            End While

            If DoTile Then
                ' Tiles receive the elements from last to first, the same order as the untiled
                ' output.
                listOfGraphics.Reverse()
                For Each GraphicData As ArrayList In listOfGraphics
                    Dim objGraphicsElement As IElement = CType(GraphicData.Item(0), IElement)
                    Dim svgGraphicElement As List(Of XElement) = CType(GraphicData.Item(1), List(Of XElement))
                    If TypeOf objGraphicsElement Is ITextElement Then
                        ' Text is placed in a tile by its computed anchor rather than by its raw
                        ' geometry.
                        _objTilingScheme.WriteGeometryIntoTile(GetTextCoordinates(CType(objGraphicsElement, ITextElement)), svgGraphicElement)
                    Else
                        _objTilingScheme.WriteGeometryIntoTile(objGraphicsElement.Geometry, svgGraphicElement)
                    End If
                Next GraphicData
            End If


            ' Each element's parts were reversed when added, and reversing the whole list restores
            ' them. The net effect is that elements run last to first while their parts keep their
            ' order: A(a1,a2), B(b1,b2) become b1,b2,a1,a2.
            If svgGraphics.Count > 0 Then
                svgGraphics.Reverse()
                Return svgGraphics
            Else
                Return New List(Of XElement)
            End If

        End Function

        ''' <summary>
        ''' Runs a labeling pass and reads back the placed label elements of one annotation class. A
        ''' Maplex engine is swapped for the standard engine during the pass, and the Finally block
        ''' puts it back on every exit, including the early return and errors. Errors, including a
        ''' Layer that is not an IGeoFeatureLayer, are traced and give an empty list.
        ''' </summary>
        Private Function GetLabelsAsSVG(objMap As IMap) As List(Of XElement)
            Dim previousAnnotationEngine As IAnnotateMap = Nothing
            Try
                If TypeOf objMap.AnnotationEngine Is IMaplexAnnotateMap Then
                    previousAnnotationEngine = objMap.AnnotationEngine
                    Dim annotateMap As IAnnotateMap = New AnnotateMapClass
                    objMap.AnnotationEngine = annotateMap
                End If
                If Not CType(Layer, IGeoFeatureLayer).DisplayAnnotation Then Return New List(Of XElement)
                Dim objAnnotateLayerPropertiesCollection As IAnnotateLayerPropertiesCollection = GetLabelCollection(objMap)
                Dim objAnnotateLayerProperties As IAnnotateLayerProperties = Nothing
                Dim objElementCollection As IElementCollection = Nothing
                Dim svgLabels As New List(Of XElement)
                ' Clearing the entry makes the first marker background of this export build a
                ' fresh legend entry in GetTextBackground.
                _objLegendEntry = Nothing
                ' Only the class at index useTextLevel is read; other classes are labeled in the
                ' pass but not exported.
                objAnnotateLayerPropertiesCollection.QueryItem(
                    useTextLevel, objAnnotateLayerProperties, objElementCollection, Nothing)
                svgLabels.AddRange(GetFromElementCollection(objMap, objElementCollection))
                If svgLabels.Count > 0 Then
                    Return svgLabels
                Else
                    Return New List(Of XElement)
                End If
            Catch ex As Exception
                TraceFunctions.TraceInformation("Error in MVGraphicsLayer.GetLabelsAsSVG: " & ex.Message)
                Return New List(Of XElement)
            Finally
                If previousAnnotationEngine IsNot Nothing Then
                    objMap.AnnotationEngine = previousAnnotationEngine
                End If
            End Try
        End Function

        ''' <summary>
        ''' Builds a new annotation collection from clones of the layer's classes, so the layer's
        ''' own class settings are left as they are. Each kept class labels all features. When
        ''' clipping is on, a class's extent is limited to the envelope of the project's spatial
        ''' filter geometry. DoLabeling then runs on the map with this collection, which
        ''' GetLabelsAsSVG queries afterwards.
        ''' </summary>
        Private Function GetLabelCollection(objMap As IMap) As IAnnotateLayerPropertiesCollection
            Dim labelLayer As IGeoFeatureLayer = CType(Layer, IGeoFeatureLayer)
            Dim objAnnotateLayerPropertiesCollection As IAnnotateLayerPropertiesCollection =
                New AnnotateLayerPropertiesCollectionClass
            Dim objFeatureAnnoPropCol As IAnnotateLayerPropertiesCollection = labelLayer.AnnotationProperties
            Dim objAnnotateLayerProperties As IAnnotateLayerProperties = Nothing
            ' Classes that do not display annotation are skipped, so indexes shift: with layer
            ' class 0 hidden, layer class 1 becomes item 0 of the returned collection.
            For Level As Integer = 0 To objFeatureAnnoPropCol.Count - 1
                objFeatureAnnoPropCol.QueryItem(Level, objAnnotateLayerProperties, Nothing, Nothing)
                Dim objFeatureAnnoProp As IAnnotateLayerProperties =
                    CType(CType(objAnnotateLayerProperties, IClone).Clone(), IAnnotateLayerProperties)
                If Not (objFeatureAnnoProp.DisplayAnnotation) Then Continue For
                objFeatureAnnoProp.FeatureLayer = labelLayer
                objFeatureAnnoProp.LabelWhichFeatures =
                    esriLabelWhichFeatures.esriAllFeatures
                ' NeedsClipping follows the feature layer when one is set.
                If NeedsClipping Then
                    Dim objClipGeometry As IGeometry = _objMVProject.SpatialFilter.Geometry
                    If objClipGeometry IsNot Nothing AndAlso Not (objClipGeometry.IsEmpty) Then
                        objFeatureAnnoProp.Extent = objClipGeometry.Envelope
                    End If
                End If
                objAnnotateLayerPropertiesCollection.Add(objFeatureAnnoProp)
            Next Level
            DoWorkingText(Name & ": preparing label export...", False)
            AOHelpers.DoLabeling(objMap, objAnnotateLayerPropertiesCollection)
            Return objAnnotateLayerPropertiesCollection
        End Function

        ''' <summary>
        ''' Merges the annotation class scale range into the layer's range. A positive annotation
        ''' minimum replaces the layer minimum only when smaller, and a positive annotation maximum
        ''' replaces the layer maximum only when larger; zero values are ignored. For example, layer
        ''' minimum 50000 with annotation minimum 25000 gives 25000, and a layer minimum of 0 stays
        ''' 0.
        ''' </summary>
        Friend Sub SetDisplayRangeForLableCollection(objAnnotateLayerProperties As IAnnotateLayerProperties)
            Dim lngMinScale As Long = MinimumScale
            Dim lngMaxScale As Long = MaximumScale

            If objAnnotateLayerProperties.AnnotationMinimumScale > 0 Then
                lngMinScale = CLng(Math.Min(lngMinScale, objAnnotateLayerProperties.AnnotationMinimumScale))
            End If

            If objAnnotateLayerProperties.AnnotationMaximumScale > 0 Then
                lngMaxScale = CLng(Math.Max(lngMaxScale, objAnnotateLayerProperties.AnnotationMaximumScale))
            End If

            MinimumScale = lngMinScale
            MaximumScale = lngMaxScale
        End Sub

        ''' <summary>
        ''' Converts each placed label element and reports progress as a percentage of the
        ''' collection size. Missing elements and elements with missing or empty geometry are
        ''' skipped. Tiled layers write each label into the tiling scheme by its text anchor, while
        ''' untiled layers collect the SVG. The progress text is cleared at the end.
        ''' </summary>
        Private Function GetFromElementCollection(objMap As IMap, objElementCollection As IElementCollection) _
            As List(Of XElement)
            Dim svgLabels As New List(Of XElement)
            Dim labelLayer As IGeoFeatureLayer = CType(Layer, IGeoFeatureLayer)
            Dim objClipGeometry As IGeometry = objMap.ClipGeometry
            Dim labelElement As IElement = Nothing
            DoProgressStep(Name & " exporting labels", 0)

            For Count As Integer = 0 To objElementCollection.Count - 1
                ' With 4 elements the reported steps are 0, 25, 50 and 75; 100 is never reported
                ' before the reset.
                DoProgressStep(Name & " exporting labels", CInt((Count * 100) / objElementCollection.Count))
                Dim level As Integer = 0
                objElementCollection.QueryItem(Count, labelElement, level)
                If labelElement Is Nothing OrElse
                   labelElement.Geometry Is Nothing OrElse
                   labelElement.Geometry.IsEmpty Then
                    Continue For
                End If
                If DoTile Then
                    _objTilingScheme.WriteGeometryIntoTile(GetTextCoordinates(CType(labelElement, ITextElement)),
                                                           CheckElement(labelElement, objClipGeometry))
                Else
                    svgLabels.AddRange(CheckElement(labelElement, objClipGeometry))
                End If
            Next
            DoProgressStep(String.Empty, 0)
            Return svgLabels
        End Function

        ''' <summary>
        ''' Counts once at construction by walking the container to its end. Elements added later do
        ''' not change FeatureCount.
        ''' </summary>
        Private Sub CountGraphics(objGCContainer As IGraphicsContainer)
            _intFeatureCount = 0
            Dim objElement As IElement
            objGCContainer.Reset()
            objElement = objGCContainer.Next
            While Not (objElement Is Nothing)
                _intFeatureCount += 1
                objElement = objGCContainer.Next
            End While
        End Sub

        ''' <summary>
        ''' Returns SVG for whatever is drawn behind a text element. For marker backgrounds it also
        ''' sets objRefPoint to the centre of the drawn bounds, which GetTextElementAsSvg then uses
        ''' as the text anchor. Paragraph frames are drawn from their background fill and border.
        ''' Balloon callouts, outside label layers, are drawn from their measured boundary. Line
        ''' callouts and missing backgrounds give an empty list.
        ''' </summary>
        Private Function GetTextBackground(objElement As IElement, ByRef objRefPoint As IPoint) As List(Of XElement)
            ' Copies the text background element of a label.
            Dim objRecord As MVRecord = Nothing
            ' Starting with Nothing means every path except the marker background leaves the
            ' caller with no reference point.
            objRefPoint = Nothing
            Dim objGeometry As IGeometry = objElement.Geometry
            If TypeOf objElement Is ITextElement Then
                Dim objScreenDisplay As IScreenDisplay = AOHelpers.GetScreenDisplay(_objMVProject.ArcGisHook)
                Dim objTextSymbol As ITextSymbol = CType(objElement, ITextElement).Symbol
                ' Paragraph text only returns here when its frame has a fill or border symbol;
                ' otherwise the formatted-symbol checks below still run.
                If TypeOf objElement Is IParagraphTextElement Then
                    objRecord = New MVRecord(String.Empty, objElement.Geometry)
                    With objRecord
                        .WindowToMapSizeRatio = _objMVProject.GetWindowToMapSizeRatio()
                        .ReferenceScaleRatio = ReferenceScaleRatio
                        Dim objFrameProperties As IFrameProperties = CType(objElement, IFrameProperties)
                        Dim objFillSymbol As ISymbolBackground = CType(objFrameProperties.Background, ISymbolBackground)
                        Dim objSymbol As ISymbol = Nothing
                        If objFillSymbol IsNot Nothing Then
                            objSymbol = CType(objFillSymbol.FillSymbol, ISymbol)
                        End If
                        Dim objLineSymbol As ISymbolBorder = CType(objFrameProperties.Border, ISymbolBorder)
                        If objLineSymbol IsNot Nothing Then
                            If objSymbol IsNot Nothing Then
                                ' When the frame has both a fill and a border, the border line
                                ' becomes the fill's outline, so one symbol draws both.
                                CType(objSymbol, IFillSymbol).Outline = objLineSymbol.LineSymbol
                            Else
                                objSymbol = CType(objLineSymbol.LineSymbol, ISymbol)
                            End If
                        End If
                        If objSymbol IsNot Nothing Then
                            Return .GetGraphicElements(objSymbol, objElement)
                        End If
                    End With
                End If
                If TypeOf objTextSymbol Is IFormattedTextSymbol Then
                    Dim objBackground As ITextBackground = CType(objTextSymbol, IFormattedTextSymbol).Background
                    If objBackground IsNot Nothing Then
                        ' Balloon callouts on label layers are not drawn by this branch.
                        If TypeOf objBackground Is IBalloonCallout _
                               And Not (Me.LayerType = LayerTypeEnum.LayerTypeLabel) Then
                            Dim objBalloonCallout As IBalloonCallout = CType(objBackground, IBalloonCallout)
                            Dim queryBoundary As IQueryGeometry = objBalloonCallout
                            Dim objBoundary As IPolygon = New PolygonClass
                            Dim objTransformation As ITransformation = objScreenDisplay.DisplayTransformation
                            ' The boundary is measured with the screen display's device context
                            ' and current transformation, so it depends on the current display
                            ' state.
                            objBackground.QueryBoundary(objScreenDisplay.WindowDC, objTransformation, objBoundary)
                            ' A missing boundary leads to the shared empty result at Exit_Label.
                            If objBoundary Is Nothing Then GoTo Exit_Label
                            objRecord = New MVRecord(String.Empty, objBoundary)
                            If objRecord IsNot Nothing Then
                                objRecord.WindowToMapSizeRatio = _objMVProject.GetWindowToMapSizeRatio()
                                objRecord.ReferenceScaleRatio = ReferenceScaleRatio
                            End If
                            Return objRecord.GetGraphicElements(
                                CType(objBalloonCallout.Symbol, ISymbol), objElement)
                        ElseIf TypeOf objBackground Is ILineCallout Then
                            GoTo Exit_Label
                        ElseIf TypeOf objBackground Is IMarkerTextBackground Then
                            Dim objMarkerTextBackground As IMarkerTextBackground =
                                    CType(objBackground, IMarkerTextBackground)
                            ' QueryBounds overwrites the envelope taken from the geometry with the
                            ' element's drawn bounds, and the text is anchored at their centroid.
                            objRefPoint = New PointClass
                            Dim objEnvelope As IEnvelope =
                                    objGeometry.Envelope
                            objElement.QueryBounds(
                                CType(objScreenDisplay, IDisplay), objEnvelope)
                            Dim objArea As IArea = objEnvelope
                            objRefPoint = objArea.Centroid
                            objRecord = New MVRecord(String.Empty, objRefPoint)
                            objRecord.WindowToMapSizeRatio = _objMVProject.GetWindowToMapSizeRatio()
                            objRecord.ReferenceScaleRatio = ReferenceScaleRatio
                            Dim dblAngle As Double = GetTextAngle(objTextSymbol, objGeometry)
                            objRecord.RotationAngle = dblAngle
                            ' On label layers the entry is built from the first marker background
                            ' met and reused for every later one until GetLabelsAsSVG resets it.
                            ' Other layers rebuild it for each element.
                            If _objLegendEntry Is Nothing OrElse Me.LayerType <> LayerTypeEnum.LayerTypeLabel Then
                                _objLegendEntry = New MVLegendEntry(Nothing,
                                                                    LegendEntryTypeEnum.LegEntryTypeNone,
                                                                    ReferenceScaleRatio)
                                _objLegendEntry.Initialize(CType(objMarkerTextBackground.Symbol, ISymbol))
                                _objLegendEntry.CharacterAsPicture = Me.DoCharacter2Picture
                                _objLegendEntry.StyleInCode = True
                            End If
                            Return objRecord.GetGraphicElements(_objLegendEntry)
                        End If
                    End If
                End If
            End If
Exit_Label:
            Return New List(Of XElement)
        End Function

        ''' <summary>
        ''' Shifts only multi-line text, meaning text containing CR LF. Centred text adds half the
        ''' envelope width to the offset, and right-aligned text adds the full width. For example,
        ''' centred two-line text with a 40-unit-wide envelope adds 20. Left-aligned or single-line
        ''' text leaves the offset unchanged.
        ''' </summary>
        Private Sub CorrectTextPosition(
            objTextElement As ITextElement, objEnvelope As IEnvelope, ByRef dblXOffset As Double)
            If objTextElement.Text.Contains(vbCrLf) Then
                With objEnvelope
                    Select Case objTextElement.Symbol.HorizontalAlignment
                        Case esriTextHorizontalAlignment.esriTHACenter
                            dblXOffset += objEnvelope.Width / 2
                        Case esriTextHorizontalAlignment.esriTHARight
                            dblXOffset += objEnvelope.Width
                    End Select

                End With
            End If
        End Sub

        ''' <summary>
        ''' Chooses an anchor on the envelope from the angle, using bins mostly 22.5 degrees wide
        ''' with extra splits at 90, 180 and 270. Near 0 the anchor is the lower-left corner, near
        ''' 90 the bottom edge, near 180 the upper-right and near 270 the upper-left, with partial
        ''' offsets along an edge in between. For example, angle 45 on an envelope spanning X 0 to
        ''' 60 gives X 10 (XMin + Width/6) at YMin. Any angle outside every bin falls back to the
        ''' lower-left corner.
        ''' </summary>
        Private Function CorrectTextPosition(dblAngle As Double, objEnvelope As IEnvelope) As IPoint
            Dim dblX As Double = 0
            Dim dblY As Double = 0
            With objEnvelope
                If dblAngle >= 0 And dblAngle <= 11.25 Then
                    dblX = .XMin
                    dblY = .YMin
                ElseIf dblAngle > 11.25 And dblAngle <= 33.75 Then
                    dblX = .XMin + .Width / 20
                    dblY = .YMin
                ElseIf dblAngle > 33.75 And dblAngle <= 56.25 Then
                    dblX = .XMin + .Width / 6
                    dblY = .YMin
                ElseIf dblAngle > 56.25 And dblAngle <= 78.75 Then
                    dblX = .XMin + .Width / 2
                    dblY = .YMin
                ElseIf dblAngle > 78.75 And dblAngle <= 90 Then
                    dblX = .XMin + .Width / 2
                    dblY = .YMin
                ElseIf dblAngle > 90 And dblAngle <= 101.25 Then
                    dblX = .XMax
                    dblY = .YMin
                ElseIf dblAngle > 101.25 And dblAngle <= 123.75 Then
                    dblX = .XMax
                    dblY = .YMin + .Height / 20
                ElseIf dblAngle > 123.75 And dblAngle <= 146.25 Then
                    dblX = .XMax
                    dblY = .YMin + .Height / 6
                ElseIf dblAngle > 146.25 And dblAngle <= 168.75 Then
                    dblX = .XMax
                    dblY = .YMin + .Height / 5
                ElseIf dblAngle > 168.75 And dblAngle < 180 Then
                    dblX = .XMax
                    dblY = .YMin + .Height / 2
                ElseIf dblAngle >= 180 And dblAngle <= 191.25 Then
                    dblX = .XMax
                    dblY = .YMax
                ElseIf dblAngle > 191.25 And dblAngle <= 213.75 Then
                    dblX = .XMax - .Width / 20
                    dblY = .YMax
                ElseIf dblAngle > 213.75 And dblAngle <= 236.25 Then
                    dblX = .XMax - .Width / 6
                    dblY = .YMax
                ElseIf dblAngle > 236.25 And dblAngle <= 258.75 Then
                    dblX = .XMax - .Width / 5
                    dblY = .YMax
                ElseIf dblAngle > 258.75 And dblAngle < 270 Then
                    dblX = .XMax - .Width / 2
                    dblY = .YMax
                ElseIf dblAngle >= 270 And dblAngle <= 281.25 Then
                    dblX = .XMin
                    dblY = .YMax
                ElseIf dblAngle > 281.25 And dblAngle <= 303.75 Then
                    dblX = .XMin
                    dblY = .YMax - .Height / 20
                ElseIf dblAngle > 303.75 And dblAngle <= 326.25 Then
                    dblX = .XMin
                    dblY = .YMax - .Height / 6
                ElseIf dblAngle > 326.25 And dblAngle <= 348.75 Then
                    dblX = .XMin
                    dblY = .YMax - .Height / 2.5
                ElseIf dblAngle > 348.75 And dblAngle < 360 Then
                    dblX = .XMin
                    dblY = .YMin + .Height / 3
                ElseIf dblAngle = 360 Then
                    dblX = .XMin
                    dblY = .YMin
                ElseIf dblAngle = -360 Then
                    dblX = .XMin
                    dblY = .YMin
                Else
                    dblX = .XMin
                    dblY = .YMin
                End If
            End With
            Dim objPoint As IPoint = New PointClass
            objPoint.X = dblX
            objPoint.Y = dblY

            Return objPoint
        End Function

        ''' <summary>
        ''' Chooses a symbol by element type: fill symbols for circles, rectangles, ellipses and
        ''' polygons, and line or marker symbols for those elements. Picture elements have no
        ''' symbol; their image is written into the project's symbols folder and emitted as an image
        ''' reference. A linked file that exists is copied only when it is a web image type.
        ''' Otherwise the picture is saved as PNG from its bitmap handle. Other elements reach
        ''' GetGraphicElements with an empty path.
        ''' </summary>
        Private Function CheckGraphicElement(objElement As IElement) As List(Of XElement)

            Dim objRecord As MVRecord = Nothing
            objRecord = New MVRecord(String.Empty, objElement.Geometry)
            Dim objSymbol As ISymbol = Nothing
            Dim strImagePath As String = String.Empty
            ' Checks the geometry of all other elements. Creates SVG code from their symbols.
            If TypeOf objElement Is ICircleElement Or
               TypeOf objElement Is IRectangleElement Or
               TypeOf objElement Is IEllipseElement Then
                objSymbol = TryCast(CType(objElement, IFillShapeElement).Symbol, ISymbol)
            ElseIf TypeOf objElement Is IPolygonElement Then
                objSymbol = TryCast(CType(objElement, IFillShapeElement).Symbol, ISymbol)
            ElseIf TypeOf objElement Is ILineElement Then
                objSymbol = CType(CType(objElement, ILineElement).Symbol, ISymbol)
            ElseIf TypeOf objElement Is IMarkerElement Then
                objSymbol = CType(CType(objElement, IMarkerElement).Symbol, ISymbol)
            ElseIf TypeOf objElement Is IPictureElement Then
                ' The name is "i" plus the 12-hour clock hour, minutes, seconds and hundredths;
                ' for example, 15:22:41.07 gives i03224107.
                Dim strImageName As String = String.Format("i{0:hhmmssff}", Date.Now)
                Dim strImagePathSymbol As String =
                        IOHelpers.CreateUniqueFileName(
                            ExportFactory.GetProjectPath(ExportPathEnum.ExportPathSymbols),
                            strImageName, New String() {"gif", "jpg", "png"})
                Dim objPictureElement As IPictureElement3 = CType(objElement, IPictureElement3)
                Dim strElementName As String = GetImagePath(objElement)
                If Not objPictureElement.SavePictureInDocument And IO.File.Exists(strElementName) Then
                    If GeneralHelpers.IsHtmlImage(strElementName) Then
                        strImagePath = strImagePathSymbol & IO.Path.GetExtension(strElementName).ToLower
                        IO.File.Copy(strElementName, strImagePath)
                    End If
                Else
                    Try
                        ' Any failure while reading or saving the bitmap is caught and leaves
                        ' strImagePath empty.
                        Using bitMap As Bitmap = Bitmap.FromHbitmap(New IntPtr(objPictureElement.Handle))
                            strImagePath = strImagePathSymbol & ".png"
                            bitMap.Save(strImagePath)
                        End Using
                    Catch
                    End Try
                End If
            End If

            If objRecord IsNot Nothing Then
                objRecord.WindowToMapSizeRatio = _objMVProject.GetWindowToMapSizeRatio()
                objRecord.ReferenceScaleRatio = ReferenceScaleRatio
                If Not (objSymbol Is Nothing) Then
                    Return objRecord.GetGraphicElements(objSymbol, objElement)
                Else
                    Return objRecord.GetGraphicElements(strImagePath)
                End If
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Linked pictures report their file path. Other elements fall back to the element name,
        ''' which the caller then tests as a file path.
        ''' </summary>
        Private Function GetImagePath(objElement As IElement) As String
            Dim objPictElement As IPictureElement4 = TryCast(objElement, IPictureElement4)
            If Not (objPictElement Is Nothing) Then
                Return objPictElement.Path
            Else
                Return CType(objElement, IElementProperties).Name
            End If
        End Function

        ''' <summary>
        ''' The background is emitted before the text, so the text paints on top in SVG document
        ''' order. The background call also supplies the reference point the text uses.
        ''' </summary>
        Private Function CheckTextElement(objElement As IElement) As List(Of XElement)
            ' SVG code for the text element itself.
            Dim svgTextElement As New List(Of XElement)

            Dim objRefPoint As IPoint = Nothing
            svgTextElement.AddRange(GetTextBackground(objElement, objRefPoint))
            svgTextElement.AddRange(GetTextElementAsSvg(objElement, objRefPoint))
            Return svgTextElement
        End Function

        ''' <summary>
        ''' Applies the layer's symbol substitution, if any. Colour substitution sets the mass
        ''' colour on the element's symbol. Individual-subordinate substitution takes the symbol
        ''' from the substitute collection by the element's SymbolID. Individual-dominant
        ''' substitution does the same only when the element has no overridden properties. Without
        ''' substitution the element's symbol is returned as is.
        ''' </summary>
        Private Function CheckForSubstitutedSymbols(objTextElement As ITextElement) As ITextSymbol
            Dim objTextSymbol As ITextSymbol = objTextElement.Symbol
            Dim objSymbolSubstitution As ISymbolSubstitution =
                    TryCast(Layer, ISymbolSubstitution)

            If objSymbolSubstitution IsNot Nothing Then
                If objSymbolSubstitution.SubstituteType =
                   esriSymbolSubstituteType.esriSymbolSubstituteColor Then
                    objTextSymbol.Color = objSymbolSubstitution.MassColor
                End If
                If objSymbolSubstitution.SubstituteType =
                   esriSymbolSubstituteType.esriSymbolSubstituteIndividualSubordinate Then
                    ' This case casts without a type test, so the element must implement
                    ' ISymbolCollectionElement.
                    Dim intSymbolId As Integer = CType(objTextElement, ISymbolCollectionElement).SymbolID
                    objTextSymbol =
                        CType(CType(objSymbolSubstitution.SubstituteSymbolCollection,
                                    ISymbolCollection).Symbol(intSymbolId),
                              ITextSymbol)
                    ' The element's text is copied onto the substitute symbol so the emitted text
                    ' matches the element.
                    objTextSymbol.Text = objTextElement.Text
                End If
                If objSymbolSubstitution.SubstituteType =
                   esriSymbolSubstituteType.esriSymbolSubstituteIndividualDominant Then
                    Dim objSymbolCollectionElement As ISymbolCollectionElement =
                            TryCast(objTextElement, ISymbolCollectionElement)

                    If objSymbolCollectionElement IsNot Nothing Then
                        If objSymbolCollectionElement.OverriddenProperties = 0 Then
                            Dim intSymbolId As Integer = CType(objTextElement, ISymbolCollectionElement).SymbolID
                            objTextSymbol =
                                CType(CType(objSymbolSubstitution.SubstituteSymbolCollection,
                                            ISymbolCollection).Symbol(intSymbolId),
                                      ITextSymbol)
                            objTextSymbol.Text = objTextElement.Text
                        End If
                    End If
                End If
            End If
            Return objTextSymbol
        End Function

        ''' <summary>
        ''' Emits the text record. It is anchored at the marker reference point when there is one,
        ''' as a label-symbol shape, and otherwise at GetTextCoordinates. Blank text, a missing
        ''' symbol or an empty anchor give an empty list.
        ''' </summary>
        Private Function GetTextElementAsSvg(objElement As IElement, objRefPoint As IPoint) As List(Of XElement)
            Dim objTextElement As ITextElement = TryCast(objElement, ITextElement)
            If objTextElement Is Nothing Then Return New List(Of XElement)
            If Not (String.IsNullOrEmpty(objTextElement.Text.Trim)) Then
                Dim objTextSymbol As ITextSymbol = objTextElement.Symbol
                If objTextSymbol IsNot Nothing Then
                    Dim objRecord As MVRecord = Nothing
                    If objRefPoint IsNot Nothing Then
                        objRecord = New MVRecord(String.Empty, objRefPoint)
                        objRecord.GraphicShapeType = GraphicShapeEnum.GraphicShapeLabelSymbol
                    Else
                        Dim objPoint As IGeometry = GetTextCoordinates(objTextElement)
                        If objPoint IsNot Nothing Then
                            objRecord = New MVRecord(String.Empty, objPoint)
                        End If
                    End If
                    If objRecord IsNot Nothing Then
                        objRecord.WindowToMapSizeRatio = _objMVProject.GetWindowToMapSizeRatio()
                        objRecord.ReferenceScaleRatio = ReferenceScaleRatio
                        objRecord.RotationAngle = GetTextAngle(objTextSymbol, objElement.Geometry)
                        ' The rotation was already computed from the original symbol, so
                        ' substitution changes only how the text is drawn, not its angle.
                        objTextSymbol = CheckForSubstitutedSymbols(objTextElement)
                        Return objRecord.GetGraphicElements(objTextSymbol, objElement)
                    End If
                End If
            End If
            Return New List(Of XElement)
        End Function

    End Class
End Namespace

Imports System.Windows.Forms
Imports System.Drawing
Imports System.Text
Imports System.Collections.Generic
Imports System.Xml.Linq
Imports System.Linq
Imports System.IO

Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports <xmlns="http://www.w3.org/2000/svg">
Imports <xmlns:xlink="http://www.w3.org/1999/xlink">

Namespace Coretools

'''<summary>
''' Represents an Mappetizer record.
'''</summary>
Friend Class MVRecord
    ''' <summary>
    ''' These defaults stay in force only when no project is available; otherwise the constructor
    ''' overwrites all four. A constructor may assign ReadOnly fields, which is what makes that
    ''' possible.
    ''' </summary>
    Private ReadOnly _dblLeftOffset As Double = 0
    Private ReadOnly _dblTopOffset As Double = 0
    ''' <summary>
    ''' Multiplies lengths taken straight from the geometry, such as envelope width and height and
    ''' arc radii. Point positions go through the MVParser shift calls instead.
    ''' </summary>
    Private ReadOnly _dblNormalizeFactor As Double = 1
    ''' <summary>
    ''' Passed to every MVParser shift call and to RoundPreventZero when stroke widths are computed.
    ''' </summary>
    Private ReadOnly _intPrecision As Integer = 3

    ''' <summary>
    ''' The project is read once here, so each record keeps the offsets, precision and normalize
    ''' factor that were current when it was created. Clone builds its copy through this
    ''' constructor, so the copy reads them again rather than copying them. WindowToMapSizeRatio and
    ''' ReferenceScaleRatio stay 0 until a caller sets them, which makes GetCorrectionFactor return
    ''' 0.
    ''' </summary>
    <Logging.Logging()> _
    Friend Sub New(ByVal ID As String, ByVal inGeometry As ESRI.ArcGIS.Geometry.IGeometry)
        RotationAngle = 0
        _strID = ID
        ' GetSVGCode calls Trim on MaptipText, so it must not be Nothing; starting with an empty
        ' string keeps that call valid.
        MaptipText = String.Empty
        Opacity = 1
        _objGeometry = inGeometry

        Logging.TraceFunctions.TraceInformation("ID: " & ID)
        Dim inProject As MVProject = Management.ProjectFactory.GetProject
        ' With no project the field initialisers remain: offsets 0, normalize factor 1, precision
        ' 3.
        If inProject IsNot Nothing Then
            _intPrecision = inProject.Precision
            _dblNormalizeFactor = inProject.NormalizeFactor
            _dblLeftOffset = inProject.MapOffset.Width
            _dblTopOffset = inProject.MapOffset.Height
        Else
            Logging.TraceFunctions.TraceInformation("Project is nothing")
        End If
    End Sub


    ''' <summary>
    ''' Holds one value per chart segment. The chart builders index ChartValues and
    ''' LegendEntry.SubEntries with the same position, so both lists must be at least as long as
    ''' this one. NaN entries produce no slice in pies and no segment in stacked charts.
    ''' </summary>
    Friend Property ChartNormalizeValues() As List(Of Double)
        Get
            Return _ChartNormalizeValues
        End Get
        Set(ByVal value As List(Of Double))
            _ChartNormalizeValues = value
        End Set
    End Property
    Private _ChartNormalizeValues As System.Collections.Generic.List(Of Double)
    ''' <summary>
    ''' Display text for each chart segment, shown through parent.mv_mapTipShow when the record
    ''' itself has no maptip.
    ''' </summary>
    Friend Property ChartValues() As System.Collections.Generic.List(Of String)
        Get
            Return _ChartValues
        End Get
        Set(ByVal value As System.Collections.Generic.List(Of String))
            _ChartValues = value
        End Set
    End Property
    Private _ChartValues As System.Collections.Generic.List(Of String)
    ''' <summary>
    ''' Selects the proportional sizing rule in GetPointElement, GetUseElements and GetCodeStyles.
    ''' Other values leave sizes derived from the legend entry and the correction factor.
    ''' </summary>
    Friend Property GraphicShapeType() As GraphicShapeEnum
        Get
            Return _GraphicShapeType
        End Get
        Set(ByVal value As GraphicShapeEnum)
            _GraphicShapeType = value
        End Set
    End Property
    Private _GraphicShapeType As GraphicShapeEnum
    ''' <summary>
    ''' GetHyperlinkElement reads this as a mail address, a "js:" call or a window target. When it
    ''' is not empty, the whole graphic is wrapped in an SVG anchor.
    ''' </summary>
    Friend Property HyperlinkText() As String
        Get
            Return _HyperlinkText
        End Get
        Set(ByVal value As String)
            _HyperlinkText = value
        End Set
    End Property
    Private _HyperlinkText As String
    ''' <summary>
    ''' Written as the SVG id of the output and used to derive related ids. GetChartRecord appends
    ''' "ch", and multiline paths replace "rec" with "path".
    ''' </summary>
    Friend ReadOnly Property ID() As String
        Get
            Return _strID
        End Get
    End Property
    Private _strID As String = String.Empty
    ''' <summary>
    ''' GetSVGCode returns an empty list while this is Nothing. Almost every builder reads the
    ''' entry's shape type, symbol style, symbol or sub-entries.
    ''' </summary>
    Friend Property LegendEntry() As Legend.MVLegendEntry
        Get
            Return _LegendEntry
        End Get
        Set(ByVal value As Legend.MVLegendEntry)
            _LegendEntry = value
        End Set
    End Property
    Private _LegendEntry As Legend.MVLegendEntry
    ''' <summary>
    ''' When this is False and MaptipText and HyperlinkText are both empty, GetCodeStyles may add
    ''' pointer-events:none.
    ''' </summary>
    Friend Property HasTable() As Boolean
        Get
            Return _HasTable
        End Get
        Set(ByVal Value As Boolean)
            _HasTable = Value
        End Set
    End Property
    Private _HasTable As Boolean
    ''' <summary>
    ''' GetCodeStyles writes values below 1 as fill-opacity, stroke-opacity or opacity; 1 and above
    ''' add nothing.
    ''' </summary>
    Friend Property Opacity() As Double
        Get
            Return _Opacity
        End Get
        Set(ByVal Value As Double)
            _Opacity = Value
        End Set
    End Property
    Private _Opacity As Double
    ''' <summary>
    ''' Input for proportional symbols. Markers read it as an area or a radius; distance and width
    ''' symbols base their stroke width on it.
    ''' </summary>
    Friend Property ProportionalValue() As Double
        Get
            Return _ProportionalValue
        End Get
        Set(ByVal value As Double)
            _ProportionalValue = value
        End Set
    End Property
    Private _ProportionalValue As Double
    ''' <summary>
    ''' Multiplied by WindowToMapSizeRatio in GetCorrectionFactor, which scales marker sizes, bar
    ''' widths, font sizes and stroke widths.
    ''' </summary>
    Friend Property ReferenceScaleRatio() As Double
        Get
            Return _ReferenceScaleRatio
        End Get
        Set(ByVal value As Double)
            _ReferenceScaleRatio = value
        End Set
    End Property
    Private _ReferenceScaleRatio As Double
    ''' <summary>
    ''' OrElse skips IsEmpty when the geometry is Nothing, and the envelope is read only for a
    ''' non-empty geometry. A non-empty geometry whose envelope is empty is still reported as
    ''' invalid.
    ''' </summary>
    Friend ReadOnly Property GeometryIsValid() As Boolean
        Get
            If _objGeometry Is Nothing OrElse _objGeometry.IsEmpty Then
                Return False
            ElseIf _objGeometry.Envelope.IsEmpty Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property
    ''' <summary>
    ''' Set by the constructor and replaced only by SimplifyGeometry. The chart builders cast it
    ''' directly to IPoint, so a chart record must hold a point.
    ''' </summary>
    Private _objGeometry As ESRI.ArcGIS.Geometry.IGeometry
    ''' <summary>
    ''' Angle in degrees. Markers and labels write it negated into SVG rotate transforms, and
    ''' IsAngleHorizontal treats 0, 360 and -360 as unrotated.
    ''' </summary>
    Friend Property RotationAngle() As Double
        Get
            Return _RotationAngle
        End Get
        Set(ByVal value As Double)
            _RotationAngle = value
        End Set
    End Property
    Private _RotationAngle As Double
    ''' <summary>
    ''' A non-empty value makes GetSVGCode add an onmouseover to the whole graphic. It also
    ''' suppresses the per-segment handlers inside charts, which are attached only when this is
    ''' empty.
    ''' </summary>
    Friend Property MaptipText() As String
        Get
            Return _MaptipText
        End Get
        Set(ByVal Value As String)
            _MaptipText = Value
        End Set
    End Property
    Private _MaptipText As String
    ''' <summary>
    ''' Passed as the third argument of parent.mv_chartRecOver on each chart group.
    ''' </summary>
    Friend Property ChartsScaleFactor() As Integer
        Get
            Return _ChartsScaleFactor
        End Get
        Set(ByVal value As Integer)
            _ChartsScaleFactor = value
        End Set
    End Property
    Private _ChartsScaleFactor As Integer
    ''' <summary>
    ''' When set, GetBarChartElement moves the chart origin by half the span of the bars, so the
    ''' bars are centred on the point instead of starting at it.
    ''' </summary>
    Friend Property UseChartOverposter() As Boolean
        Get
            Return _UseChartOverposter
        End Get
        Set(ByVal value As Boolean)
            _UseChartOverposter = value
        End Set
    End Property
    Private _UseChartOverposter As Boolean

    Friend Property UseTransparency() As Boolean
        Get
            Return _UseTransparency
        End Get
        Set(ByVal value As Boolean)
            _UseTransparency = value
        End Set
    End Property
    Private _UseTransparency As Boolean

    ''' <summary>
    ''' Ratio from map units to window size. It feeds GetCorrectionFactor and is also used directly
    ''' for pattern stroke widths and for the offset of use markers.
    ''' </summary>
    Friend Property WindowToMapSizeRatio() As Double
        Get
            Return _WindowToMapSizeRatio
        End Get
        Set(ByVal value As Double)
            _WindowToMapSizeRatio = value
        End Set
    End Property

    Private _WindowToMapSizeRatio As Double

    ''' <summary>
    ''' Keeps this record's ID and replaces only the geometry.
    ''' </summary>
    Friend Function Clone(ByVal inGeometry As ESRI.ArcGIS.Geometry.IGeometry) As MVRecord
        Return Me.Clone(Me._strID, inGeometry)
    End Function
    ''' <summary>
    ''' Reference-typed values, the two chart lists and the legend entry, are assigned rather than
    ''' duplicated, so the copy shares them with this record. Offsets, precision and normalize
    ''' factor are not copied; the constructor reads them again from the current project.
    ''' </summary>
    Friend Function Clone(ByVal ID As String, ByVal inGeometry As ESRI.ArcGIS.Geometry.IGeometry) As MVRecord
        Dim newRecord As New MVRecord(ID, inGeometry) With {.ChartNormalizeValues = Me.ChartNormalizeValues, _
                                                            .ChartValues = Me.ChartValues, _
                                                            .GraphicShapeType = Me.GraphicShapeType, _
                                                            .HasTable = Me.HasTable, _
                                                            .HyperlinkText = Me.HyperlinkText, _
                                                            .LegendEntry = Me.LegendEntry, _
                                                            .Opacity = Me.Opacity, _
                                                            .ProportionalValue = Me.ProportionalValue, _
                                                            .ReferenceScaleRatio = Me.ReferenceScaleRatio, _
                                                            .RotationAngle = Me.RotationAngle, _
                                                            .MaptipText = Me.MaptipText, _
                                                            .UseChartOverposter = Me.UseChartOverposter, _
                                                            .ChartsScaleFactor = Me.ChartsScaleFactor, _
                                                            .UseTransparency = Me.UseTransparency, _
                                                            .WindowToMapSizeRatio = Me.WindowToMapSizeRatio}
        Return newRecord
    End Function
    Friend Function GetChartRecord(ByVal objLegendEntry As Legend.MVLegendEntry, ByVal strMaptipText As String) As MVRecord
        ' The helper reduces the geometry to a single point. When it yields Nothing, no chart
        ' record can be built and Nothing is returned.
        Dim objPointFeature As ESRI.ArcGIS.Geometry.IPoint = Helpers.AOHelpers.GetPointFromGeometry(Me._objGeometry)
        If objPointFeature IsNot Nothing Then
            Dim newChartRecord As MVRecord = Nothing
            ' An empty ID stays empty, so the chart gets no id. Otherwise "ch" is appended, for
            ' example "rec7" becomes "rec7ch", which keeps the chart's id apart from the
            ' feature's.
            If String.IsNullOrEmpty(Me._strID) Then
                newChartRecord = Me.Clone(String.Empty, objPointFeature)
            Else
                newChartRecord = Me.Clone(Me._strID & "ch", objPointFeature)
            End If
            newChartRecord.LegendEntry = objLegendEntry
            newChartRecord.MaptipText = strMaptipText
            Return newChartRecord
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' The raster is rendered as a single image element placed by this record's envelope; the list
    ''' therefore holds one element.
    ''' </summary>
    Friend Function GetGraphicElements(ByVal rasterPath As String) As List(Of XElement)
        Dim lstGraphicElements As List(Of XElement) = New List(Of XElement)
        lstGraphicElements.Add(Me.GetImageElement(rasterPath).CleanUpNS)
        Return lstGraphicElements
    End Function
    ''' <summary>
    ''' GetSVGCodeFromGraphics renders a point clone that carries the given legend entry, so this
    ''' record's own LegendEntry stays unchanged.
    ''' </summary>
    Friend Function GetGraphicElements(ByVal inLegendEntry As albefen.Mappetizer4ArcGIS.Core.Legend.MVLegendEntry) As List(Of XElement)
        Return GetSVGCodeFromGraphics(inLegendEntry)
    End Function
    Friend Function GetGraphicElements(ByVal geometrySymbol As ISymbol, ByVal objElement As IElement) As List(Of XElement)
        ' A legend entry is built from the given symbol and replaces this record's LegendEntry, so
        ' later calls on this record use it too. Setting StyleInCode makes GetCodeStyles copy the
        ' symbol's styles onto the element as attributes.
        Dim objLegendEntry As New albefen.Mappetizer4ArcGIS.Core.Legend.MVLegendEntry(Nothing, LegendEntryTypeEnum.LegEntryTypeNone, ReferenceScaleRatio)
        objLegendEntry.Initialize(geometrySymbol)
        objLegendEntry.StyleInCode = True
        Me.LegendEntry = objLegendEntry

        ' Passing the element lets GetSVGCode emit native rect, circle or ellipse shapes instead
        ' of a generic path.
        Return GetSVGCode(String.Empty, objElement)
    End Function
    Friend Function GetSVGCode() As List(Of XElement)
        Return GetSVGCode(String.Empty, Nothing)
    End Function
    ''' <summary>
    ''' When tileNumbers is not empty, it is written onto the graphic as an mvns:recIds attribute.
    ''' </summary>
    Friend Function GetSVGCode(ByVal tileNumbers As String) As List(Of XElement)
        Return Me.GetSVGCode(tileNumbers, Nothing)
    End Function
    ''' <summary>
    ''' Builds the record's single output element in stages. Styles are collected first, then a
    ''' basic shape is chosen: a native shape for graphic elements, otherwise one chosen by geometry
    ''' type. Tile ids and styles are added as attributes, and the result may be wrapped in a
    ''' hyperlink anchor. The returned list holds at most one element.
    ''' </summary>
    Private Function GetSVGCode(ByVal tileNumbers As String, ByVal graphicElement As IElement) As List(Of XElement)
        Dim lstElements As List(Of XElement) = New List(Of XElement)
        ' Without a geometry or a legend entry nothing can be drawn, so an empty list is returned
        ' rather than Nothing.
        If _objGeometry Is Nothing Then Return lstElements
        If Me.LegendEntry Is Nothing Then Return lstElements

        ' UpdateImageUsage is called on the legend entry before any styles or shapes are built.
        Me.LegendEntry.UpdateImageUsage()

        Dim hyperLinkElement As XElement = Me.GetHyperlinkElement()
        Dim lstCodeStyles As Dictionary(Of String, String) = Me.GetCodeStyles()

        ' Chart records are excluded because each chart group already carries its own
        ' mv_chartRecOver handler. A maptip made only of spaces adds nothing, since it is trimmed
        ' before the test.
        If Not String.IsNullOrEmpty(MaptipText.Trim) And Me.LegendEntry.ShapeType <> ShapeTypeEnum.ShapeTypeChart Then
            ' focusHighlight is added only when missing. onmouseover, by contrast, goes in through
            ' Dictionary.Add, which throws if the style list already holds that key.
            If lstCodeStyles.ContainsKey("focusHighlight") = False Then
                lstCodeStyles.Add("focusHighlight", "none")
            End If
            ' Apostrophes are dropped before escaping, so "Bob's" is shown as "Bobs".
            ' JsStringContent then escapes the remaining characters that could end the quoted
            ' literal.
            lstCodeStyles.Add("onmouseover", "parent.mv_mapTipOver(evt,'" & JsStringContent(MaptipText.Replace("'", String.Empty)) & "');")
        End If

        Dim basicGraphic As XElement = Nothing
        If Not graphicElement Is Nothing Then
            ' Only rectangle, circle and ellipse elements get dedicated shapes. Circle and ellipse
            ' return Nothing for arcs that are not closed; then the check below falls back to the
            ' geometry-based shape.
            If TypeOf graphicElement Is IRectangleElement Then
                basicGraphic = GetRectangleElement()
            ElseIf TypeOf graphicElement Is ICircleElement Then
                basicGraphic = GetCircleElement()
            ElseIf TypeOf graphicElement Is IEllipseElement Then
                basicGraphic = GetEllipseElement()
            End If
        End If

        If basicGraphic Is Nothing Then
            basicGraphic = Me.GetGeometryElementAsSvg()
        End If
        If Not String.IsNullOrEmpty(tileNumbers) Then
            'cherry picking
            Dim mvns As System.Xml.Linq.XNamespace = Management.ProjectFactory.ProjectNamespace
            ' Declaring the mvns prefix on the element lets the recIds attribute in that namespace
            ' be written with this prefix.
            basicGraphic.Add(New XAttribute(XNamespace.Xmlns + "mvns", mvns.NamespaceName))
            basicGraphic.Add(New XAttribute(mvns + "recIds", tileNumbers))
        End If
        ' A style is written only when the element has no attribute of that name yet. Attributes
        ' set by the shape builders, such as class, transform, id or stroke-width, therefore win
        ' over code styles.
        For Each keyPair As KeyValuePair(Of String, String) In lstCodeStyles
            Dim styleAttribute As New XAttribute(XName.Get(keyPair.Key), keyPair.Value)
            If basicGraphic.Attribute(XName.Get(keyPair.Key)) Is Nothing Then
                basicGraphic.Add(styleAttribute)
            End If
        Next

        ' The anchor becomes the outer element, with the graphic as its only child.
        If hyperLinkElement IsNot Nothing Then
            hyperLinkElement.Add(basicGraphic.CleanUpNS)
            lstElements.Add(hyperLinkElement.CleanUpNS)
        Else
            lstElements.Add(basicGraphic.CleanUpNS)
        End If
        Return lstElements
    End Function
    ''' <summary>
    ''' Draws a bar chart as a group translated to the point, with one rect per value. Widths and
    ''' spacing come from the symbol scaled by GetCorrectionFactor. Bar lengths are value * marker
    ''' size / MaxValue * correction factor.
    ''' </summary>
    Private Function GetBarChartElement(ByVal strChartID As String) As XElement
        Dim startY As Double = 0
        Dim startX As Double = 0

        Dim chartSymbol As IBarChartSymbol = CType(Me.LegendEntry.Symbol, IBarChartSymbol)
        Dim barSymbol As IChartSymbol = CType(chartSymbol, IChartSymbol)
        Dim markerSymbol As IMarkerSymbol = CType(barSymbol, IMarkerSymbol)

        Dim barWidth As Double = chartSymbol.Width * Me.GetCorrectionFactor
        Dim barSpacing As Double = chartSymbol.Spacing * Me.GetCorrectionFactor
        ' The extremes start at the opposite ends so the first valid value sets both. When
        ' MaxValue is 0, the bar length keeps its previous value, which is 0 at first.
        Dim minValue As Double = Double.MaxValue
        Dim maxValue As Double = Double.MinValue
        Dim valueMarkerSizeFactor As Double = 0
        For Each dblChartValue As Double In Me.ChartNormalizeValues
            If Double.IsNaN(dblChartValue) = False Then
                If barSymbol.MaxValue <> 0 Then
                    valueMarkerSizeFactor = dblChartValue * markerSymbol.Size / barSymbol.MaxValue * Me.GetCorrectionFactor
                End If
                minValue = Math.Min(minValue, valueMarkerSizeFactor)
                maxValue = Math.Max(maxValue, valueMarkerSizeFactor)
            End If
        Next

        ' valueHalf is half of the span the bars cover. All positive gives max/2, all negative
        ' gives min/2, and mixed signs give the midpoint. For example, lengths 5 and 10 give 5,
        ' and lengths -4 and 10 give 3.
        Dim valueHalf As Double = 0
        If minValue > 0 Then
            valueHalf = maxValue / 2
        ElseIf maxValue < 0 Then
            valueHalf = minValue / 2
        Else
            valueHalf = (minValue + maxValue) / 2
        End If

        ' The geometry must be a point. GetChartRecord and GetSVGCodeFromGraphics supply one by
        ' cloning with a point geometry.
        Dim chartPoint As IPoint = DirectCast(Me._objGeometry, IPoint)
        Dim pointX As Double = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, chartPoint.X)
        Dim pointY As Double = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, chartPoint.Y)
        ' The bar row is centred on the point along the row direction. With 3 bars of width 4 and
        ' spacing 2, the start moves by (4+2)*3/2 = 9. With the overposter, vertical bars move
        ' down by valueHalf and horizontal bars move left by it.
        If chartSymbol.VerticalBars = True Then
            pointX = pointX - ((barWidth + barSpacing) * Me.ChartNormalizeValues.Count / 2)
            If UseChartOverposter Then
                pointY = pointY + valueHalf
            End If
        Else
            pointY = pointY - ((barWidth + barSpacing) * Me.ChartNormalizeValues.Count / 2)
            If UseChartOverposter Then
                pointX = pointX - valueHalf
            End If
        End If
        Dim translateString As String = "translate(" & pointX.ToXmlString() & "," & pointY.ToXmlString() & ") scale(1)"

        'create SVG code
        Dim mouseOver As String = "parent.mv_chartRecOver(evt,'" & JsStringContent(Me.MaptipText) & "'," & Me.ChartsScaleFactor & ");"
        ' The group's handler reports the whole record to parent.mv_chartRecOver; the bars below
        ' may add their own handlers.
        Dim lElement As XElement = <g onmouseover=<%= mouseOver %> transform=<%= translateString %>/>
        If Not String.IsNullOrEmpty(strChartID) Then
            lElement.Add(New XAttribute("id", strChartID))
        End If

        ' i indexes SubEntries and ChartValues in step with ChartNormalizeValues, so those lists
        ' must not be shorter.
        Dim i As Integer = 0
        For Each dblChartValue As Double In Me.ChartNormalizeValues
            Dim objLegendEntry As Legend.MVLegendEntry = Me.LegendEntry.SubEntries.Item(i)
            mouseOver = "parent.mv_mapTipShow(evt,'" & JsStringContent(Me.ChartValues.Item(i)) & "');"
            If barSymbol.MaxValue <> 0 Then
                valueMarkerSizeFactor = dblChartValue * markerSymbol.Size / barSymbol.MaxValue * Me.GetCorrectionFactor
            End If
            If objLegendEntry IsNot Nothing Then
                Dim widthOR As Double = 0
                Dim heightOR As Double = 0
                Dim groupTransformationString As String = String.Empty
                ' SVG rects cannot have negative sizes, so the sign becomes a flip. Positive
                ' vertical bars get scale(1,-1) and grow upward from the baseline at y 0; negative
                ' ones use their absolute length and grow downward. Negative horizontal bars are
                ' mirrored with scale(-1,1) so they grow left.
                If chartSymbol.VerticalBars = True Then
                    widthOR = barWidth
                    heightOR = valueMarkerSizeFactor
                    If heightOR > 0 Then
                        groupTransformationString = "scale(1,-1)"
                    Else
                        heightOR = Math.Abs(heightOR)
                    End If
                Else
                    widthOR = valueMarkerSizeFactor
                    heightOR = barWidth
                    If widthOR < 0 Then
                        groupTransformationString = "scale(-1,1)"
                        widthOR = Math.Abs(widthOR)
                    End If
                End If

                Dim rElement As XElement = <rect class=<%= objLegendEntry.ClassIDForMap & "MAP" %> x=<%= startX.ToXmlString() %> y=<%= startY.ToXmlString() %> width=<%= widthOR.ToXmlString() %> height=<%= heightOR.ToXmlString() %> focushighlight="none"/>
                ' Per-bar tooltips are attached only when the record has no maptip of its own.
                If String.IsNullOrEmpty(Me.MaptipText) Then
                    rElement.Add(New XAttribute("onmouseover", mouseOver))
                End If
                If String.IsNullOrEmpty(groupTransformationString) = False Then
                    rElement.Add(New XAttribute("transform", groupTransformationString))
                End If

                lElement.Add(rElement.CleanUpNS)
            End If
            ' The position advances even for values without a legend entry, so each bar keeps its
            ' slot in the row.
            If chartSymbol.VerticalBars = True Then
                startX = startX + barSpacing + barWidth
            Else
                startY = startY + barSpacing + barWidth
            End If
            i = i + 1
        Next
        Return lElement
    End Function
    ''' <summary>
    ''' Draws a pie as path wedges from the centre, each closed by an SVG arc. Only non-NaN values
    ''' that are not negative take part, and their sum is the total against which each wedge's angle
    ''' is computed.
    ''' </summary>
    Private Function GetPieChartElement(ByVal strChartID As String) As XElement
        Dim totalChartValue As Double = 0
        For Each dblChartValue As Double In Me.ChartNormalizeValues
            If Double.IsNaN(dblChartValue) = False AndAlso dblChartValue >= 0 Then
                totalChartValue += dblChartValue
            End If
        Next

        Dim chartPoint As IPoint = DirectCast(Me._objGeometry, IPoint)
        Dim pointX As Double = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, chartPoint.X)
        Dim pointY As Double = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, chartPoint.Y)
        'create SVG code
        Dim translateString As String = "translate(" & pointX.ToXmlString() & "," & pointY.ToXmlString() & ")  scale(1)"
        Dim mouseOver As String = "parent.mv_chartRecOver(evt,'" & JsStringContent(Me.MaptipText) & "'," & Me.ChartsScaleFactor & ");"
        Dim lElement As XElement = <g onmouseover=<%= mouseOver %> transform=<%= translateString %>/>
        If Not String.IsNullOrEmpty(strChartID) Then
            lElement.Add(New XAttribute("id", strChartID))
        End If

        Dim pieChartSymbol As IPieChartSymbol = CType(Me.LegendEntry.Symbol, IPieChartSymbol)
        Dim pieSymbol As IChartSymbol = CType(pieChartSymbol, IChartSymbol)
        Dim markerSymbol As IMarkerSymbol = CType(pieSymbol, IMarkerSymbol)
        ' The radius is half the marker size, scaled by the correction factor.
        Dim chartRadius As Double = markerSymbol.Size / 2 * Me.GetCorrectionFactor
        ' hasValues turns False when any slice sweeps less than 0.05 degrees or more than 359.95
        ' degrees, that is a zero slice or one slice filling nearly the whole pie. The flag is
        ' passed to ToXmlString for the wedge coordinates.
        Dim hasValues As Boolean = True
        ' A total of 0, for example when every value is negative or NaN, leaves the group without
        ' wedges.
        If totalChartValue > 0 Then
            Dim valueStart As Double = 0
            Dim valueEnd As Double = 0
            For Each dblChartValue As Double In Me.ChartNormalizeValues
                If Double.IsNaN(dblChartValue) = False Then
                    valueEnd = (dblChartValue) * 360 / totalChartValue
                    If dblChartValue >= 0 AndAlso (valueEnd < 0.05 Or valueEnd > 359.95) Then
                        hasValues = False
                    End If
                End If
            Next

            ' Clockwise pies walk the values from last to first, starting at the top point (0,-r).
            ' Endpoints use the cumulative angle plus 90 degrees, with y negated.
            If (pieChartSymbol.Clockwise) Then
                Dim startXPoint As Double = 0
                Dim startYPoint As Double = chartRadius * -1
                For i As Integer = Me.ChartNormalizeValues.Count - 1 To 0 Step -1
                    Dim dblChartValue As Double = Me.ChartNormalizeValues(i)
                    If Double.IsNaN(dblChartValue) = False AndAlso dblChartValue >= 0 Then
                        Dim objLegendEntry As Legend.MVLegendEntry = Me.LegendEntry.SubEntries.Item(i)
                        mouseOver = "parent.mv_mapTipShow(evt,'" & JsStringContent(Me.ChartValues.Item(i)) & "');"

                        valueEnd = (dblChartValue) * 360 / totalChartValue
                        ' An SVG arc whose end equals its start draws nothing, so a full 360
                        ' degree slice becomes 359.95 and an empty slice becomes 0.05.
                        If valueEnd = 360 Then
                            valueEnd = 359.95
                        ElseIf valueEnd = 0 Then
                            valueEnd = 0.05
                        End If
                        Dim largeArcFlag As String = "0"
                        If valueEnd > 180 Then
                            largeArcFlag = "1"
                        End If

                        ' valueStart accumulates in value units, since
                        ' totalChartValue/360*valueEnd converts the sweep back to the slice value,
                        ' and valueStartRot turns it into the cumulative angle. Example with
                        ' values [1,3] and radius 10: index 1 comes first, sweeps 270 degrees and
                        ' ends at (10,0), giving "M 0 0 L 0 -10 A 10 10 0 1 0 10 0 Z".
                        valueStart = ((totalChartValue / 360 * valueEnd) + valueStart)
                        Dim valueStartRot As Double = valueStart * 360 / totalChartValue
                        Dim toPointX As Double = Math.Cos((valueStartRot + 90) * Math.PI / 180) * chartRadius
                        Dim toPointY As Double = Math.Sin((valueStartRot + 90) * Math.PI / 180) * chartRadius * -1
                        ' The wedge for index 0 is the last one drawn. It is forced to end at the
                        ' start point (0,-r), so the pie closes exactly despite rounding.
                        If i = 0 Then
                            toPointX = 0
                            toPointY = chartRadius * -1
                        End If

                        Dim dataAttributeString As String = "M 0 0 L " & startXPoint.ToXmlString() & " " & _
                                                    startYPoint.ToXmlString(hasValues) & " A " _
                                                    & chartRadius.ToXmlString() & " " & chartRadius.ToXmlString() & " 0 " _
                                                    & largeArcFlag & " 0 " & toPointX.ToXmlString(hasValues) & " " & toPointY.ToXmlString(hasValues) & " Z"

                        Dim pElement As XElement = <path class=<%= objLegendEntry.ClassIDForMap & "MAP" %> focushighlight="none" d=<%= dataAttributeString %>/>
                        If String.IsNullOrEmpty(MaptipText) Then
                            pElement.Add(New XAttribute("onmouseover", mouseOver))
                        End If

                        lElement.Add(pElement.CleanUpNS)
                        ' The next wedge starts where this one ended.
                        startXPoint = toPointX
                        startYPoint = toPointY
                    End If
                Next

            Else
                ' Counterclockwise pies start at the right point (r,0), walk the values forward
                ' and use the cumulative angle directly. With values [1,3] and radius 10, index 0
                ' sweeps 90 degrees to (0,-10), and index 1 is forced to end at (10,0).
                Dim startXPoint As Double = chartRadius
                Dim startYPoint As Double = 0
                Dim theIndex As Integer = 0
                For Each dblChartValue As Double In Me.ChartNormalizeValues
                    If Double.IsNaN(dblChartValue) = False AndAlso dblChartValue >= 0 Then
                        Dim objLegendEntry As Legend.MVLegendEntry = Me.LegendEntry.SubEntries.Item(theIndex)
                        mouseOver = "parent.mv_mapTipShow(evt,'" & JsStringContent(Me.ChartValues.Item(theIndex)) & "');"

                        valueEnd = (dblChartValue) * 360 / totalChartValue
                        If valueEnd = 360 Then
                            valueEnd = 359.95
                        ElseIf valueEnd = 0 Then
                            valueEnd = 0.05
                        End If
                        Dim largeArcFlag As String = "0"
                        If valueEnd > 180 Then
                            largeArcFlag = "1"
                        End If

                        valueStart = ((totalChartValue / 360 * valueEnd) + valueStart)
                        Dim valueStartRot As Double = valueStart * 360 / totalChartValue
                        Dim toPointX As Double = Math.Cos(valueStartRot * Math.PI / 180) * chartRadius
                        Dim toPointY As Double = Math.Sin(valueStartRot * Math.PI / 180) * chartRadius * -1
                        ' The last index is pinned back to the start point (r,0) so the circle
                        ' closes.
                        If theIndex = Me.ChartNormalizeValues.Count - 1 Then
                            toPointY = 0
                            toPointX = chartRadius
                        End If

                        Dim dataAttributeString As String = "M 0 0 L " & startXPoint.ToXmlString(hasValues) & " " & _
                                                    startYPoint.ToXmlString() & " A " _
                                                    & chartRadius.ToXmlString() & " " & chartRadius.ToXmlString() & " 0 " _
                                                    & largeArcFlag & " 0 " & toPointX.ToXmlString(hasValues) & " " & toPointY.ToXmlString(hasValues) & " Z"


                        Dim pElement As XElement = <path class=<%= objLegendEntry.ClassIDForMap & "MAP" %> focushighlight="none" d=<%= dataAttributeString %>/>
                        If String.IsNullOrEmpty(MaptipText) Then
                            pElement.Add(New XAttribute("onmouseover", mouseOver))
                        End If

                        lElement.Add(pElement.CleanUpNS)
                        startXPoint = toPointX
                        startYPoint = toPointY
                    End If
                    ' The index advances for skipped values too, keeping SubEntries and
                    ' ChartValues aligned.
                    theIndex = theIndex + 1
                Next
            End If
        End If

        Return lElement
    End Function
    ''' <summary>
    ''' Draws a single bar made of stacked segments, one per value, centred on the point. Unlike the
    ''' pie, the total here includes negative values.
    ''' </summary>
    Private Function GetStackedChartElement(ByVal strChartID As String) As XElement
        Dim startY As Double = 0
        Dim startX As Double = 0

        Dim chartSymbol As IStackedChartSymbol = CType(Me.LegendEntry.Symbol, IStackedChartSymbol)
        Dim barSymbol As IChartSymbol = CType(chartSymbol, IChartSymbol)
        Dim markerSymbol As IMarkerSymbol = CType(barSymbol, IMarkerSymbol)

        Dim barWidth As Double = chartSymbol.Width * Me.GetCorrectionFactor
        Dim totalValue As Double = 0
        For Each dblChartValue As Double In Me.ChartNormalizeValues
            If Double.IsNaN(dblChartValue) = False Then
                totalValue += dblChartValue
            End If
        Next

        Dim totalMarkerSize As Double = 0
        ' A fixed symbol has its full marker size as total length. Otherwise the total length
        ' grows with totalValue/MaxValue.
        If chartSymbol.Fixed Then
            totalMarkerSize = markerSymbol.Size * Me.GetCorrectionFactor
        Else
            If barSymbol.MaxValue <> 0 Then
                totalMarkerSize = totalValue * markerSymbol.Size / barSymbol.MaxValue * Me.GetCorrectionFactor
            End If
        End If

        Dim halfTotalMarkerSize As Double = totalMarkerSize / 2

        Dim chartPoint As IPoint = DirectCast(Me._objGeometry, IPoint)
        Dim pointX As Double = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, chartPoint.X)
        Dim pointY As Double = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, chartPoint.Y)
        ' The bar is centred by moving half its width across and half its total length along the
        ' stacking direction.
        If chartSymbol.VerticalBar = True Then
            pointX = pointX - (barWidth / 2)
            pointY = pointY + halfTotalMarkerSize
        Else
            pointY = pointY - (barWidth / 2)
            pointX = pointX - halfTotalMarkerSize
        End If
        Dim translateString As String = "translate(" & pointX.ToXmlString() & "," & pointY.ToXmlString() & ") scale(1)"
        Dim mouseOver As String = "parent.mv_chartRecOver(evt,'" & JsStringContent(Me.MaptipText) & "'," & Me.ChartsScaleFactor & ");"

        Dim lElement As XElement = <g onmouseover=<%= mouseOver %> transform=<%= translateString %>/>
        If Not String.IsNullOrEmpty(strChartID) Then
            lElement.Add(New XAttribute("id", strChartID))
        End If

        ' Values are stacked from the last index to the first.
        For i As Integer = Me.ChartNormalizeValues.Count - 1 To 0 Step -1
            Dim dblChartValue As Double = Me.ChartNormalizeValues.Item(i)
            Dim segmentX As Double = 0
            Dim segmentY As Double = 0
            If Double.IsNaN(dblChartValue) = False Then
                Dim objLegendEntry As Legend.MVLegendEntry = Me.LegendEntry.SubEntries.Item(i)
                mouseOver = "parent.mv_mapTipShow(evt,'" & JsStringContent(Me.ChartValues.Item(i)) & "');"

                Dim barHeight As Double = 0
                ' Example with a fixed symbol, marker size 20, correction 1 and values [1,3]. The
                ' total is 4, so the segments are 15 long for index 1 and 5 for index 0, and the
                ' origin moves down by 10. The first rect, flipped, covers 0 to -15; the next
                ' starts at y 15 and its scale(1,-1) puts it at -15 to -20, so 20 units sit
                ' centred on the point.
                If chartSymbol.Fixed Then
                    If totalValue > 0 Then
                        barHeight = dblChartValue * markerSymbol.Size / totalValue * Me.GetCorrectionFactor
                    End If

                ElseIf barSymbol.MaxValue <> 0 Then
                    barHeight = dblChartValue * markerSymbol.Size / barSymbol.MaxValue * Me.GetCorrectionFactor
                End If

                Dim groupTransformationString As String = String.Empty
                ' Segments of length 0 or without a legend entry produce no rect and leave
                ' segmentX and segmentY at 0, so the stack does not advance for them.
                If objLegendEntry IsNot Nothing And barHeight <> 0 Then
                    If chartSymbol.VerticalBar = True Then
                        segmentX = barWidth
                        segmentY = barHeight
                        If segmentY > 0 Then
                            groupTransformationString = "scale(1,-1)"
                        Else
                            segmentY = Math.Abs(segmentY)
                        End If
                    Else
                        segmentX = barHeight
                        segmentY = barWidth
                        If segmentX < 0 Then
                            groupTransformationString = "scale(-1,1)"
                            segmentX = Math.Abs(segmentX)
                        End If
                    End If

                    Dim rElement As XElement = <rect class=<%= objLegendEntry.ClassIDForMap & "MAP" %> x=<%= startX.ToXmlString() %> y=<%= startY.ToXmlString() %> width=<%= segmentX.ToXmlString() %> height=<%= segmentY.ToXmlString() %> focushighlight="none"/>
                    If String.IsNullOrEmpty(Me.MaptipText) Then
                        rElement.Add(New XAttribute("onmouseover", mouseOver))
                    End If
                    If Not String.IsNullOrEmpty(groupTransformationString) Then
                        rElement.Add(New XAttribute("transform", groupTransformationString))
                    End If

                    lElement.Add(rElement.CleanUpNS)

                End If
            End If
            ' The stack advances by the absolute size of the segment just drawn.
            If chartSymbol.VerticalBar Then
                startY += segmentY
            Else
                startX += segmentX
            End If
        Next

        Return lElement
    End Function

    Private Function GetChartElement(ByVal strChartID As String) As XElement
        Dim chartElement As XElement = Nothing

        ' Symbol styles other than bar, pie and stacked give Nothing.
        Select Case Me.LegendEntry.SymbolStyle
            Case SymbolStyleeEnum.SymbolStyleBarChart
                chartElement = Me.GetBarChartElement(strChartID)
            Case SymbolStyleeEnum.SymbolStylePieChart
                chartElement = Me.GetPieChartElement(strChartID)
            Case SymbolStyleeEnum.SymbolStyleStackedChart
                chartElement = Me.GetStackedChartElement(strChartID)
        End Select

        Return chartElement
    End Function

    ''' <summary>
    ''' The image's top-left corner is the envelope's XMin/YMax, and its size is the envelope size
    ''' times the normalize factor.
    ''' </summary>
    Private Function GetImageElement(ByVal strRasterPath As String) As XElement
        Dim pointX As Double = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, Me._objGeometry.Envelope.XMin)
        Dim pointY As Double = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, Me._objGeometry.Envelope.YMax)
        ' Only the file name is kept, so "C:\maps\logo.png" becomes "../symbols/logo.png" and the
        ' file must sit in that folder.
        Dim pathsuffix As String = "../symbols/" & System.IO.Path.GetFileName(strRasterPath)

        Dim ielement As XElement = Nothing

        ' With an id the image is plain. Without one it gets class imgScale and mv_imgResize
        ' handlers for mouse over and out.
        If Not String.IsNullOrEmpty(Me._strID) Then
            'create SVG code for graphics with id
            ielement = <image id=<%= Me._strID %> xlink:href=<%= pathsuffix %> x=<%= pointX.ToXmlString() %> y=<%= pointY.ToXmlString() %> width=<%= (Me._objGeometry.Envelope.Width * Me._dblNormalizeFactor).ToXmlString() %> height=<%= (Me._objGeometry.Envelope.Height * Me._dblNormalizeFactor).ToXmlString() %>/>
        Else
            ielement = <image class="imgScale" xlink:href=<%= pathsuffix %> x=<%= pointX.ToXmlString() %> y=<%= pointY.ToXmlString() %> width=<%= (Me._objGeometry.Envelope.Width * Me._dblNormalizeFactor).ToXmlString() %> height=<%= (Me._objGeometry.Envelope.Height * Me._dblNormalizeFactor).ToXmlString() %>/>
            ielement.Add(New XAttribute("onmouseover", "parent.mv_imgResize(evt,1,2);"))
            ielement.Add(New XAttribute("onmouseout", "parent.mv_imgResize(evt,0);"))
        End If
        Return ielement

    End Function
    ''' <summary>
    ''' Like GetChartRecord, but the clone is rendered at once. Only the clone's LegendEntry is
    ''' replaced, and a geometry without a usable point yields an empty list.
    ''' </summary>
    Private Function GetSVGCodeFromGraphics(ByVal objLegendEntry As Legend.MVLegendEntry) As List(Of XElement)
        Dim objPointFeature As ESRI.ArcGIS.Geometry.IPoint = Helpers.AOHelpers.GetPointFromGeometry(Me._objGeometry)
        If objPointFeature IsNot Nothing Then
            Dim newChartRecord As MVRecord = Nothing
            If String.IsNullOrEmpty(Me._strID) Then
                newChartRecord = Me.Clone(String.Empty, objPointFeature)
            Else
                newChartRecord = Me.Clone(Me._strID & "ch", objPointFeature)
            End If
            newChartRecord.LegendEntry = objLegendEntry
            Return newChartRecord.GetSVGCode()
        Else
            Return New List(Of XElement)
        End If

    End Function
    ''' <summary>
    ''' The rect spans the geometry's envelope, with its top-left corner at XMin/YMax.
    ''' </summary>
    Private Function GetRectangleElement() As XElement
        Dim objEnvelope As ESRI.ArcGIS.Geometry.IEnvelope = Me._objGeometry.Envelope

        'calculate values
        Dim pointX As Double = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, objEnvelope.XMin)
        Dim pointY As Double = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, objEnvelope.YMax)
        Dim rectWidth As Double = objEnvelope.Width * Me._dblNormalizeFactor
        Dim rectHeight As Double = objEnvelope.Height * Me._dblNormalizeFactor

        'create SVG code
        Return <rect x=<%= pointX.ToXmlString() %> y=<%= pointY.ToXmlString() %> width=<%= rectWidth.ToXmlString() %> height=<%= rectHeight.ToXmlString() %>/>
    End Function
    Private Function GetCircleElement() As XElement
        ' The casts throw unless the geometry is a collection whose first part starts with a
        ' circular arc segment.
        Dim objCircularArc As ESRI.ArcGIS.Geometry.ICircularArc = CType(CType(CType(Me._objGeometry, ESRI.ArcGIS.Geometry.IGeometryCollection).Geometry(0), ESRI.ArcGIS.Geometry.ISegmentCollection).Segment(0), ESRI.ArcGIS.Geometry.ICircularArc)

        Dim circleElement As XElement = Nothing

        ' An open arc returns Nothing, and GetSVGCode then draws the geometry as a path.
        If objCircularArc.IsClosed Then
            Dim objCenter As ESRI.ArcGIS.Geometry.IPoint = objCircularArc.CenterPoint
            Dim pointX As Double = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, objCenter.X)
            Dim pointY As Double = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, objCenter.Y)
            Dim radius As Double = objCircularArc.Radius * Me._dblNormalizeFactor

            'create SVG code
            circleElement = <circle cx=<%= pointX.ToXmlString() %> cy=<%= pointY.ToXmlString() %> r=<%= radius.ToXmlString() %>/>
        End If

        Return circleElement
    End Function
    Private Function GetEllipseElement() As XElement
        Dim objEllipticArc As ESRI.ArcGIS.Geometry.IEllipticArc = CType(CType(CType(Me._objGeometry, ESRI.ArcGIS.Geometry.IGeometryCollection).Geometry(0), ESRI.ArcGIS.Geometry.ISegmentCollection).Segment(0), ESRI.ArcGIS.Geometry.IEllipticArc)

        Dim ellipseElement As XElement = Nothing

        If objEllipticArc.IsClosed Then
            'calculate values
            Dim centerPoint As ESRI.ArcGIS.Geometry.IPoint = New ESRI.ArcGIS.Geometry.PointClass
            Dim fromPoint As ESRI.ArcGIS.Geometry.IPoint = New ESRI.ArcGIS.Geometry.PointClass
            Dim toPoint As ESRI.ArcGIS.Geometry.IPoint = New ESRI.ArcGIS.Geometry.PointClass
            Dim dblToAngle As Double
            Dim dblInAngle As Double
            Dim blnIsMinor As Boolean
            Dim blnIsCounterClockwise As Boolean
            ' QueryCoords supplies the centre and the rotation angle in dblToAngle. GetAxes then
            ' supplies the two radii, which are scaled by the normalize factor.
            objEllipticArc.QueryCoords(Nothing, centerPoint, fromPoint, toPoint, dblToAngle, dblInAngle, blnIsCounterClockwise, blnIsMinor)

            Dim dblXRadius As Double
            Dim dblYRadius As Double
            objEllipticArc.GetAxes(dblXRadius, dblYRadius, dblInAngle)
            dblXRadius = dblXRadius * Me._dblNormalizeFactor
            dblYRadius = dblYRadius * Me._dblNormalizeFactor

            'calculate values
            Dim pointX As Double = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, centerPoint.X)
            Dim pointY As Double = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, centerPoint.Y)

            'create SVG code
            ellipseElement = <ellipse cx=<%= pointX.ToXmlString() %> cy=<%= pointY.ToXmlString() %> rx=<%= dblXRadius.ToXmlString() %> ry=<%= dblYRadius.ToXmlString() %>/>

            ' The rotation is turned from radians into whole degrees and negated: 0.5236 gives 30,
            ' written as rotate(-30,cx,cy) about the centre. A rotation of 0 adds no transform.
            If dblToAngle <> 0 Then
                Dim intAngle As Integer = CInt(Math.Round(180 * dblToAngle / Math.PI, 0) * -1)
                Dim strTransformation As String = "rotate(" & intAngle.ToString & "," & pointX.ToXmlString & "," & pointY.ToXmlString() & ")"
                ellipseElement.Add(New XAttribute("transform", strTransformation))
            End If
        End If

        Return ellipseElement
    End Function
    ''' <summary>
    ''' Turns a polyline or polygon into one path d string. The first point is written as an
    ''' absolute M and everything after it with relative commands. Later parts begin with a relative
    ''' m from where the previous part ended.
    ''' </summary>
    Private Function GetPathElement(ByVal strPathID As String) As XElement
        Dim lstLines As List(Of ISegmentCollection) = New List(Of ISegmentCollection)
        Dim objGeometryCollection As ESRI.ArcGIS.Geometry.IGeometryCollection = CType(Me._objGeometry, ESRI.ArcGIS.Geometry.IGeometryCollection)

        Dim pElement As XElement = <path/>
        If Not String.IsNullOrEmpty(strPathID) Then
            pElement.Add(New XAttribute("id", strPathID))
        End If

        Select Case Me.LegendEntry.SymbolStyle
            Case SymbolStyleeEnum.SymbolStyleCSS, _
            SymbolStyleeEnum.SymbolStylePicture, _
            SymbolStyleeEnum.SymbolStyleGradient, _
            SymbolStyleeEnum.SymbolStyleHatching
                ' For these symbol styles, the class is set only when the legend entry has CSS
                ' entries or the record is a proportional symbol.
                If Me.LegendEntry.HasCSSEntries Or Me.GraphicShapeType = GraphicShapeEnum.GraphicShapePropSymbol Then
                    pElement.Add(New XAttribute("class", Me.LegendEntry.ClassIDForMap & "MAP"))
                End If
        End Select

        ' Line decorations point to marker definitions whose ids end in MAPS for the start and
        ' MAPE for the end.
        If Me.LegendEntry.HasMarkers Then
            If Me.LegendEntry.LineDecorations.PositionStart Then
                pElement.Add(New XAttribute("marker-start", "url(#" & Me.LegendEntry.ClassIDForMap & "MAPS)"))
            End If
            If Me.LegendEntry.LineDecorations.PositionEnd Then
                pElement.Add(New XAttribute("marker-end", "url(#" & Me.LegendEntry.ClassIDForMap & "MAPE)"))
            End If
        End If

        Dim stringBuilderPath As New StringBuilder
        Dim startX As Double = 0
        Dim startY As Double = 0
        ' count tracks characters written since the last line break. partsCount holds the builder
        ' length before each segment, so the segment's growth can be added afterwards.
        Dim count As Integer = 0
        Dim partsCount As Integer = 0
        'loop parts
        For intPartCounter As Integer = 0 To objGeometryCollection.GeometryCount - 1
            Dim objSegmentCollection As ESRI.ArcGIS.Geometry.ISegmentCollection = CType(objGeometryCollection.Geometry(intPartCounter), ESRI.ArcGIS.Geometry.ISegmentCollection)
            ' These hold the shifted first point of the current part, so the ring's closing
            ' segment can be recognised.
            Dim startXGlobal As Double = Double.NaN
            Dim startYGlobal As Double = Double.NaN
            ' Consecutive pure horizontal or vertical moves are merged into one h or v command:
            ' moves (5,0), (3,0), (0,-2) become "h8v-2". The pending command is flushed before any
            ' other command and at the end of the part.
            Dim relativeMovementAxisValue As Double = 0.0
            Dim relativeMovementAxis As String = String.Empty

            'loop segments
            For intSegmentCounter As Integer = 0 To objSegmentCollection.SegmentCount - 1
                partsCount = stringBuilderPath.Length
                Dim objSegment As ESRI.ArcGIS.Geometry.ISegment = objSegmentCollection.Segment(intSegmentCounter)
                ' Empty segments write nothing and leave the pen where it is.
                If Not objSegment.IsEmpty Then
                    If intSegmentCounter = 0 Then
                        Dim objStartPoint As ESRI.ArcGIS.Geometry.IPoint = objSegment.FromPoint
                        startXGlobal = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, objStartPoint.X)
                        startYGlobal = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, objStartPoint.Y)

                        If intPartCounter = 0 Then
                            Dim dblXValue As Double = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, objStartPoint.X)
                            Dim dblYValue As Double = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, objStartPoint.Y)
                            stringBuilderPath.Append("M" & dblXValue.ToXmlString & " " & dblYValue.ToXmlString)
                        Else
                            Dim dblXValue As Double = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, objStartPoint.X, startX)
                            Dim dblYValue As Double = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, objStartPoint.Y, startY)
                            stringBuilderPath.Append("m" & dblXValue.ToXmlString & " " & dblYValue.ToXmlString)
                        End If
                        ' From here on, startX and startY hold the absolute shifted pen position.
                        ' The four-argument shift calls take it and return offsets for relative
                        ' commands.
                        startX = startXGlobal
                        startY = startYGlobal
                    End If
                    If TypeOf objSegment Is ESRI.ArcGIS.Geometry.ICircularArc Then
                        ' A pending h or v has to be written before the arc so the commands stay
                        ' in order.
                        If String.IsNullOrEmpty(relativeMovementAxis) = False Then
                            stringBuilderPath.Append(relativeMovementAxis & relativeMovementAxisValue.ToXmlString)
                            relativeMovementAxis = String.Empty
                            relativeMovementAxisValue = 0.0
                        End If

                        Dim objArc As ESRI.ArcGIS.Geometry.ICircularArc = CType(objSegment, ESRI.ArcGIS.Geometry.ICircularArc)
                        ' Degenerate arcs: an arc that is a point writes nothing, and one that is
                        ' a straight line is written as l.
                        If Not objArc.IsPoint And Not objArc.IsLine Then
                            ' A full circle is written by AddKreisQuadSegment as eight q curves.
                            ' Its returned absolute end point becomes the pen position.
                            If objArc.IsClosed Then
                                Dim dblStartAngle As Double = Double.NaN
                                Dim dblCentralAngle As Double = Double.NaN
                                Dim dblRadius As Double = Double.NaN
                                Dim objArcCenter As ESRI.ArcGIS.Geometry.IPoint = New ESRI.ArcGIS.Geometry.PointClass
                                objArc.QueryCoordsByAngle(objArcCenter, dblStartAngle, dblCentralAngle, dblRadius)
                                dblRadius = dblRadius * Me._dblNormalizeFactor

                                Dim newCenterX As Double = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, objArcCenter.X)
                                Dim newCenterY As Double = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, objArcCenter.Y)

                                Dim lastPoint As ESRI.ArcGIS.Geometry.IPoint = AddKreisQuadSegment(stringBuilderPath, newCenterX, newCenterY, dblRadius, dblStartAngle, startX, startY)
                                startX = lastPoint.X
                                startY = lastPoint.Y

                            Else
                                Dim toPoint As ESRI.ArcGIS.Geometry.IPoint = objArc.ToPoint
                                Dim dblXValue As Double = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, toPoint.X, startX)
                                Dim dblYValue As Double = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, toPoint.Y, startY)
                                ' An arc whose end point equals the pen position would draw
                                ' nothing, so it is skipped and the pen stays put.
                                If dblXValue <> 0 Or dblYValue <> 0 Then
                                    AddCircularSegment(stringBuilderPath, objArc)
                                    stringBuilderPath.Append(dblXValue.ToXmlString & " " & dblYValue.ToXmlString)
                                    startX = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, toPoint.X)
                                    startY = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, toPoint.Y)
                                End If

                            End If
                        ElseIf objArc.IsLine Then
                            Dim objPoint As ESRI.ArcGIS.Geometry.IPoint = objArc.ToPoint
                            Dim dblXValue As Double = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, objPoint.X, startX)
                            Dim dblYValue As Double = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, objPoint.Y, startY)
                            If dblXValue <> 0 Or dblYValue <> 0 Then
                                stringBuilderPath.Append("l" & dblXValue.ToXmlString & " " & dblYValue.ToXmlString)
                                startX = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, objPoint.X)
                                startY = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, objPoint.Y)
                            End If
                        End If

                    ElseIf TypeOf objSegment Is ESRI.ArcGIS.Geometry.IBezierCurve Then
                        If String.IsNullOrEmpty(relativeMovementAxis) = False Then
                            stringBuilderPath.Append(relativeMovementAxis & relativeMovementAxisValue.ToXmlString)
                            relativeMovementAxis = String.Empty
                            relativeMovementAxisValue = 0
                        End If

                        Dim bezierCurve As ESRI.ArcGIS.Geometry.IBezierCurve = CType(objSegment, ESRI.ArcGIS.Geometry.IBezierCurve)
                        Dim toPoint2 As ESRI.ArcGIS.Geometry.IPoint = New ESRI.ArcGIS.Geometry.PointClass
                        ' Coordinates 1 and 2 are the control points and 3 is the end point. All
                        ' three offsets use the same pen position, because a relative SVG c
                        ' measures each coordinate from the curve's start.
                        bezierCurve.QueryCoord(1, toPoint2)
                        Dim dblXValue As Double = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, toPoint2.X, startX)
                        Dim dblYValue As Double = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, toPoint2.Y, startY)
                        stringBuilderPath.Append("c" & dblXValue.ToXmlString & " " & dblYValue.ToXmlString)
                        bezierCurve.QueryCoord(2, toPoint2)
                        dblXValue = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, toPoint2.X, startX)
                        dblYValue = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, toPoint2.Y, startY)
                        stringBuilderPath.Append(" " & dblXValue.ToXmlString & " " & dblYValue.ToXmlString)
                        bezierCurve.QueryCoord(3, toPoint2)
                        dblXValue = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, toPoint2.X, startX)
                        dblYValue = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, toPoint2.Y, startY)
                        stringBuilderPath.Append(" " & dblXValue.ToXmlString & " " & dblYValue.ToXmlString)

                        ' toPoint2 now holds the end point, which becomes the new pen position.
                        startX = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, toPoint2.X)
                        startY = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, toPoint2.Y)

                    ElseIf TypeOf objSegment Is ESRI.ArcGIS.Geometry.IEllipticArc Then
                        If String.IsNullOrEmpty(relativeMovementAxis) = False Then
                            stringBuilderPath.Append(relativeMovementAxis & relativeMovementAxisValue.ToXmlString)
                            relativeMovementAxis = String.Empty
                            relativeMovementAxisValue = 0.0
                        End If

                        Dim objArc As ESRI.ArcGIS.Geometry.IEllipticArc = CType(objSegment, ESRI.ArcGIS.Geometry.IEllipticArc)
                        If Not objArc.IsPoint And Not objArc.IsLine Then
                            ' Only open elliptic arcs are written, as an "a" command plus the
                            ' relative end point; closed elliptic arcs add nothing here.
                            If objArc.IsClosed = False Then
                                Dim toPoint3 As ESRI.ArcGIS.Geometry.IPoint = AddEllipticSegment(stringBuilderPath, objArc)
                                Dim dblXValue As Double = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, toPoint3.X, startX)
                                Dim dblYValue As Double = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, toPoint3.Y, startY)
                                If Not (dblXValue = 0 And dblYValue = 0) Then
                                    stringBuilderPath.Append(dblXValue.ToXmlString & " " & dblYValue.ToXmlString)
                                    startX = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, toPoint3.X)
                                    startY = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, toPoint3.Y)
                                End If
                            End If
                        ElseIf objArc.IsLine Then
                            Dim objPoint As ESRI.ArcGIS.Geometry.IPoint = objArc.ToPoint
                            Dim dblXValue As Double = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, objPoint.X, startX)
                            Dim dblYValue As Double = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, objPoint.Y, startY)
                            If Not (dblXValue = 0 And dblYValue = 0) Then
                                stringBuilderPath.Append("l" & dblXValue.ToXmlString & " " & dblYValue.ToXmlString)
                                startX = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, objPoint.X)
                                startY = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, objPoint.Y)
                            End If
                        End If
                    Else
                        ' Any other segment type is written as a straight move to its end point.
                        Dim objPoint As ESRI.ArcGIS.Geometry.IPoint = objSegment.ToPoint
                        Dim dblXValue As Double = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, objPoint.X, startX)
                        Dim dblYValue As Double = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, objPoint.Y, startY)

                        ' Segments before the last go into the h/v merge; a diagonal move flushes
                        ' it and writes l.
                        If intSegmentCounter < objSegmentCollection.SegmentCount - 1 Then
                            If Not (dblXValue = 0 And dblYValue = 0) Then
                                If dblXValue = 0 Then 'vertical
                                    If String.IsNullOrEmpty(relativeMovementAxis) Or relativeMovementAxis = "v" Then
                                        relativeMovementAxis = "v"
                                        relativeMovementAxisValue += dblYValue
                                    Else
                                        stringBuilderPath.Append(relativeMovementAxis & relativeMovementAxisValue.ToXmlString)
                                        relativeMovementAxis = "v"
                                        relativeMovementAxisValue = dblYValue
                                    End If
                                ElseIf dblYValue = 0 Then 'horizontal
                                    If String.IsNullOrEmpty(relativeMovementAxis) Or relativeMovementAxis = "h" Then
                                        relativeMovementAxis = "h"
                                        relativeMovementAxisValue += dblXValue
                                    Else
                                        stringBuilderPath.Append(relativeMovementAxis & relativeMovementAxisValue.ToXmlString)
                                        relativeMovementAxis = "h"
                                        relativeMovementAxisValue = dblXValue
                                    End If
                                Else
                                    If String.IsNullOrEmpty(relativeMovementAxis) = False Then
                                        stringBuilderPath.Append(relativeMovementAxis & relativeMovementAxisValue.ToXmlString)
                                        relativeMovementAxis = String.Empty
                                        relativeMovementAxisValue = 0.0
                                    End If

                                    ' Once count reaches 1000 characters, AppendLine adds a line
                                    ' break after the command and count restarts. Whitespace may
                                    ' separate path commands, so the d string stays valid.
                                    If count < 1000 Then
                                        stringBuilderPath.Append("l" & dblXValue.ToXmlString & " " & dblYValue.ToXmlString)
                                    Else
                                        stringBuilderPath.AppendLine("l" & dblXValue.ToXmlString & " " & dblYValue.ToXmlString)
                                        count = 0
                                    End If
                                End If
                            End If
                        Else 'last segment
                            ' A ring's last segment that ends exactly on the part's start point is
                            ' left out, since z closes the ring. For a square ring (0,0) (10,0)
                            ' (10,10) (0,10) (0,0), three moves are written and then z.
                            If Not (TypeOf objSegmentCollection Is ESRI.ArcGIS.Geometry.IRing And startXGlobal = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, objPoint.X) And startYGlobal = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, objPoint.Y)) Then
                                If Not (dblXValue = 0 And dblYValue = 0) Then
                                    If dblXValue = 0 Then 'vertical
                                        If String.IsNullOrEmpty(relativeMovementAxis) Or relativeMovementAxis = "v" Then
                                            relativeMovementAxis = "v"
                                            relativeMovementAxisValue += dblYValue
                                        Else
                                            stringBuilderPath.Append(relativeMovementAxis & relativeMovementAxisValue.ToXmlString)
                                            relativeMovementAxis = "v"
                                            relativeMovementAxisValue = dblYValue
                                        End If
                                    ElseIf dblYValue = 0 Then 'horizontal
                                        If String.IsNullOrEmpty(relativeMovementAxis) Or relativeMovementAxis = "h" Then
                                            relativeMovementAxis = "h"
                                            relativeMovementAxisValue += dblXValue
                                        Else
                                            stringBuilderPath.Append(relativeMovementAxis & relativeMovementAxisValue.ToXmlString)
                                            relativeMovementAxis = "h"
                                            relativeMovementAxisValue = dblXValue
                                        End If
                                    Else
                                        If String.IsNullOrEmpty(relativeMovementAxis) = False Then
                                            stringBuilderPath.Append(relativeMovementAxis & relativeMovementAxisValue.ToXmlString)
                                            relativeMovementAxis = String.Empty
                                            relativeMovementAxisValue = 0.0
                                        End If
                                        stringBuilderPath.Append("l" & dblXValue.ToXmlString & " " & dblYValue.ToXmlString)
                                    End If
                                End If
                            End If
                        End If
                        ' The pen moves to the segment's end even when the offset was zero and
                        ' nothing was written.
                        startX = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, objPoint.X)
                        startY = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, objPoint.Y)
                    End If
                End If
                ' Adds only this segment's growth to count.
                count += stringBuilderPath.Length - partsCount
            Next

            ' A ring flushes any pending h or v and closes with z; an open part only flushes.
            If TypeOf objSegmentCollection Is ESRI.ArcGIS.Geometry.IRing Then
                If String.IsNullOrEmpty(relativeMovementAxis) = False Then
                    stringBuilderPath.Append(relativeMovementAxis & relativeMovementAxisValue.ToXmlString)
                    relativeMovementAxis = String.Empty
                    relativeMovementAxisValue = 0.0
                End If
                stringBuilderPath.Append("z")
            ElseIf String.IsNullOrEmpty(relativeMovementAxis) = False Then
                stringBuilderPath.Append(relativeMovementAxis & relativeMovementAxisValue.ToXmlString)
                relativeMovementAxis = String.Empty
                relativeMovementAxisValue = 0.0
            End If
        Next

        pElement.Add(New XAttribute("d", stringBuilderPath.ToString))
        stringBuilderPath.Length = 0
        stringBuilderPath = Nothing

        ' The counter lives in My.Settings, so it spans all records. After 50000 paths a
        ' generation-2 collection and FlushMemory run, and the counter restarts.
        My.Settings.Count += 1
        If My.Settings.Count = 50000 Then
            GC.Collect(2)
            Helpers.MemoryManagement.FlushMemory()
            My.Settings.Count = 0
        End If
        Return pElement

    End Function
    ''' <summary>
    ''' Used for multiline symbols. Each sub-entry becomes one use element pointing at the shared
    ''' path in defs, styled by its class or a pattern stroke.
    ''' </summary>
    Private Function GetUseElements(ByVal strPathID As String) As List(Of XElement)
        Dim lstUseElements As List(Of XElement) = New List(Of XElement)

        Dim i As Integer = 0
        For Each objLegendEntry As Legend.MVLegendEntry In Me.LegendEntry.SubEntries
            Dim useElement As XElement = Nothing
            If Not objLegendEntry.HasPatterns Then
                useElement = <use xlink:href=<%= "#" & strPathID %> class=<%= objLegendEntry.ClassIDForMap & "MAP" %>/>
            Else
                ' Pattern strokes reference a paint server id built from the class id, "MAP" and
                ' the entry's index, so the second entry uses a suffix of MAP1. The width is
                ' StrokeWidth * WindowToMapSizeRatio, rounded through RoundPreventZero and capped
                ' at MaxStrokeWidth.
                Dim strStyle As String = "fill:none;stroke:url(#" & objLegendEntry.ClassIDForMap & "MAP" & i & ");stroke-width:" & Math.Min(ConvertHelpers.RoundPreventZero(objLegendEntry.StrokeWidth * Me.WindowToMapSizeRatio, Me._intPrecision), Constants.MaxStrokeWidth).ToXmlString

                useElement = <use xlink:href=<%= "#" & strPathID %> style=<%= strStyle %>/>
            End If

            ' Only one branch applies. Scaled symbols without patterns get width * correction
            ' factor, capped. PropSymbol gets the same uncapped. PropDistance gets twice
            ' ProportionalValue (3 gives 6), and PropWidth gets ProportionalValue itself.
            ' StrokeWidth divided by itself is 1 when it is not zero.
            If Me.LegendEntry.ScaleSymbol And objLegendEntry.HasPatterns = False Then
                Dim strokeWidth As Double = Math.Min(ConvertHelpers.RoundPreventZero(objLegendEntry.StrokeWidth * Me.GetCorrectionFactor, Me._intPrecision), Constants.MaxStrokeWidth)
                useElement.Add(New XAttribute("stroke-width", strokeWidth.ToXmlString))
            ElseIf Me.GraphicShapeType = GraphicShapeEnum.GraphicShapePropSymbol Then
                Dim strokeWidth As Double = ConvertHelpers.RoundPreventZero(objLegendEntry.StrokeWidth * Me.GetCorrectionFactor, Me._intPrecision)
                useElement.Add(New XAttribute("stroke-width", strokeWidth.ToXmlString))
            ElseIf Me.GraphicShapeType = GraphicShapeEnum.GraphicShapePropDistanceSymbol Then
                Dim strokeWidth As Double = ConvertHelpers.RoundPreventZero(objLegendEntry.StrokeWidth / (objLegendEntry.StrokeWidth) * Me.ProportionalValue * 2, Me._intPrecision)
                useElement.Add(New XAttribute("stroke-width", strokeWidth.ToXmlString))
            ElseIf Me.GraphicShapeType = GraphicShapeEnum.GraphicShapePropWidthSymbol Then
                Dim strokeWidth As Double = ConvertHelpers.RoundPreventZero(objLegendEntry.StrokeWidth / (objLegendEntry.StrokeWidth) * Me.ProportionalValue, Me._intPrecision)
                useElement.Add(New XAttribute("stroke-width", strokeWidth.ToXmlString))
            End If

            lstUseElements.Add(useElement)
            ' i counts every sub-entry, so pattern ids match the position in SubEntries.
            i += 1
        Next

        Return lstUseElements
    End Function
    ''' <summary>
    ''' Writes the head of an "a" command: radii, rotation, large-arc flag and sweep flag. The
    ''' caller appends the relative end point, taken from the returned ToPoint.
    ''' </summary>
    Private Function AddEllipticSegment(ByVal strDataAttr As StringBuilder, ByVal objEllipticArc As ESRI.ArcGIS.Geometry.IEllipticArc) As ESRI.ArcGIS.Geometry.IPoint
        Dim objIntPoint As ESRI.ArcGIS.Geometry.IPoint = New ESRI.ArcGIS.Geometry.PointClass
        Dim objFromPoint As ESRI.ArcGIS.Geometry.IPoint = New ESRI.ArcGIS.Geometry.PointClass
        Dim objToPoint As ESRI.ArcGIS.Geometry.IPoint = New ESRI.ArcGIS.Geometry.PointClass
        Dim blnIsMinor As Boolean
        Dim blnIsCounterClockwise As Boolean
        Dim dblToAngle As Double = Double.NaN
        Dim dblInAngle As Double = Double.NaN
        objEllipticArc.QueryCoords(Nothing, objIntPoint, objFromPoint, objToPoint, dblToAngle, dblInAngle, blnIsCounterClockwise, blnIsMinor)

        Dim dblXRadius As Double = Double.NaN
        Dim dblYRadius As Double = Double.NaN
        objEllipticArc.GetAxes(dblXRadius, dblYRadius, dblInAngle)
        dblXRadius = dblXRadius * Me._dblNormalizeFactor
        dblYRadius = dblYRadius * Me._dblNormalizeFactor

        strDataAttr.Append("a" & dblXRadius.ToXmlString() & " " & dblYRadius.ToXmlString & " " & dblToAngle.ToXmlString)
        ' The large-arc flag is 1 once the arc turns through at least half a circle (pi). The
        ' sweep flag is 0 for counterclockwise arcs and 1 otherwise. The trailing space separates
        ' it from the end point.
        If Math.Abs(objEllipticArc.CentralAngle) < Math.PI Then
            strDataAttr.Append(" 0")
        Else
            strDataAttr.Append(" 1")
        End If

        If blnIsCounterClockwise Then
            strDataAttr.Append(" 0 ")
        Else
            strDataAttr.Append(" 1 ")
        End If

        Return objToPoint
    End Function
    ''' <summary>
    ''' Approximates a full circle with eight quadratic curves of pi/4 each. Each control point lies
    ''' on the bisecting angle at radius / cos(pi/8), where the tangents at both ends meet; for
    ''' radius 10 that is about 10.824.
    ''' </summary>
    Private Function AddKreisQuadSegment(ByVal strDataAttr As StringBuilder, ByVal dblXCenter As Double, ByVal dblYCenter As Double, _
                                         ByVal dblRadius As Double, ByVal dblFromAngle As Double, ByVal dblXOld As Double, ByVal dblYOld As Double) As ESRI.ArcGIS.Geometry.IPoint
        Dim intCircularArcSegmentAngle As Double = Math.PI / 4
        Dim easyRadius As Double = dblRadius / Math.Cos(intCircularArcSegmentAngle / 2)
        ' The start angle is negated before stepping.
        Dim intAngle As Double = dblFromAngle * -1
        Dim dblXNew As Double = Double.NaN
        Dim dblYNew As Double = Double.NaN
        Dim count As Double = 0
        'loop segments
        While count <= 7
            intAngle += intCircularArcSegmentAngle
            Dim helpAngle As Double = intAngle - intCircularArcSegmentAngle / 2
            ' Offsets are taken from the previous end point. At first that is the pen position
            ' passed in, so the pen is expected to lie on the circle at the start angle.
            Dim dblXHelp As Double = dblXCenter + Math.Cos(helpAngle) * easyRadius - dblXOld
            Dim dblYHelp As Double = dblYCenter + Math.Sin(helpAngle) * easyRadius - dblYOld

            dblXNew = dblXCenter + Math.Cos(intAngle) * dblRadius - dblXOld
            dblYNew = dblYCenter + Math.Sin(intAngle) * dblRadius - dblYOld

            strDataAttr.Append("q" & dblXHelp.ToXmlString & " " & dblYHelp.ToXmlString & " " & dblXNew.ToXmlString & " " & dblYNew.ToXmlString)

            ' The absolute end of this curve becomes the base for the next one, and the last one
            ' is returned.
            dblXOld = dblXCenter + Math.Cos(intAngle) * dblRadius
            dblYOld = dblYCenter + Math.Sin(intAngle) * dblRadius
            count += 1
        End While

        Dim objReturnPoint As ESRI.ArcGIS.Geometry.PointClass = New ESRI.ArcGIS.Geometry.PointClass
        objReturnPoint.X = dblXOld
        objReturnPoint.Y = dblYOld

        Return objReturnPoint

    End Function
    ''' <summary>
    ''' Writes "a r r 0" plus the flags; the caller appends the relative end point. The flags follow
    ''' the same rules as AddEllipticSegment.
    ''' </summary>
    Private Sub AddCircularSegment(ByVal strDataAttr As StringBuilder, ByVal objCircularArc As ESRI.ArcGIS.Geometry.ICircularArc)
        Dim dblRadius As Double = objCircularArc.Radius * Me._dblNormalizeFactor

        strDataAttr.Append("a" & dblRadius.ToXmlString() & " " & dblRadius.ToXmlString() & " 0")
        If Math.Abs(objCircularArc.CentralAngle) < Math.PI Then
            strDataAttr.Append(" 0")
        Else
            strDataAttr.Append(" 1")
        End If

        If objCircularArc.IsCounterClockwise Then
            strDataAttr.Append(" 0 ")
        Else
            strDataAttr.Append(" 1 ")
        End If
    End Sub
    ''' <summary>
    ''' Builds one element per point. GetMarkerString and GetTextString leave id and class off
    ''' multipoint members, and GetGeometryElementAsSvg puts them on the enclosing group.
    ''' </summary>
    Private Function GetMultiPointElements() As List(Of XElement)
        Dim elementList As List(Of XElement) = New List(Of XElement)

        Dim pointCollection As ESRI.ArcGIS.Geometry.IPointCollection = CType(Me._objGeometry, ESRI.ArcGIS.Geometry.IPointCollection)

        For intCount As Integer = 0 To pointCollection.PointCount - 1
            elementList.Add(Me.GetPointElement(pointCollection.Point(intCount)))
        Next

        Return elementList
    End Function
    Private Function GetPointElement(ByVal objGeometry As ESRI.ArcGIS.Geometry.IGeometry) As XElement
        ' Nothing means the record's own geometry, a single point, is drawn.
        If objGeometry Is Nothing Then
            objGeometry = Me._objGeometry
        End If

        Dim pointElement As XElement = Nothing

        Select Case Me.LegendEntry.ShapeType
            Case ShapeTypeEnum.ShapeTypeText
                pointElement = Me.GetTextString(CType(objGeometry, IPoint))
            Case ShapeTypeEnum.ShapeTypeTextMarker
                ' MarkerCharacters must hold at least one character, since Item(0) is read first.
                Dim objCharacter As Symbols.Character = Me.LegendEntry.MarkerCharacters.Item(0)
                ' A single character becomes a text element (index -1). Several become an empty
                ' text container (index 0) holding one tspan per character, numbered from 1.
                If Me.LegendEntry.MarkerCharacters.Count = 1 Then
                    pointElement = Me.GetTextMarkerString(CType(objGeometry, IPoint), Me.LegendEntry.MarkerCharacters.Item(0), -1)
                Else
                    Dim groupElement As XElement = Me.GetTextMarkerString(CType(objGeometry, IPoint), Me.LegendEntry.MarkerCharacters.Item(0), 0)
                    Dim counter As Integer = 1
                    For Each objCharacter In Me.LegendEntry.MarkerCharacters
                        groupElement.Add((Me.GetTextMarkerString(CType(objGeometry, IPoint), objCharacter, counter)))
                        counter += 1
                    Next
                    pointElement = groupElement
                End If

            Case ShapeTypeEnum.ShapeTypeCircleMarker, _
                ShapeTypeEnum.ShapeTypeDiamondMarker, ShapeTypeEnum.ShapeTypeImageMarker, _
                ShapeTypeEnum.ShapeTypeRectMarker, ShapeTypeEnum.ShapeTypeUseMarker
                Dim newSize As Double = Me.LegendEntry.MarkerRadius * Me.GetCorrectionFactor
                ' Area symbols read ProportionalValue as an area: a circle gets radius sqrt(P/pi),
                ' so 314.16 gives about 10, and other markers get side sqrt(P), so 100 gives 10.
                ' Radius symbols give a circle radius P and other markers side 2P.
                If Me.GraphicShapeType = GraphicShapeEnum.GraphicShapePropAreaSymbol Then
                    If Me.LegendEntry.ShapeType = ShapeTypeEnum.ShapeTypeCircleMarker Then
                        newSize = (Me.ProportionalValue / Math.PI) ^ 0.5
                    Else
                        newSize = Me.ProportionalValue ^ 0.5 'sizes are expected as rectangular
                    End If
                ElseIf Me.GraphicShapeType = GraphicShapeEnum.GraphicShapePropRadiusSymbol Then
                    If Me.LegendEntry.ShapeType = ShapeTypeEnum.ShapeTypeCircleMarker Then
                        newSize = Me.ProportionalValue
                    Else
                        newSize = Me.ProportionalValue * 2 'sizes are expected as rectangular
                    End If
                End If

                pointElement = Me.GetMarkerString(CType(objGeometry, IPoint), newSize)
        End Select

        Return pointElement
    End Function
    ''' <summary>
    ''' Builds one marker element at the shifted point. Shape types not handled below give Nothing.
    ''' </summary>
    Private Function GetMarkerString(ByVal objPoint As ESRI.ArcGIS.Geometry.IPoint, ByVal dblSize As Double) As XElement
        Dim pointElement As XElement = Nothing

        Dim pointX As Double = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, objPoint.X)
        Dim pointY As Double = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, objPoint.Y)

        ' The X offset is added and the Y offset subtracted.
        pointX = pointX + Me.LegendEntry.MarkerXOffset * Me.GetCorrectionFactor
        pointY = pointY - Me.LegendEntry.MarkerYOffset * Me.GetCorrectionFactor

        ' The rotation centre is taken after the offsets but before the shapes are centred, so
        ' markers turn about their anchor.
        Dim rotateCenterX As Double = pointX
        Dim rotateCenterY As Double = pointY

        ' The class is written only for CSS entries or proportional symbols; image markers get no
        ' class here.
        Dim isStyle As Boolean = Me.LegendEntry.HasCSSEntries Or Me.GraphicShapeType = GraphicShapeEnum.GraphicShapePropSymbol

        Select Case Me.LegendEntry.ShapeType
            Case ShapeTypeEnum.ShapeTypeCircleMarker
                ' -1 means the size is taken from the legend entry's marker radius.
                If dblSize = -1 Then
                    dblSize = Me.LegendEntry.MarkerRadius * Me.GetCorrectionFactor
                End If
                'create SVG code
                pointElement = <circle cx=<%= pointX.ToXmlString() %> cy=<%= pointY.ToXmlString() %> r=<%= dblSize.ToXmlString() %>/>
            Case ShapeTypeEnum.ShapeTypeUseMarker

                ' The referenced symbol is moved by half the pattern size in window units so it
                ' sits over the point, adjusted by a quarter of the scaled marker offsets.
                pointX -= Me.LegendEntry.PatternsWidth / 2 * Me.WindowToMapSizeRatio - Me.LegendEntry.MarkerXOffset * Me.GetCorrectionFactor / 4
                pointY -= Me.LegendEntry.PatternsHeight / 2 * Me.WindowToMapSizeRatio + Me.LegendEntry.MarkerYOffset * Me.GetCorrectionFactor / 4

                pointElement = <use xlink:href=<%= "#" & Me.LegendEntry.ID & "SMAP" %> x=<%= pointX.ToXmlString() %> y=<%= pointY.ToXmlString() %>/>

            Case ShapeTypeEnum.ShapeTypeImageMarker
                Dim markerWidth As Double = Me.LegendEntry.Width * Me.GetCorrectionFactor
                Dim markerHeight As Double = Me.LegendEntry.Height * Me.GetCorrectionFactor
                ' The image is centred on the point.
                pointX = pointX - markerWidth / 2
                pointY = pointY - markerHeight / 2

                'create SVG code
                pointElement = <image xlink:href=<%= Me.LegendEntry.ImageUri %> width=<%= markerWidth.ToXmlString() %> height=<%= markerHeight.ToXmlString() %> x=<%= pointX.ToXmlString() %> y=<%= pointY.ToXmlString() %>/>
                'Do not use styleClass
                isStyle = False
            Case ShapeTypeEnum.ShapeTypeDiamondMarker, ShapeTypeEnum.ShapeTypeRectMarker 'shape is rectangle
                If dblSize = -1 Then
                    dblSize = Me.LegendEntry.MarkerRadius * Me.GetCorrectionFactor
                End If

                ' The square is centred on the point: size 8 at (100,50) gives x 96 and y 46.
                pointX = pointX - (dblSize / 2)
                pointY = pointY - (dblSize / 2)

                pointElement = <rect x=<%= pointX.ToXmlString() %> y=<%= pointY.ToXmlString() %> width=<%= dblSize.ToXmlString() %> height=<%= dblSize.ToXmlString() %>/>
            Case ShapeTypeEnum.ShapeTypeMultiLine
            'MultiLine simply does not make sense
            Case ShapeTypeEnum.ShapeTypePolygon
                'May not be a polygon because it is simply can't
        End Select
        ' Multipoint members skip id and class.
        If Not TypeOf Me._objGeometry Is IMultipoint Then
            If String.IsNullOrEmpty(_strID) = False Then
                pointElement.SetAttributeValue(XName.Get("id"), Me._strID)
            End If
            If isStyle = True Then
                If String.IsNullOrEmpty(LegendEntry.ID) = False Then
                    pointElement.SetAttributeValue(XName.Get("class"), LegendEntry.ClassIDForMap & "MAP")
                End If
            End If
        End If

        ' Record rotation and legend angle are combined and negated: 30 plus 15 gives
        ' rotate(-45,cx,cy) about the anchor.
        Dim angleValue As Double = (Me.RotationAngle + Me.LegendEntry.Angle) * -1
        If angleValue <> 0 Then
            pointElement.SetAttributeValue(XName.Get("transform"), "rotate(" & angleValue.ToXmlString & "," & rotateCenterX.ToXmlString & "," & rotateCenterY.ToXmlString & ")")
        End If

        Return pointElement

    End Function
    ''' <summary>
    ''' Builds a text label at the shifted point, with font flags, alignment, spacing, rotation and
    ''' size taken from the legend entry's text symbol.
    ''' </summary>
    Private Function GetTextString(ByVal objPoint As ESRI.ArcGIS.Geometry.IPoint) As XElement
        Dim objSymbol As ITextSymbol = CType(Me.LegendEntry.Symbol, ITextSymbol)
        Dim formatSymbol As IFormattedTextSymbol = TryCast(objSymbol, IFormattedTextSymbol)

        'calculate values
        Dim pointX As Double = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, objPoint.X)
        Dim pointY As Double = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, objPoint.Y)
        Dim resizeFactor As Double = 1.0

        ' A formatted symbol with a background switches the class to LTxtM and the font size to 90
        ' percent.
        Dim objClass As String = "LTxt"
        If Not formatSymbol Is Nothing AndAlso Not formatSymbol.Background Is Nothing Then
            objClass = "LTxtM"
            resizeFactor = 0.9
        End If

        'get text (eventually format the text)
        Dim strText As String = objSymbol.Text
        Dim blnBold As Boolean = objSymbol.Font.Bold
        Dim blnItalic As Boolean = objSymbol.Font.Italic
        Dim blnUnderline As Boolean = objSymbol.Font.Underline
        ' Text starting with "<" is treated as formatted markup and passed to ConvertTextFormat
        ' together with the font flags.
        If strText.StartsWith("<") Then
            strText = Helpers.AOHelpers.ConvertTextFormat(strText, blnBold, blnItalic, blnUnderline)
        End If

        'create SVG code
        Dim textElement As XElement = Nothing
        Dim lineCount As Integer = 0

        ' Text containing a CRLF is split into tspans, and MakeMultilineText reports the line
        ' count through lineCount.
        If strText.Contains(vbCrLf) = True Then
            textElement = <text class=<%= objClass %> x=<%= pointX.ToXmlString() %> y=<%= pointY.ToXmlString() %>></text>
            textElement.Add(Me.MakeMultilineText(strText, pointX, lineCount))
        Else
            textElement = <text class=<%= objClass %> x=<%= pointX.ToXmlString() %> y=<%= pointY.ToXmlString() %>><%= strText.RemoveInvalidXmlChars() %></text>
        End If
        If Not TypeOf Me._objGeometry Is IMultipoint Then
            If String.IsNullOrEmpty(_strID) = False Then
                textElement.Add(New XAttribute("id", Me._strID))
            End If
        End If
        If blnBold = True Then
            textElement.Add(New XAttribute("font-weight", "bold"))
        End If
        If blnItalic = True Then
            textElement.Add(New XAttribute("font-style", "italic"))
        End If
        If objSymbol.Font.Strikethrough = True Then
            textElement.Add(New XAttribute("text-decoration", "line-through"))
        End If
        ' With both flags set, the strikethrough value is replaced by "line-through underline".
        If blnUnderline = True Then
            textElement.SetAttributeValue(XName.Get("text-decoration"), If(objSymbol.Font.Strikethrough = True, "line-through underline", "underline"))
        End If

        Dim dx As Double = 0
        Dim dy As Double = 0
        ' For several lines, dy moves the first line up by (lines - 1) em, so 3 lines give -2em.
        ' text-anchor follows the horizontal alignment, and LTxtM labels are centred.
        If lineCount > 0 Then
            If objSymbol.HorizontalAlignment = esriTextHorizontalAlignment.esriTHACenter _
                Or (objClass = "LTxtM" And Me.GraphicShapeType = GraphicShapeEnum.GraphicShapeLabelSymbol) Then
                textElement.Add(New XAttribute("text-anchor", "middle"))
            ElseIf objSymbol.HorizontalAlignment = esriTextHorizontalAlignment.esriTHARight Then
                textElement.Add(New XAttribute("text-anchor", "end"))
            End If
            dy = (lineCount - 1) * -1


        ElseIf objClass = "LTxtM" And Me.GraphicShapeType = GraphicShapeEnum.GraphicShapeLabelSymbol Then
            textElement.Add(New XAttribute("text-anchor", "middle"))
        End If

        ' Vertical centring adds 0.4em, so one line gets dy 0.4em and three lines get -1.6em.
        If objSymbol.VerticalAlignment = esriTextVerticalAlignment.esriTVACenter Or (objClass = "LTxtM" And Me.GraphicShapeType = GraphicShapeEnum.GraphicShapeLabelSymbol) Then
            dx += -0.1F
            dy += 0.4F
        End If
        If dy <> 0 Then
            textElement.Add(New XAttribute("dy", dy.ToXmlString & "em"))
        End If

        ' Letter spacing is CharacterSpacing / 20 * correction factor, rounded away from zero: 100
        ' with factor 0.5 gives 2.5, written as 3px. A value of exactly 1 is treated as no
        ' spacing.
        If formatSymbol IsNot Nothing Then
            Dim charSpacing As Integer = 0
            If formatSymbol.CharacterSpacing <> 1 Then
                charSpacing = CInt(Math.Round(formatSymbol.CharacterSpacing / 20 * Me.GetCorrectionFactor, 0, MidpointRounding.AwayFromZero))
            End If
            If charSpacing <> 0 Then
                textElement.Add(New XAttribute("letter-spacing", charSpacing & "px"))
            End If
        End If


        Dim groupTransformation As XAttribute = Nothing
        ' Labels that are not horizontal turn by the negated record angle about their anchor.
        If Not Me.IsAngleHorizontal Then
            groupTransformation = New XAttribute("transform", "rotate(" & (Me.RotationAngle * -1).ToXmlString & "," & pointX.ToXmlString & "," & pointY.ToXmlString & ")")
            textElement.Add(groupTransformation)
        End If

        ' The font size is the symbol size times the correction factor and the background resize
        ' factor.
        textElement.Add(New XAttribute("font-size", (objSymbol.Size * Me.GetCorrectionFactor * resizeFactor).ToXmlString & "px"))


        Return textElement
    End Function
    ''' <summary>
    ''' Splits on CR alone; the LF left at the start of later lines is removed by Trim, so "A" CRLF
    ''' "B" gives "A" and "B". Each tspan restarts at the left anchor, later ones drop by 1em, and
    ''' intLineCount receives the number of pieces, empty ones included.
    ''' </summary>
    Private Function MakeMultilineText(ByVal strText As String, ByVal dblLeftAnchor As Double, ByRef intLineCount As Integer) As List(Of XElement)
        Dim sLines() As String = strText.Split(Chr(13))
        Dim tSPElements As New List(Of XElement)
        Dim blnFirst As Boolean = True
        For Each sLine As String In sLines
            If blnFirst = True Then
                Dim tSPElement As XElement = <tspan x=<%= dblLeftAnchor.ToXmlString() %>><%= sLine.Trim %></tspan>
                tSPElements.Add(tSPElement.CleanUpNS())
                blnFirst = False
            Else
                Dim tSPElement As XElement = <tspan x=<%= dblLeftAnchor.ToXmlString() %> dy="1em"><%= sLine.Trim %></tspan>
                tSPElements.Add(tSPElement.CleanUpNS())
            End If
        Next
        intLineCount = sLines.Count
        Return tSPElements
    End Function
    Private Function IsAngleHorizontal() As Boolean
        ' Exact comparisons only, so 720 or 359.9 count as rotated.
        Return Me.RotationAngle = 0 Or Me.RotationAngle = 360 Or Me.RotationAngle = -360
    End Function
    Friend Shared Function JsStringContent(ByVal value As String) As String
        If value Is Nothing Then Return String.Empty
        Dim sb As New StringBuilder(value.Length)
        For Each c As Char In value
            If c = "\"c OrElse c = "'"c OrElse c = """"c OrElse c = "<"c OrElse c = ">"c OrElse c = "&"c OrElse c = "%"c _
                OrElse AscW(c) < 32 OrElse c = ChrW(&H2028) OrElse c = ChrW(&H2029) Then
                sb.Append("\u").Append(AscW(c).ToString("x4"))
            Else
                sb.Append(c)
            End If
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' i selects the form: -1 gives a standalone text element for one character, 0 an empty text
    ''' container for several characters, and higher values a tspan for one of them.
    ''' </summary>
    Private Function GetTextMarkerString(ByVal objPoint As ESRI.ArcGIS.Geometry.IPoint, ByVal objCharacter As Symbols.Character, ByVal i As Long) As XElement
        'rotate text
        Dim angleValue As Double = objCharacter.Angle
        Dim pointX As Double = MVParser.ShiftXPoint(Me._dblLeftOffset, Me._intPrecision, objPoint.X)
        Dim pointY As Double = MVParser.ShiftyPoint(Me._dblTopOffset, Me._intPrecision, objPoint.Y)
        Dim lstStyles As Dictionary(Of String, String) = New Dictionary(Of String, String)
        ' With ColorInCode, the character's own styles become attributes.
        If Me.LegendEntry.ColorInCode = True Then
            lstStyles = objCharacter.GetCSSStyles("map")
        End If

        Dim trasformation As XAttribute = Nothing
        ' This rotation transform is attached only to the container (i = 0).
        If Me.RotationAngle <> 0 And Me.RotationAngle <> 360 And Me.RotationAngle <> -360 Then
            trasformation = New XAttribute("transform", "rotate(" & Me.RotationAngle.ToXmlString() & "," & pointX.ToXmlString() & "," & pointY.ToXmlString() & ")")
        End If

        'calculate markerCharString with symbol characters
        pointX = pointX + objCharacter.XOffset * Me.GetCorrectionFactor
        pointY = pointY + objCharacter.YOffset * Me.GetCorrectionFactor

        Dim tElement As XElement = Nothing
        If i = -1 Then
            ' A standalone character turns by its own angle plus the record's rotation, written as
            ' the text rotate attribute, which turns the glyph.
            angleValue = angleValue + Me.RotationAngle
            tElement = <text font-family=<%= objCharacter.FontFamily %> x=<%= pointX.ToXmlString() %> y=<%= pointY.ToXmlString() %>><%= Convert.ToChar(objCharacter.CharIndex) %></text>
            If Not TypeOf Me._objGeometry Is IMultipoint Then
                If Not String.IsNullOrEmpty(objCharacter.ID) Then
                    lstStyles.Add("class", objCharacter.ID & "MAP")
                End If
                If Not String.IsNullOrEmpty(_strID) Then
                    lstStyles.Add("id", Me._strID)
                End If
            End If
            If angleValue <> 0 And angleValue <> 360 And angleValue <> -360 Then
                lstStyles.Add("rotate", angleValue.ToXmlString())
            End If

        ElseIf i = 0 Then
            'create SVG code
            tElement = <text/>
            If Not TypeOf Me._objGeometry Is IMultipoint Then
                If String.IsNullOrEmpty(_strID) = False Then
                    lstStyles.Add("id", Me._strID)
                End If
            End If
            If trasformation IsNot Nothing Then
                tElement.Add(trasformation)
            End If


        Else
            tElement = <tspan font-family=<%= objCharacter.FontFamily %> x=<%= pointX.ToXmlString() %> y=<%= pointY.ToXmlString() %>><%= Convert.ToChar(objCharacter.CharIndex) %></tspan>

            If Not TypeOf Me._objGeometry Is IMultipoint Then
                If Not String.IsNullOrEmpty(objCharacter.ID) Then
                    lstStyles.Add("class", objCharacter.ID & "MAP")
                End If
            End If
            If angleValue <> 0 And angleValue <> 360 And angleValue <> -360 Then
                lstStyles.Add("rotate", angleValue.ToXmlString())
            End If
            ' Any font-size from the character styles is replaced by the character size times the
            ' correction factor.
            If lstStyles.ContainsKey("font-size") Then
                lstStyles.Remove("font-size")
            End If
            lstStyles.Add("font-size", (objCharacter.FontSize * Me.GetCorrectionFactor).ToXmlString & "px")

        End If
        For Each strStyle As KeyValuePair(Of String, String) In lstStyles
            ' Style entries with an empty key are skipped.
            If String.IsNullOrEmpty(strStyle.Key) = False Then
                tElement.Add(New XAttribute(XName.Get(strStyle.Key), strStyle.Value))
            End If
        Next
        Return tElement

    End Function
    ''' <summary>
    ''' Chooses the link form in order. Text with "@" and no slash or backslash becomes a mailto
    ''' link. Otherwise text containing "js:" loses its first three characters through Mid and runs
    ''' on the parent: "js:foo()" gives "javascript:parent.foo()". Anything else opens mv_showWindow
    ''' with backslashes turned to slashes. Empty text returns Nothing, so nothing is wrapped.
    ''' </summary>
    Private Function GetHyperlinkElement() As XElement
        If Not String.IsNullOrEmpty(Me.HyperlinkText) Then
            If Me.HyperlinkText.Contains("@") = True And Not Me.HyperlinkText.Contains("/") And Not Me.HyperlinkText.Contains("\") Then
                'create SVG code
                Dim anchorElement As XElement = <a xlink:href=<%= "mailto:" & Me.HyperlinkText %> focusHighlight="none"/>
                Return anchorElement.CleanUpNS()
            ElseIf Me.HyperlinkText.Contains("js:") = True Then
                'create SVG code
                Dim anchorElement As XElement = <a xlink:href=<%= "javascript:parent." & Mid(Me.HyperlinkText, 4) %> focusHighlight="none"/>
                Return anchorElement.CleanUpNS()
            Else
                'create SVG code
                Dim anchorElement As XElement = <a xlink:href=<%= "javascript:mv_showWindow('" & JsStringContent(Me.HyperlinkText.Replace("\", "/")) & "')" %> focusHighlight="none"/>
                Return anchorElement.CleanUpNS()
            End If
        Else
            Return Nothing
        End If


    End Function
    Private Function GetGeometryElementAsSvg() As XElement

        ' Chooses the element by geometry type. Types not listed return Nothing.
        Select Case Me._objGeometry.GeometryType
            Case esriGeometryType.esriGeometryPolyline, _
                esriGeometryType.esriGeometryPolygon
                'create path node
                If Me.LegendEntry.ShapeType = ShapeTypeEnum.ShapeTypeMultiLine Then
                    'for multiLines (outline) an additional g Node and for each symbol an own use node
                    Dim strPathID As String = Me._strID.Replace("rec", "path")
                    ' The path id is the record id with "rec" replaced, so "rec15" becomes
                    ' "path15". The path sits in defs, and the use elements draw it once per
                    ' sub-entry.
                    Dim gElement As XElement = <g><defs><%= Me.GetPathElement(strPathID) %></defs><%= Me.GetUseElements(strPathID).Select(Function(useEle) useEle) %></g>
                    If Not String.IsNullOrEmpty(Me._strID) Then
                        gElement.Add(New XAttribute("id", Me._strID))
                    End If

                    Return gElement

                Else

                    Return Me.GetPathElement(Me._strID)


                End If
            Case esriGeometryType.esriGeometryMultipoint
                ' A multipoint becomes a group that carries the id and class its members leave
                ' out.
                Dim gElement As XElement = <g><%= Me.GetMultiPointElements().Select(Function(multiPoint) multiPoint) %></g>
                If Not String.IsNullOrEmpty(Me._strID) Then
                    gElement.Add(New XAttribute("id", Me._strID))
                End If
                If Not String.IsNullOrEmpty(LegendEntry.ID) Then
                    gElement.Add(New XAttribute("class", LegendEntry.ClassIDForMap & "MAP"))
                End If

                Return gElement

            Case esriGeometryType.esriGeometryPoint
                ' Point records draw a chart or, for other shape types, a marker or text.
                If Me.LegendEntry.ShapeType = ShapeTypeEnum.ShapeTypeChart Then
                    Return Me.GetChartElement(Me._strID)
                Else
                    Return Me.GetPointElement(Nothing)
                End If
            Case Else
                Return Nothing
        End Select

    End Function
    ''' <summary>
    ''' Adds the one fill or stroke entry for the shape type. Polygons and charts get fill, with
    ''' url(#IDMAP) for hatching, picture and gradient styles. Lines get stroke, with a url only for
    ''' picture styles. Text and markers get the fill colour, and use markers get a fill url.
    ''' Existing keys are kept, and unlisted shape types add nothing.
    ''' </summary>
    Private Sub AddStylesNeededByMouseover(ByVal lstStyles As Dictionary(Of String, String))

        Dim styleName As String = String.Empty
        Dim styleValue As String = String.Empty

        Select Case Me.LegendEntry.ShapeType
            Case ShapeTypeEnum.ShapeTypeChart, ShapeTypeEnum.ShapeTypePolygon
                styleName = "fill"
                Select Case Me.LegendEntry.SymbolStyle
                    Case SymbolStyleeEnum.SymbolStyleHatching, SymbolStyleeEnum.SymbolStylePicture, _
                        SymbolStyleeEnum.SymbolStyleGradient
                        styleValue = "url(#" & LegendEntry.ID & "MAP)"
                    Case Else
                        styleValue = LegendEntry.FillColor
                End Select

            Case ShapeTypeEnum.ShapeTypeSingleLine,
                ShapeTypeEnum.ShapeTypeMultiLine
                styleName = "stroke"
                If LegendEntry.SymbolStyle = SymbolStyleeEnum.SymbolStylePicture Then
                    styleValue = "url(#" & LegendEntry.ID & "MAP)"
                Else
                    styleValue = LegendEntry.StrokeColor
                End If

            Case ShapeTypeEnum.ShapeTypeText
                styleValue = LegendEntry.FillColor
                styleName = "fill"
            Case ShapeTypeEnum.ShapeTypeTextMarker
                styleValue = LegendEntry.FillColor
                styleName = "fill"
            Case ShapeTypeEnum.ShapeTypeCircleMarker
                styleValue = LegendEntry.FillColor
                styleName = "fill"
            Case ShapeTypeEnum.ShapeTypeRectMarker
                styleValue = LegendEntry.FillColor
                styleName = "fill"
            Case ShapeTypeEnum.ShapeTypeDiamondMarker
                styleValue = LegendEntry.FillColor
                styleName = "fill"
            Case ShapeTypeEnum.ShapeTypeUseMarker
                styleValue = "url(#" & LegendEntry.ID & "MAP)"
                styleName = "fill"
        End Select

        If Not String.IsNullOrEmpty(styleName) AndAlso Not lstStyles.ContainsKey(styleName) Then
            lstStyles.Add(styleName, styleValue)
        End If

    End Sub
    ''' <summary>
    ''' Collects attributes in order: legend styles, colour, opacity, pointer-events, stroke width,
    ''' font size and proportional overrides. Later steps may remove and replace earlier keys, so
    ''' the order matters.
    ''' </summary>
    Private Function GetCodeStyles() As Dictionary(Of String, String)
        Dim lstStyles As Dictionary(Of String, String) = New Dictionary(Of String, String)
        If Me.LegendEntry.StyleInCode Then
            lstStyles = Me.LegendEntry.GetStylesAsList()
        End If
        If Me.LegendEntry.ColorInCode Then
            Me.AddStylesNeededByMouseover(lstStyles)
        End If

        ' Below full opacity, symbols other than lines with a visible fill get fill-opacity, and
        ' pictures also get opacity. Lines with a visible stroke get stroke-opacity. Existing keys
        ' are kept.
        If Me.Opacity < 1 Then
            If Not Me.LegendEntry.SymbolElement = SymbolElementEnum.SymbolElementLine Then
                If Not Me.LegendEntry.FillOpacity = 0 AndAlso lstStyles.ContainsKey("fill-opacity") = False Then
                    If Me.LegendEntry.SymbolElement = SymbolElementEnum.SymbolElementPicture Then
                        lstStyles.Add("opacity", Me.Opacity.ToXmlString())
                    End If
                    lstStyles.Add("fill-opacity", Me.Opacity.ToXmlString())
                End If
            Else
                If Not Me.LegendEntry.StrokeOpacity = 0 AndAlso lstStyles.ContainsKey("stroke-opacity") = False Then
                    lstStyles.Add("stroke-opacity", Me.Opacity.ToXmlString())
                End If
            End If
        End If

        ' Without table, maptip or hyperlink, two cases get pointer-events none. One is a non-line
        ' outline shape: no fill, a visible stroke of non-zero width, and not a text marker. The
        ' other is a line whose stroke is invisible.
        If Me.HasTable = False And String.IsNullOrEmpty(Me.MaptipText) And String.IsNullOrEmpty(Me.HyperlinkText) Then
            If Not Me.LegendEntry.SymbolElement = SymbolElementEnum.SymbolElementLine And Me.LegendEntry.FillOpacity = 0 And Not Me.LegendEntry.StrokeOpacity = 0 _
            And Not Me.LegendEntry.StrokeWidth = 0 And Not Me.LegendEntry.ShapeType = ShapeTypeEnum.ShapeTypeTextMarker Then
                If lstStyles.ContainsKey("pointer-events") = False Then
                    lstStyles.Add("pointer-events", "none")
                End If
            End If
            If Me.LegendEntry.SymbolElement = SymbolElementEnum.SymbolElementLine And Me.LegendEntry.StrokeOpacity = 0 Then
                If lstStyles.ContainsKey("pointer-events") = False Then
                    lstStyles.Add("pointer-events", "none")
                End If
            End If
        End If

        ' Example: StrokeWidth 2, window ratio 1.5 and reference ratio 2 give 6, which is then
        ' capped at MaxStrokeWidth.
        If Me.LegendEntry.StrokeWidthInCode AndAlso lstStyles.ContainsKey("stroke-width") = False Then
            Dim strokeWidth As Double = Math.Min(ConvertHelpers.RoundPreventZero(Me.LegendEntry.StrokeWidth * Me.GetCorrectionFactor, Me._intPrecision), Constants.MaxStrokeWidth)
            lstStyles.Add("stroke-width", strokeWidth.ToXmlString())
        End If
        If Me.LegendEntry.ShapeType = ShapeTypeEnum.ShapeTypeTextMarker Then
            If Me.LegendEntry.MarkerCharacters.Count = 1 Then
                Dim objCharacter As Symbols.Character = Me.LegendEntry.MarkerCharacters.Item(0)
                If lstStyles.ContainsKey("font-size") = False Then
                    lstStyles.Add("font-size", (objCharacter.FontSize * Me.GetCorrectionFactor).ToXmlString & "px")
                End If
            End If

            ' With several characters, the shared fill or stroke is removed so that each tspan's
            ' own class or styles colour it.
            If Me.LegendEntry.MarkerCharacters.Count > 1 Then
                If Me.LegendEntry.SymbolElement = SymbolElementEnum.SymbolElementLine Then
                    If lstStyles.ContainsKey("stroke") Then
                        lstStyles.Remove("stroke")
                    End If
                Else
                    If lstStyles.ContainsKey("fill") Then
                        lstStyles.Remove("fill")
                    End If
                End If
            End If
        End If

        If Me.LegendEntry.ShapeType = ShapeTypeEnum.ShapeTypeImageMarker Then
            lstStyles.Add("image-rendering", "optimizeSpeed")
        End If

        ' Proportional types overwrite stroke-width. Distance symbols get twice ProportionalValue
        ' and width symbols get ProportionalValue, both capped. Exclusion symbols get the legend
        ' width times the correction factor, capped. PropSymbol recomputes the width for lines and
        ' the font size for single-character text markers.
        Select Case Me.GraphicShapeType
            Case GraphicShapeEnum.GraphicShapePropSymbol
                Select Case Me.LegendEntry.ShapeType
                    Case ShapeTypeEnum.ShapeTypeMultiLine, ShapeTypeEnum.ShapeTypeSingleLine
                        If lstStyles.ContainsKey("stroke-width") = True Then
                            lstStyles.Remove("stroke-width")
                        End If
                        Dim strokeWidth As Double = Math.Min(Helpers.ConvertHelpers.RoundPreventZero(Me.LegendEntry.StrokeWidth * Me.GetCorrectionFactor, Me._intPrecision), Constants.MaxStrokeWidth)
                        lstStyles.Add("stroke-width", strokeWidth.ToXmlString)
                    Case ShapeTypeEnum.ShapeTypeTextMarker
                        If lstStyles.ContainsKey("font-size") Then
                            lstStyles.Remove("font-size")
                        End If
                        If Me.LegendEntry.MarkerCharacters.Count = 1 Then
                            Dim objCharacter As Symbols.Character = Me.LegendEntry.MarkerCharacters.Item(0)
                            lstStyles.Add("font-size", (objCharacter.FontSize * Me.GetCorrectionFactor).ToXmlString & "px")
                        End If

                End Select
            Case GraphicShapeEnum.GraphicShapePropDistanceSymbol
                Dim strokewidth As Double = Me.ProportionalValue * 2
                If lstStyles.ContainsKey("stroke-width") = True Then
                    lstStyles.Remove("stroke-width")
                End If
                strokewidth = Math.Min(strokewidth, Constants.MaxStrokeWidth)
                lstStyles.Add("stroke-width", strokewidth.ToXmlString)

            Case GraphicShapeEnum.GraphicShapePropWidthSymbol
                'filter out too big stroke-widths
                If lstStyles.ContainsKey("stroke-width") = True Then
                    lstStyles.Remove("stroke-width")
                End If
                Dim theStrokeWidth As Double = Math.Min(Me.ProportionalValue, Constants.MaxStrokeWidth)

                lstStyles.Add("stroke-width", theStrokeWidth.ToXmlString)


            Case GraphicShapeEnum.GraphicShapePropExclusionSymbol
                Dim strokewidth As Double = Math.Min(ConvertHelpers.RoundPreventZero(Me.LegendEntry.StrokeWidth * Me.GetCorrectionFactor, Me._intPrecision), Constants.MaxStrokeWidth)
                If lstStyles.ContainsKey("stroke-width") = True Then
                    lstStyles.Remove("stroke-width")
                End If

                lstStyles.Add("stroke-width", strokewidth.ToXmlString)
        End Select

        Return lstStyles
    End Function
    ''' <summary>
    ''' Handles only polylines and polygons; other geometries stay as they are. Generalize and
    ''' Smooth change the geometry in place, so a clone is kept first. If the result is empty or has
    ''' an empty envelope, the clone is put back and the record keeps a drawable geometry.
    ''' </summary>
    Friend Sub SimplifyGeometry(ByVal simplificationMode As GeoSimplificationEnum, ByVal simplificationValue As Double)
        Select Case Me._objGeometry.GeometryType
            Case esriGeometryType.esriGeometryPolyline, esriGeometryType.esriGeometryPolygon
                Dim origGeometry As IGeometry = CType(CType(Me._objGeometry, IClone).Clone, IGeometry)
                Me.CountVertices(Me._objGeometry)
                If Me._objGeometry.GeometryType = esriGeometryType.esriGeometryPolyline Then
                    Dim objPolyline As IPolyline = CType(Me._objGeometry, IPolyline)
                    If simplificationMode = GeoSimplificationEnum.GeoSimplificationGeneralize Then
                        objPolyline.Generalize(simplificationValue)
                    ElseIf simplificationMode = GeoSimplificationEnum.GeoSimplificationSmooth Then
                        objPolyline.Smooth(simplificationValue)
                    End If
                ElseIf Me._objGeometry.GeometryType = esriGeometryType.esriGeometryPolygon Then
                    Dim objPolygon As IPolygon = CType(Me._objGeometry, IPolygon)
                    If simplificationMode = GeoSimplificationEnum.GeoSimplificationGeneralize Then
                        objPolygon.Generalize(simplificationValue)
                    ElseIf simplificationMode = GeoSimplificationEnum.GeoSimplificationSmooth Then
                        objPolygon.Smooth(simplificationValue)
                    End If
                End If
                If Me._objGeometry.IsEmpty Then
                    Me._objGeometry = origGeometry
                End If
                If Me._objGeometry.Envelope.IsEmpty Then
                    Me._objGeometry = origGeometry
                End If
                Me.CountVertices(Me._objGeometry)
        End Select
    End Sub
    ''' <summary>
    ''' The geometry must implement IPointCollection, or the cast throws.
    ''' </summary>
    Private Function CountVertices(ByVal objGeometry As IGeometry) As Integer
        Return CType(objGeometry, IPointCollection).PointCount
    End Function
    ''' <summary>
    ''' Example: window ratio 1.5 and reference ratio 2 give 3. If either ratio is still 0, every
    ''' size scaled by this factor becomes 0.
    ''' </summary>
    Private Function GetCorrectionFactor() As Double
        Return Me.WindowToMapSizeRatio * Me.ReferenceScaleRatio
    End Function
End Class


End Namespace

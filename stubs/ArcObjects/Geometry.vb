' Stand-in for ArcObjects (part of the host ArcMap), not the real library: geometries as plain coordinates. There is no
' geometry engine: curves are sampled to straight pieces where a computation needs them, and Project leaves coordinates as they are.
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Geometry

    ''' <summary>
    ''' Imitates the ArcObjects geometry types over plain x,y lists. Every geometry reduces its
    ''' shape to lists of points through Flat, and the shared base computes emptiness, envelopes,
    ''' equality, relations and clipping from those lists. Clipped or generalized results go back in
    ''' through Rebuild. Segments get their points by sampling PointAt, paths and rings chain the
    ''' samples of their segments, and polylines and polygons hold lists of such parts, so any
    ''' result that passes through Rebuild is made only of straight lines.
    ''' </summary>
    Public Enum esriGeometryType
        esriGeometryNull = 0
        esriGeometryPoint = 1
        esriGeometryMultipoint = 2
        esriGeometryPolyline = 3
        esriGeometryPolygon = 4
        esriGeometryEnvelope = 5
        esriGeometryPath = 6
        esriGeometryMultiPatch = 9
        esriGeometryRing = 11
        esriGeometryLine = 13
        esriGeometryCircularArc = 14
        esriGeometryBezier3Curve = 15
        esriGeometryEllipticArc = 16
        esriGeometryBag = 17
    End Enum

    Public Enum esriGeometryDimension
        esriGeometryNoDimension = -1
        esriGeometry0Dimension = 1
        esriGeometry1Dimension = 2
        esriGeometry2Dimension = 4
        esriGeometry3Dimension = 6
    End Enum

    Public Enum esriSegmentExtension
        esriNoExtension = 0
    End Enum

#Region "Interfaces"
    Public Interface ISpatialReference
        ReadOnly Property Name As String
        ReadOnly Property FactoryCode As Integer
    End Interface

    Public Interface IUnknownCoordinateSystem
        Inherits ISpatialReference
    End Interface

    Public Interface ITransformation
    End Interface

    Public Interface IQueryGeometry
    End Interface

    Public Interface IGeometry
        ReadOnly Property GeometryType As esriGeometryType
        ReadOnly Property IsEmpty As Boolean
        ReadOnly Property Envelope As IEnvelope
        Property SpatialReference As ISpatialReference
        Sub Project(newReferenceSystem As ISpatialReference)
    End Interface

    Public Interface IPoint
        Inherits IGeometry
        Property X As Double
        Property Y As Double
    End Interface

    Public Interface IEnvelope
        Inherits IGeometry
        Property XMin As Double
        Property YMin As Double
        Property XMax As Double
        Property YMax As Double
        Property Width As Double
        Property Height As Double
        ReadOnly Property LowerLeft As IPoint
        Sub Intersect(inEnvelope As IEnvelope)
    End Interface

    Public Interface IMultipoint
        Inherits IGeometry
    End Interface

    Public Interface ICurve
        Inherits IGeometry
        ReadOnly Property FromPoint As IPoint
        ReadOnly Property ToPoint As IPoint
        ReadOnly Property IsClosed As Boolean
        Sub QueryPoint(extension As esriSegmentExtension, distanceAlongCurve As Double, asRatio As Boolean, outPoint As IPoint)
    End Interface

    Public Interface ISegment
        Inherits ICurve
    End Interface

    Public Interface ILine
        Inherits ISegment
        Shadows Property FromPoint As IPoint
        Shadows Property ToPoint As IPoint
        ReadOnly Property Angle As Double
    End Interface

    Public Interface ICircularArc
        Inherits ISegment
        ReadOnly Property IsPoint As Boolean
        ReadOnly Property IsLine As Boolean
        ReadOnly Property CenterPoint As IPoint
        ReadOnly Property Radius As Double
        ReadOnly Property CentralAngle As Double
        ReadOnly Property IsCounterClockwise As Boolean
        Sub QueryCoordsByAngle(center As IPoint, ByRef fromAngle As Double, ByRef centralAngle As Double, ByRef radius As Double)
    End Interface

    Public Interface IEllipticArc
        Inherits ISegment
        ReadOnly Property IsPoint As Boolean
        ReadOnly Property IsLine As Boolean
        ReadOnly Property CentralAngle As Double
        Sub QueryCoords(ByRef isCircular As Boolean, center As IPoint, fromPoint As IPoint, toPoint As IPoint, ByRef rotationAngle As Double,
                        ByRef minorMajorRatio As Double, ByRef isCounterClockwise As Boolean, ByRef isMinor As Boolean)
        Sub GetAxes(ByRef semiMajor As Double, ByRef semiMinor As Double, ByRef minorMajorRatio As Double)
    End Interface

    Public Interface IBezierCurve
        Inherits ISegment
        Sub QueryCoord(index As Integer, outPoint As IPoint)
    End Interface

    Public Interface ISegmentCollection
        ReadOnly Property SegmentCount As Integer
        ReadOnly Property Segment(index As Integer) As ISegment
        Sub AddSegment(inSegment As ISegment)
    End Interface

    Public Interface IPointCollection
        ReadOnly Property PointCount As Integer
        ReadOnly Property Point(index As Integer) As IPoint
        Sub AddPoint(inPoint As IPoint)
    End Interface

    Public Interface IGeometryCollection
        ReadOnly Property GeometryCount As Integer
        ReadOnly Property Geometry(index As Integer) As IGeometry
        Sub AddGeometry(inGeometry As IGeometry)
    End Interface

    Public Interface IRing
        Inherits ICurve
    End Interface

    Public Interface IPolycurve
        Inherits ICurve
        Sub Generalize(maxAllowableOffset As Double)
        Sub Smooth(maxAllowableOffset As Double)
    End Interface

    Public Interface IPolyline
        Inherits IPolycurve
    End Interface

    Public Interface IPolygon
        Inherits IPolycurve
    End Interface

    Public Interface IArea
        ReadOnly Property Centroid As IPoint
        ReadOnly Property LabelPoint As IPoint
    End Interface

    Public Interface ITopologicalOperator
        Sub Simplify()
        Function Intersect(other As IGeometry, resultDimension As esriGeometryDimension) As IGeometry
        Sub Clip(clipperEnvelope As IEnvelope)
    End Interface

    Public Interface IRelationalOperator
        Function Within(other As IGeometry) As Boolean
        Function Crosses(other As IGeometry) As Boolean
        Function Overlaps(other As IGeometry) As Boolean
        Function Contains(other As IGeometry) As Boolean
    End Interface
#End Region

#Region "Spatial references"
    Public Class SpatialReferenceClass
        Implements ISpatialReference
        Public Sub New(name As String, factoryCode As Integer)
            Me.Name = name
            Me.FactoryCode = factoryCode
        End Sub
        Public ReadOnly Property Name As String Implements ISpatialReference.Name
        Public ReadOnly Property FactoryCode As Integer Implements ISpatialReference.FactoryCode
    End Class

    Public Class UnknownCoordinateSystemClass
        Inherits SpatialReferenceClass
        Implements IUnknownCoordinateSystem
        Public Sub New()
            MyBase.New("Unknown", 0)
        End Sub
    End Class
#End Region

    Friend Module GeometryMath
        Friend Function Between(a As IPoint, b As IPoint, t As Double) As IPoint
            Return New PointClass(a.X + t * (b.X - a.X), a.Y + t * (b.Y - a.Y))
        End Function

        Friend Function Distance(a As IPoint, b As IPoint) As Double
            Return Math.Sqrt((b.X - a.X) ^ 2 + (b.Y - a.Y) ^ 2)
        End Function

        Friend Function Copy(p As IPoint) As IPoint
            Return If(p Is Nothing, Nothing, New PointClass(p.X, p.Y))
        End Function

        Friend Sub SetCoords(target As IPoint, source As IPoint)
            If target Is Nothing Then Return
            target.X = source.X
            target.Y = source.Y
        End Sub

        ''' <summary>Even-odd rule; each ring is taken as closed.</summary>
        Friend Function Inside(p As IPoint, rings As List(Of List(Of IPoint))) As Boolean
            Dim result As Boolean = False
            For Each ring As List(Of IPoint) In rings
                For i As Integer = 0 To ring.Count - 1
                    Dim a As IPoint = ring(i), b As IPoint = ring((i + 1) Mod ring.Count)
                    If (a.Y > p.Y) <> (b.Y > p.Y) AndAlso p.X < a.X + (p.Y - a.Y) * (b.X - a.X) / (b.Y - a.Y) Then result = Not result
                Next
            Next
            Return result
        End Function
    End Module

    ''' <summary>
    ''' What all geometries share. Flat gives the parts as point lists (curves sampled); envelope, emptiness, equality,
    ''' the relations and clipping are computed from it, and Rebuild puts clipped or generalized parts back.
    ''' </summary>
    Public MustInherit Class GeometryBase
        Implements IGeometry, IClone, IRelationalOperator, ITopologicalOperator

        Protected Sub New(type As esriGeometryType)
            GeometryType = type
        End Sub

        Public ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference
        Friend MustOverride Function Flat() As List(Of List(Of IPoint))
        Public MustOverride Function Clone() As IClone Implements IClone.Clone

        ''' <summary>Replaces the coordinates by the given parts, joined by straight lines.</summary>
        Friend Overridable Sub Rebuild(parts As List(Of List(Of IPoint)))
            Throw New NotSupportedException("No topological operation on a " & GeometryType.ToString())
        End Sub

        Friend ReadOnly Property Dimension As Integer
            Get
                Select Case GeometryType
                    Case esriGeometryType.esriGeometryPoint, esriGeometryType.esriGeometryMultipoint : Return 0
                    Case esriGeometryType.esriGeometryPolygon, esriGeometryType.esriGeometryEnvelope, esriGeometryType.esriGeometryRing : Return 2
                End Select
                Return 1
            End Get
        End Property

        Private Function AllPoints() As List(Of IPoint)
            Return Flat().SelectMany(Function(part) part).ToList()
        End Function

        Public ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty
            Get
                Return AllPoints().Count = 0
            End Get
        End Property

        ''' <summary>A new envelope around all points; empty for an empty geometry.</summary>
        Public ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
            Get
                Dim result As New EnvelopeClass With {.SpatialReference = SpatialReference}
                result.Rebuild(Flat())
                Return result
            End Get
        End Property

        ''' <summary>
        ''' In ArcObjects, Project transforms the coordinates from the old system into the new one;
        ''' here only the SpatialReference property changes.
        ''' </summary>
        Public Sub Project(newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            SpatialReference = newReferenceSystem
        End Sub

        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Dim geometry As GeometryBase = TryCast(other, GeometryBase)
            If geometry Is Nothing OrElse geometry.GeometryType <> GeometryType Then Return False
            Dim mine As List(Of IPoint) = AllPoints(), theirs As List(Of IPoint) = geometry.AllPoints()
            Return mine.Count = theirs.Count AndAlso mine.Zip(theirs, Function(a, b) a.X = b.X AndAlso a.Y = b.Y).All(Function(same) same)
        End Function

        ''' <summary>All points lie inside other: inside its rings for an area, else inside its envelope.</summary>
        Public Function Within(other As IGeometry) As Boolean Implements IRelationalOperator.Within
            Dim points As List(Of IPoint) = AllPoints()
            If points.Count = 0 OrElse other Is Nothing OrElse other.IsEmpty Then Return False
            Dim area As GeometryBase = TryCast(other, GeometryBase)
            If area IsNot Nothing AndAlso area.Dimension = 2 AndAlso TypeOf other IsNot IEnvelope Then
                Dim rings As List(Of List(Of IPoint)) = area.Flat()
                Return points.All(Function(p) Inside(p, rings))
            End If
            Dim e As IEnvelope = other.Envelope
            Return points.All(Function(p) p.X >= e.XMin AndAlso p.X <= e.XMax AndAlso p.Y >= e.YMin AndAlso p.Y <= e.YMax)
        End Function

        ''' <summary>The envelopes meet and this geometry is not within other.</summary>
        Public Function Crosses(other As IGeometry) As Boolean Implements IRelationalOperator.Crosses
            Dim a As IEnvelope = Envelope, b As IEnvelope = other.Envelope
            Return Not a.IsEmpty AndAlso Not b.IsEmpty AndAlso a.XMin <= b.XMax AndAlso b.XMin <= a.XMax AndAlso
                a.YMin <= b.YMax AndAlso b.YMin <= a.YMax AndAlso Not Within(other)
        End Function

        ''' <summary>
        ''' In ArcObjects, Overlaps is a separate relation between geometries of the same dimension
        ''' whose shared part has that dimension and differs from both. Here it is the same envelope
        ''' test as Crosses.
        ''' </summary>
        Public Function Overlaps(other As IGeometry) As Boolean Implements IRelationalOperator.Overlaps
            Return Crosses(other)
        End Function

        Public Function Contains(other As IGeometry) As Boolean Implements IRelationalOperator.Contains
            Return DirectCast(other, IRelationalOperator).Within(Me)
        End Function

        ''' <summary>The coordinates are kept as they are.</summary>
        Public Sub Simplify() Implements ITopologicalOperator.Simplify
        End Sub

        ''' <summary>A copy clipped to the envelope of other.</summary>
        Public Function Intersect(other As IGeometry, resultDimension As esriGeometryDimension) As IGeometry Implements ITopologicalOperator.Intersect
            Dim result As ITopologicalOperator = DirectCast(Clone(), ITopologicalOperator)
            result.Clip(other.Envelope)
            Return DirectCast(result, IGeometry)
        End Function

        ''' <summary>Points outside are dropped, lines are cut at the sides, rings are clipped side by side.</summary>
        Public Sub Clip(clipperEnvelope As IEnvelope) Implements ITopologicalOperator.Clip
            Dim e As IEnvelope = clipperEnvelope
            Dim parts As New List(Of List(Of IPoint))
            For Each part As List(Of IPoint) In Flat()
                Select Case Dimension
                    Case 0 : parts.Add(part.Where(Function(p) p.X >= e.XMin AndAlso p.X <= e.XMax AndAlso p.Y >= e.YMin AndAlso p.Y <= e.YMax).ToList())
                    Case 1 : parts.AddRange(ClipLine(part, e))
                    Case Else : parts.Add(ClipRing(part, e))
                End Select
            Next
            Rebuild(parts)
        End Sub

        ' Liang-Barsky on each straight piece; consecutive inside pieces stay one part.
        Private Shared Function ClipLine(line As List(Of IPoint), e As IEnvelope) As List(Of List(Of IPoint))
            Dim result As New List(Of List(Of IPoint))
            Dim current As List(Of IPoint) = Nothing
            For i As Integer = 1 To line.Count - 1
                Dim a As IPoint = line(i - 1), b As IPoint = line(i)
                Dim dx As Double = b.X - a.X, dy As Double = b.Y - a.Y
                Dim t0 As Double = 0, t1 As Double = 1
                For Each pq As Double() In {New Double() {-dx, a.X - e.XMin}, New Double() {dx, e.XMax - a.X}, New Double() {-dy, a.Y - e.YMin}, New Double() {dy, e.YMax - a.Y}}
                    If pq(0) = 0 Then
                        If Not pq(1) >= 0 Then t0 = 2
                    ElseIf pq(0) < 0 Then
                        t0 = Math.Max(t0, pq(1) / pq(0))
                    Else
                        t1 = Math.Min(t1, pq(1) / pq(0))
                    End If
                Next
                If Not t0 <= t1 Then
                    current = Nothing
                    Continue For
                End If
                If current Is Nothing OrElse t0 > 0 Then
                    current = New List(Of IPoint) From {Between(a, b, t0)}
                    result.Add(current)
                End If
                current.Add(Between(a, b, t1))
                If t1 < 1 Then current = Nothing
            Next
            Return result
        End Function

        ' Sutherland-Hodgman, one side of the envelope after the other.
        Private Shared Function ClipRing(ring As List(Of IPoint), e As IEnvelope) As List(Of IPoint)
            Dim sides As Func(Of IPoint, Double)() = {Function(p) p.X - e.XMin, Function(p) e.XMax - p.X, Function(p) p.Y - e.YMin, Function(p) e.YMax - p.Y}
            For Each side As Func(Of IPoint, Double) In sides
                Dim input As List(Of IPoint) = ring
                ring = New List(Of IPoint)
                For i As Integer = 0 To input.Count - 1
                    Dim a As IPoint = input((i + input.Count - 1) Mod input.Count), b As IPoint = input(i)
                    Dim da As Double = side(a), db As Double = side(b)
                    If (da >= 0) <> (db >= 0) AndAlso Not Double.IsNaN(da - db) Then ring.Add(Between(a, b, da / (da - db)))
                    If db >= 0 Then ring.Add(b)
                Next
            Next
            Return ring
        End Function
    End Class

#Region "Points and envelopes"
    Public Class PointClass
        Inherits GeometryBase
        Implements IPoint

        Public Sub New()
            Me.New(Double.NaN, Double.NaN)
        End Sub

        Public Sub New(x As Double, y As Double)
            MyBase.New(esriGeometryType.esriGeometryPoint)
            Me.X = x
            Me.Y = y
        End Sub

        Public Property X As Double Implements IPoint.X
        Public Property Y As Double Implements IPoint.Y

        Friend Overrides Function Flat() As List(Of List(Of IPoint))
            Return New List(Of List(Of IPoint)) From {If(Double.IsNaN(X) OrElse Double.IsNaN(Y), New List(Of IPoint), New List(Of IPoint) From {Me})}
        End Function

        Friend Overrides Sub Rebuild(parts As List(Of List(Of IPoint)))
            Dim p As IPoint = parts.SelectMany(Function(part) part).FirstOrDefault()
            X = If(p Is Nothing, Double.NaN, p.X)
            Y = If(p Is Nothing, Double.NaN, p.Y)
        End Sub

        Public Overrides Function Clone() As IClone
            Return New PointClass(X, Y) With {.SpatialReference = SpatialReference}
        End Function
    End Class

    ''' <summary>Empty (all NaN) until its sides are set; Width and Height are set by moving XMax and YMax.</summary>
    Public Class EnvelopeClass
        Inherits GeometryBase
        Implements IEnvelope, IArea

        Public Sub New()
            MyBase.New(esriGeometryType.esriGeometryEnvelope)
        End Sub

        Public Property XMin As Double = Double.NaN Implements IEnvelope.XMin
        Public Property YMin As Double = Double.NaN Implements IEnvelope.YMin
        Public Property XMax As Double = Double.NaN Implements IEnvelope.XMax
        Public Property YMax As Double = Double.NaN Implements IEnvelope.YMax

        Public Property Width As Double Implements IEnvelope.Width
            Get
                Return XMax - XMin
            End Get
            Set(value As Double)
                XMax = XMin + value
            End Set
        End Property

        Public Property Height As Double Implements IEnvelope.Height
            Get
                Return YMax - YMin
            End Get
            Set(value As Double)
                YMax = YMin + value
            End Set
        End Property

        Public ReadOnly Property LowerLeft As IPoint Implements IEnvelope.LowerLeft
            Get
                Return New PointClass(XMin, YMin)
            End Get
        End Property

        Public Sub Intersect(inEnvelope As IEnvelope) Implements IEnvelope.Intersect
            Clip(inEnvelope)
        End Sub

        Public ReadOnly Property Centroid As IPoint Implements IArea.Centroid
            Get
                Return New PointClass((XMin + XMax) / 2, (YMin + YMax) / 2)
            End Get
        End Property

        Public ReadOnly Property LabelPoint As IPoint Implements IArea.LabelPoint
            Get
                Return Centroid
            End Get
        End Property

        Friend Overrides Function Flat() As List(Of List(Of IPoint))
            Dim corners As New List(Of IPoint)
            If Not {XMin, YMin, XMax, YMax}.Any(AddressOf Double.IsNaN) Then
                corners.AddRange({New PointClass(XMin, YMin), New PointClass(XMin, YMax), New PointClass(XMax, YMax), New PointClass(XMax, YMin)})
            End If
            Return New List(Of List(Of IPoint)) From {corners}
        End Function

        Friend Overrides Sub Rebuild(parts As List(Of List(Of IPoint)))
            Dim points As List(Of IPoint) = parts.SelectMany(Function(part) part).ToList()
            Dim empty As Boolean = points.Count = 0
            XMin = If(empty, Double.NaN, points.Min(Function(p) p.X))
            YMin = If(empty, Double.NaN, points.Min(Function(p) p.Y))
            XMax = If(empty, Double.NaN, points.Max(Function(p) p.X))
            YMax = If(empty, Double.NaN, points.Max(Function(p) p.Y))
        End Sub

        Public Overrides Function Clone() As IClone
            Return New EnvelopeClass With {.XMin = XMin, .YMin = YMin, .XMax = XMax, .YMax = YMax, .SpatialReference = SpatialReference}
        End Function
    End Class

    Public Class MultipointClass
        Inherits GeometryBase
        Implements IMultipoint, IPointCollection
        Private _points As New List(Of IPoint)

        Public Sub New()
            MyBase.New(esriGeometryType.esriGeometryMultipoint)
        End Sub

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return _points.Count
            End Get
        End Property

        Public ReadOnly Property Point(index As Integer) As IPoint Implements IPointCollection.Point
            Get
                Return _points(index)
            End Get
        End Property

        Public Sub AddPoint(inPoint As IPoint) Implements IPointCollection.AddPoint
            _points.Add(inPoint)
        End Sub

        Friend Overrides Function Flat() As List(Of List(Of IPoint))
            Return New List(Of List(Of IPoint)) From {_points.Where(Function(p) Not (Double.IsNaN(p.X) OrElse Double.IsNaN(p.Y))).ToList()}
        End Function

        Friend Overrides Sub Rebuild(parts As List(Of List(Of IPoint)))
            _points = parts.SelectMany(Function(part) part).ToList()
        End Sub

        Public Overrides Function Clone() As IClone
            Dim result As MultipointClass = DirectCast(MemberwiseClone(), MultipointClass)
            result._points = _points.Select(AddressOf Copy).ToList()
            Return result
        End Function
    End Class
#End Region

#Region "Curves"
    ''' <summary>From, to, closedness and points along the curve, taken from its sampled parts.</summary>
    Public MustInherit Class CurveBase
        Inherits GeometryBase
        Implements ICurve

        Protected Sub New(type As esriGeometryType)
            MyBase.New(type)
        End Sub

        Private ReadOnly Property CurveFromPoint As IPoint Implements ICurve.FromPoint
            Get
                Return Flat().SelectMany(Function(part) part).FirstOrDefault()
            End Get
        End Property

        Private ReadOnly Property CurveToPoint As IPoint Implements ICurve.ToPoint
            Get
                Return Flat().SelectMany(Function(part) part).LastOrDefault()
            End Get
        End Property

        Public Overridable ReadOnly Property IsClosed As Boolean Implements ICurve.IsClosed
            Get
                Dim a As IPoint = CurveFromPoint, b As IPoint = CurveToPoint
                Return a IsNot Nothing AndAlso a.X = b.X AndAlso a.Y = b.Y
            End Get
        End Property

        ''' <summary>The point at that distance (or ratio of the length) along the parts, kept within the curve.</summary>
        Public Sub QueryPoint(extension As esriSegmentExtension, distanceAlongCurve As Double, asRatio As Boolean, outPoint As IPoint) Implements ICurve.QueryPoint
            Dim parts As List(Of List(Of IPoint)) = Flat()
            Dim length As Double = parts.Sum(Function(part) Enumerable.Range(1, Math.Max(0, part.Count - 1)).Sum(Function(i) Distance(part(i - 1), part(i))))
            Dim rest As Double = Math.Max(0, Math.Min(length, If(asRatio, distanceAlongCurve * length, distanceAlongCurve)))
            For Each part As List(Of IPoint) In parts
                For i As Integer = 1 To part.Count - 1
                    Dim d As Double = Distance(part(i - 1), part(i))
                    If d > 0 AndAlso rest <= d Then
                        SetCoords(outPoint, Between(part(i - 1), part(i), rest / d))
                        Return
                    End If
                    rest -= d
                Next
            Next
            SetCoords(outPoint, CurveToPoint)
        End Sub
    End Class

    Public MustInherit Class SegmentBase
        Inherits CurveBase
        Implements ISegment

        Protected Sub New(type As esriGeometryType)
            MyBase.New(type)
        End Sub

        ''' <summary>The point at t along the segment (0 = from, 1 = to).</summary>
        Friend MustOverride Function PointAt(t As Double) As IPoint

        ''' <summary>
        ''' ArcObjects evaluates arcs and Bezier curves exactly. Here each of them becomes 32
        ''' chords, so lengths and QueryPoint distances along them come out slightly short, and
        ''' clipping and relations follow the chords instead of the curve.
        ''' </summary>
        Protected Overridable ReadOnly Property Samples As Integer
            Get
                Return 32
            End Get
        End Property

        Friend Overrides Function Flat() As List(Of List(Of IPoint))
            Dim points As List(Of IPoint) = Enumerable.Range(0, Samples + 1).Select(Function(i) PointAt(i / Samples)).ToList()
            Dim empty As Boolean = points.Any(Function(p) p Is Nothing OrElse Double.IsNaN(p.X) OrElse Double.IsNaN(p.Y))
            Return New List(Of List(Of IPoint)) From {If(empty, New List(Of IPoint), points)}
        End Function
    End Class

    Public Class LineClass
        Inherits SegmentBase
        Implements ILine

        Public Sub New()
            MyBase.New(esriGeometryType.esriGeometryLine)
        End Sub

        Public Sub New(fromPoint As IPoint, toPoint As IPoint)
            Me.New()
            Me.FromPoint = fromPoint
            Me.ToPoint = toPoint
        End Sub

        Public Property FromPoint As IPoint = New PointClass Implements ILine.FromPoint
        Public Property ToPoint As IPoint = New PointClass Implements ILine.ToPoint

        ''' <summary>Direction from FromPoint to ToPoint in radians, counter-clockwise from the x axis.</summary>
        Public ReadOnly Property Angle As Double Implements ILine.Angle
            Get
                Return Math.Atan2(ToPoint.Y - FromPoint.Y, ToPoint.X - FromPoint.X)
            End Get
        End Property

        Protected Overrides ReadOnly Property Samples As Integer
            Get
                Return 1
            End Get
        End Property

        Friend Overrides Function PointAt(t As Double) As IPoint
            Return If(t = 0, FromPoint, If(t = 1, ToPoint, Between(FromPoint, ToPoint, t)))
        End Function

        Public Overrides Function Clone() As IClone
            Return New LineClass(Copy(FromPoint), Copy(ToPoint)) With {.SpatialReference = SpatialReference}
        End Function
    End Class

    ''' <summary>An arc around a center, from fromAngle turning by centralAngle (radians; positive is counter-clockwise).</summary>
    Public Class CircularArcClass
        Inherits SegmentBase
        Implements ICircularArc
        Private _center As IPoint
        Private ReadOnly _radius, _fromAngle, _centralAngle As Double

        Public Sub New(center As IPoint, radius As Double, Optional fromAngle As Double = 0, Optional centralAngle As Double = 2 * Math.PI)
            MyBase.New(esriGeometryType.esriGeometryCircularArc)
            _center = center
            _radius = radius
            _fromAngle = fromAngle
            _centralAngle = centralAngle
        End Sub

        Public ReadOnly Property IsPoint As Boolean Implements ICircularArc.IsPoint
            Get
                Return _radius = 0
            End Get
        End Property

        ''' <summary>An arc made from a center and a radius never degenerates to a line.</summary>
        Public ReadOnly Property IsLine As Boolean Implements ICircularArc.IsLine
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property CenterPoint As IPoint Implements ICircularArc.CenterPoint
            Get
                Return Copy(_center)
            End Get
        End Property

        Public ReadOnly Property Radius As Double Implements ICircularArc.Radius
            Get
                Return _radius
            End Get
        End Property

        Public ReadOnly Property CentralAngle As Double Implements ICircularArc.CentralAngle
            Get
                Return _centralAngle
            End Get
        End Property

        Public ReadOnly Property IsCounterClockwise As Boolean Implements ICircularArc.IsCounterClockwise
            Get
                Return _centralAngle > 0
            End Get
        End Property

        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return Math.Abs(_centralAngle) >= 2 * Math.PI - 0.000000000001
            End Get
        End Property

        Public Sub QueryCoordsByAngle(center As IPoint, ByRef fromAngle As Double, ByRef centralAngle As Double, ByRef radius As Double) Implements ICircularArc.QueryCoordsByAngle
            SetCoords(center, _center)
            fromAngle = _fromAngle
            centralAngle = _centralAngle
            radius = _radius
        End Sub

        Friend Overrides Function PointAt(t As Double) As IPoint
            Dim angle As Double = _fromAngle + t * _centralAngle
            Return New PointClass(_center.X + _radius * Math.Cos(angle), _center.Y + _radius * Math.Sin(angle))
        End Function

        Public Overrides Function Clone() As IClone
            Dim result As CircularArcClass = DirectCast(MemberwiseClone(), CircularArcClass)
            result._center = Copy(_center)
            Return result
        End Function
    End Class

    ''' <summary>
    ''' An ellipse arc: semi-major axis rotated by rotationAngle around the center, the minor axis minorMajorRatio times
    ''' as long; it runs from the parameter angle fromAngle by centralAngle (radians; positive is counter-clockwise).
    ''' </summary>
    Public Class EllipticArcClass
        Inherits SegmentBase
        Implements IEllipticArc
        Private _center As IPoint
        Private ReadOnly _semiMajor, _ratio, _rotation, _fromAngle, _centralAngle As Double

        Public Sub New(center As IPoint, semiMajor As Double, minorMajorRatio As Double, Optional rotationAngle As Double = 0,
                       Optional fromAngle As Double = 0, Optional centralAngle As Double = 2 * Math.PI)
            MyBase.New(esriGeometryType.esriGeometryEllipticArc)
            _center = center
            _semiMajor = semiMajor
            _ratio = minorMajorRatio
            _rotation = rotationAngle
            _fromAngle = fromAngle
            _centralAngle = centralAngle
        End Sub

        Public ReadOnly Property IsPoint As Boolean Implements IEllipticArc.IsPoint
            Get
                Return _semiMajor = 0
            End Get
        End Property

        Public ReadOnly Property IsLine As Boolean Implements IEllipticArc.IsLine
            Get
                Return _semiMajor <> 0 AndAlso _ratio = 0
            End Get
        End Property

        Public ReadOnly Property CentralAngle As Double Implements IEllipticArc.CentralAngle
            Get
                Return _centralAngle
            End Get
        End Property

        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return Math.Abs(_centralAngle) >= 2 * Math.PI - 0.000000000001
            End Get
        End Property

        Public Sub QueryCoords(ByRef isCircular As Boolean, center As IPoint, fromPoint As IPoint, toPoint As IPoint, ByRef rotationAngle As Double,
                               ByRef minorMajorRatio As Double, ByRef isCounterClockwise As Boolean, ByRef isMinor As Boolean) Implements IEllipticArc.QueryCoords
            isCircular = _ratio = 1
            SetCoords(center, _center)
            SetCoords(fromPoint, PointAt(0))
            SetCoords(toPoint, PointAt(1))
            rotationAngle = _rotation
            minorMajorRatio = _ratio
            isCounterClockwise = _centralAngle > 0
            isMinor = Math.Abs(_centralAngle) <= Math.PI
        End Sub

        Public Sub GetAxes(ByRef semiMajor As Double, ByRef semiMinor As Double, ByRef minorMajorRatio As Double) Implements IEllipticArc.GetAxes
            semiMajor = _semiMajor
            semiMinor = _semiMajor * _ratio
            minorMajorRatio = _ratio
        End Sub

        Friend Overrides Function PointAt(t As Double) As IPoint
            Dim angle As Double = _fromAngle + t * _centralAngle
            Dim x As Double = _semiMajor * Math.Cos(angle), y As Double = _semiMajor * _ratio * Math.Sin(angle)
            Return New PointClass(_center.X + x * Math.Cos(_rotation) - y * Math.Sin(_rotation), _center.Y + x * Math.Sin(_rotation) + y * Math.Cos(_rotation))
        End Function

        Public Overrides Function Clone() As IClone
            Dim result As EllipticArcClass = DirectCast(MemberwiseClone(), EllipticArcClass)
            result._center = Copy(_center)
            Return result
        End Function
    End Class

    ''' <summary>A cubic Bezier curve; control point 0 is the from point, 3 the to point.</summary>
    Public Class BezierCurveClass
        Inherits SegmentBase
        Implements IBezierCurve
        Private _points As IPoint()

        Public Sub New(fromPoint As IPoint, control1 As IPoint, control2 As IPoint, toPoint As IPoint)
            MyBase.New(esriGeometryType.esriGeometryBezier3Curve)
            _points = {fromPoint, control1, control2, toPoint}
        End Sub

        Public Sub QueryCoord(index As Integer, outPoint As IPoint) Implements IBezierCurve.QueryCoord
            SetCoords(outPoint, _points(index))
        End Sub

        Friend Overrides Function PointAt(t As Double) As IPoint
            Dim w As Double() = {(1 - t) ^ 3, 3 * (1 - t) ^ 2 * t, 3 * (1 - t) * t ^ 2, t ^ 3}
            Return New PointClass(Enumerable.Range(0, 4).Sum(Function(i) w(i) * _points(i).X), Enumerable.Range(0, 4).Sum(Function(i) w(i) * _points(i).Y))
        End Function

        Public Overrides Function Clone() As IClone
            Dim result As BezierCurveClass = DirectCast(MemberwiseClone(), BezierCurveClass)
            result._points = _points.Select(AddressOf Copy).ToArray()
            Return result
        End Function
    End Class
#End Region

#Region "Paths, rings, polylines and polygons"
    ''' <summary>A part of a polyline or polygon: segments one after the other. AddPoint adds a line from the last point.</summary>
    Public MustInherit Class PartBase
        Inherits CurveBase
        Implements ISegmentCollection, IPointCollection
        Private _segments As New List(Of ISegment)
        Private _start As IPoint

        Protected Sub New(type As esriGeometryType)
            MyBase.New(type)
        End Sub

        Private Function Vertices() As List(Of IPoint)
            If _segments.Count = 0 Then Return If(_start Is Nothing, New List(Of IPoint), New List(Of IPoint) From {_start})
            Dim result As New List(Of IPoint) From {_segments(0).FromPoint}
            result.AddRange(_segments.Select(Function(s) s.ToPoint))
            Return result
        End Function

        Public ReadOnly Property SegmentCount As Integer Implements ISegmentCollection.SegmentCount
            Get
                Return _segments.Count
            End Get
        End Property

        Public ReadOnly Property Segment(index As Integer) As ISegment Implements ISegmentCollection.Segment
            Get
                Return _segments(index)
            End Get
        End Property

        Public Sub AddSegment(inSegment As ISegment) Implements ISegmentCollection.AddSegment
            _segments.Add(inSegment)
        End Sub

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return Vertices().Count
            End Get
        End Property

        Public ReadOnly Property Point(index As Integer) As IPoint Implements IPointCollection.Point
            Get
                Return Vertices()(index)
            End Get
        End Property

        Public Sub AddPoint(inPoint As IPoint) Implements IPointCollection.AddPoint
            Dim last As IPoint = Vertices().LastOrDefault()
            If last Is Nothing Then _start = inPoint Else _segments.Add(New LineClass(last, inPoint))
        End Sub

        Friend Overrides Function Flat() As List(Of List(Of IPoint))
            If _segments.Count = 0 Then Return New List(Of List(Of IPoint)) From {Vertices()}
            Dim pieces As List(Of List(Of IPoint)) = _segments.Select(Function(s) DirectCast(s, GeometryBase).Flat()(0)).ToList()
            Dim result As New List(Of IPoint)(pieces(0).Take(1))
            For Each piece As List(Of IPoint) In pieces
                result.AddRange(piece.Skip(1))
            Next
            Return New List(Of List(Of IPoint)) From {result}
        End Function

        Public Overrides Function Clone() As IClone
            Dim result As PartBase = DirectCast(MemberwiseClone(), PartBase)
            result._segments = _segments.Select(Function(s) DirectCast(DirectCast(s, IClone).Clone(), ISegment)).ToList()
            result._start = Copy(_start)
            Return result
        End Function
    End Class

    Public Class PathClass
        Inherits PartBase
        Public Sub New()
            MyBase.New(esriGeometryType.esriGeometryPath)
        End Sub
    End Class

    Public Class RingClass
        Inherits PartBase
        Implements IRing
        Public Sub New()
            MyBase.New(esriGeometryType.esriGeometryRing)
        End Sub
    End Class

    ''' <summary>Parts (paths or rings) added with AddGeometry; AddPoint adds to the last part and starts one if there is none.</summary>
    Public MustInherit Class PolycurveBase
        Inherits CurveBase
        Implements IPolycurve, IGeometryCollection, IPointCollection
        Private _parts As New List(Of PartBase)

        Protected Sub New(type As esriGeometryType)
            MyBase.New(type)
        End Sub

        Protected MustOverride Function NewPart() As PartBase

        Public ReadOnly Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return _parts.Count
            End Get
        End Property

        Public ReadOnly Property Geometry(index As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Return _parts(index)
            End Get
        End Property

        Public Sub AddGeometry(inGeometry As IGeometry) Implements IGeometryCollection.AddGeometry
            _parts.Add(DirectCast(inGeometry, PartBase))
        End Sub

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return _parts.Sum(Function(p) p.PointCount)
            End Get
        End Property

        Public ReadOnly Property Point(index As Integer) As IPoint Implements IPointCollection.Point
            Get
                For Each part As PartBase In _parts
                    If index < part.PointCount Then Return part.Point(index)
                    index -= part.PointCount
                Next
                Throw New ArgumentOutOfRangeException(NameOf(index))
            End Get
        End Property

        Public Sub AddPoint(inPoint As IPoint) Implements IPointCollection.AddPoint
            If _parts.Count = 0 Then _parts.Add(NewPart())
            _parts.Last().AddPoint(inPoint)
        End Sub

        Friend Overrides Function Flat() As List(Of List(Of IPoint))
            Return _parts.Select(Function(p) p.Flat()(0)).ToList()
        End Function

        ''' <summary>Parts with too few points for a line (or a ring) are left out.</summary>
        Friend Overrides Sub Rebuild(parts As List(Of List(Of IPoint)))
            _parts = New List(Of PartBase)
            For Each points As List(Of IPoint) In parts.Where(Function(p) p.Count >= If(Dimension = 2, 3, 2))
                Dim part As PartBase = NewPart()
                points.ForEach(Sub(p) part.AddPoint(New PointClass(p.X, p.Y)))
                _parts.Add(part)
            Next
        End Sub

        ''' <summary>Douglas-Peucker on each part: points nearer than maxAllowableOffset to the simplified line are dropped.</summary>
        Public Sub Generalize(maxAllowableOffset As Double) Implements IPolycurve.Generalize
            Rebuild(Flat().Select(Function(p) Generalized(p, maxAllowableOffset)).ToList())
        End Sub

        ''' <summary>Without curve fitting the shape is kept as it is.</summary>
        Public Sub Smooth(maxAllowableOffset As Double) Implements IPolycurve.Smooth
        End Sub

        Private Shared Function Generalized(points As List(Of IPoint), offset As Double) As List(Of IPoint)
            If points.Count < 3 Then Return points
            Dim a As IPoint = points(0), b As IPoint = points(points.Count - 1)
            Dim far As Integer = 0, farDistance As Double = -1
            For i As Integer = 1 To points.Count - 2
                Dim dx As Double = b.X - a.X, dy As Double = b.Y - a.Y, l As Double = dx * dx + dy * dy
                Dim t As Double = If(l = 0, 0, Math.Max(0, Math.Min(1, ((points(i).X - a.X) * dx + (points(i).Y - a.Y) * dy) / l)))
                Dim d As Double = Distance(points(i), Between(a, b, t))
                If d > farDistance Then far = i : farDistance = d
            Next
            If farDistance <= offset Then Return New List(Of IPoint) From {a, b}
            Dim result As List(Of IPoint) = Generalized(points.GetRange(0, far + 1), offset)
            result.RemoveAt(result.Count - 1)
            result.AddRange(Generalized(points.GetRange(far, points.Count - far), offset))
            Return result
        End Function

        Public Overrides Function Clone() As IClone
            Dim result As PolycurveBase = DirectCast(MemberwiseClone(), PolycurveBase)
            result._parts = _parts.Select(Function(p) DirectCast(p.Clone(), PartBase)).ToList()
            Return result
        End Function
    End Class

    Public Class PolylineClass
        Inherits PolycurveBase
        Implements IPolyline

        Public Sub New()
            MyBase.New(esriGeometryType.esriGeometryPolyline)
        End Sub

        Protected Overrides Function NewPart() As PartBase
            Return New PathClass
        End Function
    End Class

    Public Class PolygonClass
        Inherits PolycurveBase
        Implements IPolygon, IArea

        Public Sub New()
            MyBase.New(esriGeometryType.esriGeometryPolygon)
        End Sub

        Protected Overrides Function NewPart() As PartBase
            Return New RingClass
        End Function

        ''' <summary>Area-weighted centre of the rings (holes run the other way round); the envelope centre when there is no area.</summary>
        Public ReadOnly Property Centroid As IPoint Implements IArea.Centroid
            Get
                Dim area, x, y As Double
                For Each ring As List(Of IPoint) In Flat()
                    For i As Integer = 0 To ring.Count - 1
                        Dim p As IPoint = ring(i), q As IPoint = ring((i + 1) Mod ring.Count)
                        Dim cross As Double = p.X * q.Y - q.X * p.Y
                        area += cross
                        x += (p.X + q.X) * cross
                        y += (p.Y + q.Y) * cross
                    Next
                Next
                If area = 0 Then Return CType(Envelope, IArea).Centroid
                Return New PointClass(x / (3 * area), y / (3 * area))
            End Get
        End Property

        ''' <summary>A point inside: the middle of the widest inside stretch on the horizontal line through the envelope centre.</summary>
        Public ReadOnly Property LabelPoint As IPoint Implements IArea.LabelPoint
            Get
                Dim e As IEnvelope = Envelope
                Dim y As Double = (e.YMin + e.YMax) / 2
                Dim xs As New List(Of Double)
                For Each ring As List(Of IPoint) In Flat()
                    For i As Integer = 0 To ring.Count - 1
                        Dim a As IPoint = ring(i), b As IPoint = ring((i + 1) Mod ring.Count)
                        If (a.Y > y) <> (b.Y > y) Then xs.Add(a.X + (y - a.Y) * (b.X - a.X) / (b.Y - a.Y))
                    Next
                Next
                xs.Sort()
                Dim best As Integer = -1
                For i As Integer = 0 To xs.Count - 2 Step 2
                    If best < 0 OrElse xs(i + 1) - xs(i) > xs(best + 1) - xs(best) Then best = i
                Next
                Return If(best < 0, Centroid, New PointClass((xs(best) + xs(best + 1)) / 2, y))
            End Get
        End Property
    End Class
#End Region

End Namespace

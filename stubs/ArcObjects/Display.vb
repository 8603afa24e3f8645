' Stand-in for ArcObjects (part of the host ArcMap), not the real library: symbols, colours, colour ramps, displays. Nothing is drawn.
Imports System.Reflection
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Display

#Region "Enums"
    Public Enum esriSimpleMarkerStyle
        esriSMSCircle
        esriSMSSquare
        esriSMSCross
        esriSMSX
        esriSMSDiamond
    End Enum

    Public Enum esriSimpleLineStyle
        esriSLSSolid
        esriSLSDash
        esriSLSDot
        ''' <summary>
        ''' esriSLSNull has the value 3 in this stub. In ArcObjects it is 5, and 3 there is
        ''' esriSLSDashDot, so a line style stored or compared as a number does not mean the same in
        ''' both.
        ''' </summary>
        esriSLSNull
    End Enum

    Public Enum esriSimpleFillStyle
        esriSFSSolid
        esriSFSNull
    End Enum

    Public Enum esriLineCapStyle
        esriLCSButt
        esriLCSRound
        esriLCSSquare
    End Enum

    Public Enum esriLineJoinStyle
        esriLJSMitre
        esriLJSRound
        esriLJSBevel
    End Enum

    Public Enum esriGradientFillStyle
        esriGFSLinear
        esriGFSRectangular
        esriGFSCircular
        esriGFSBuffered
    End Enum

    Public Enum esriTextHorizontalAlignment
        esriTHALeft
        esriTHACenter
        esriTHARight
    End Enum

    Public Enum esriTextVerticalAlignment
        esriTVATop
        esriTVACenter
        esriTVABaseline
        esriTVABottom
    End Enum

    ''' <summary>
    ''' The stub leaves draw phases other than geography undefined, but esriDPGeography has value 1,
    ''' as in ArcObjects.
    ''' </summary>
    Public Enum esriDrawPhase
        esriDPGeography = 1
    End Enum
#End Region

#Region "Interfaces"
    Public Interface ISymbol
    End Interface

    Public Interface IDisplayName
        ReadOnly Property NameString As String
    End Interface

    ''' <summary>RGB packs red in the low byte: Red + Green * 256 + Blue * 65536. Transparency 255 is opaque.</summary>
    Public Interface IColor
        Property RGB As Integer
        Property Transparency As Byte
        Property NullColor As Boolean
    End Interface

    Public Interface IRgbColor
        Inherits IColor
        Property Red As Integer
        Property Green As Integer
        Property Blue As Integer
    End Interface

    Public Interface IColorRamp
        ReadOnly Property Size As Integer
        ReadOnly Property Color(index As Integer) As IColor
    End Interface

    Public Interface IAlgorithmicColorRamp
        Inherits IColorRamp
        Property FromColor As IColor
        Property ToColor As IColor
    End Interface

    Public Interface IMultiPartColorRamp
        Inherits IColorRamp
        ReadOnly Property NumberOfRamps As Integer
        ReadOnly Property Ramp(index As Integer) As IColorRamp
        Sub AddRamp(ramp As IColorRamp)
    End Interface

    Public Interface ILayerVisible
        Property LayerVisible(index As Integer) As Boolean
    End Interface

    Public Interface ISymbolArray
        ReadOnly Property SymbolCount As Integer
        ReadOnly Property Symbol(index As Integer) As ISymbol
    End Interface

    Public Interface ISymbolCollection
        ReadOnly Property Symbol(symbolID As Integer) As ISymbol
    End Interface

    Public Interface ILineSymbol
        Property Color As IColor
        Property Width As Double
    End Interface

    Public Interface ISimpleLineSymbol
        Inherits ILineSymbol
        Property Style As esriSimpleLineStyle
    End Interface

    Public Interface ICartographicLineSymbol
        Inherits ILineSymbol
        Property Cap As esriLineCapStyle
        Property Join As esriLineJoinStyle
    End Interface

    Public Interface IHashLineSymbol
        Inherits ILineSymbol
    End Interface

    Public Interface IMarkerLineSymbol
        Inherits ILineSymbol
    End Interface

    Public Interface IPictureLineSymbol
        Inherits ILineSymbol
        Property Picture As stdole.IPictureDisp
        Property XScale As Double
        Property YScale As Double
        Property BackgroundColor As IColor
        Property BitmapTransparencyColor As IColor
        Property SwapForeGroundBackGroundColor As Boolean
    End Interface

    Public Interface IMultiLayerLineSymbol
        Inherits ILineSymbol
        ReadOnly Property LayerCount As Integer
        ReadOnly Property Layer(index As Integer) As ILineSymbol
        Sub AddLayer(layer As ILineSymbol)
    End Interface

    ''' <summary>The coclass interface of a multi-layer line symbol.</summary>
    Public Interface MultiLayerLineSymbol
        Inherits IMultiLayerLineSymbol
    End Interface

    Public Interface ILineProperties
        Property Template As ITemplate
        Property LineDecoration As ILineDecoration
    End Interface

    ''' <summary>Dash pattern: each element is a mark and a gap, in units of Interval.</summary>
    Public Interface ITemplate
        Property Interval As Double
        ReadOnly Property PatternElementCount As Integer
        Sub GetPatternElement(index As Integer, ByRef mark As Double, ByRef gap As Double)
        Sub AddPatternElement(mark As Double, gap As Double)
    End Interface

    Public Interface ILineDecorationElement
    End Interface

    Public Interface ISimpleLineDecorationElement
        Inherits ILineDecorationElement
        Property MarkerSymbol As IMarkerSymbol
        Property FlipFirst As Boolean
        Property FlipAll As Boolean
        ReadOnly Property PositionCount As Integer
        ReadOnly Property Position(index As Integer) As Double
        Sub AddPosition(position As Double)
    End Interface

    Public Interface ILineDecoration
        ReadOnly Property ElementCount As Integer
        ReadOnly Property Element(index As Integer) As ILineDecorationElement
        Sub AddElement(element As ILineDecorationElement)
    End Interface

    Public Interface IFillSymbol
        Property Color As IColor
        Property Outline As ILineSymbol
    End Interface

    Public Interface IFillProperties
        Property XSeparation As Double
        Property YSeparation As Double
    End Interface

    Public Interface ISimpleFillSymbol
        Inherits IFillSymbol
        Property Style As esriSimpleFillStyle
    End Interface

    Public Interface ILineFillSymbol
        Inherits IFillSymbol
        Property LineSymbol As ILineSymbol
        Property Angle As Double
        Property Separation As Double
        Property Offset As Double
    End Interface

    Public Interface IGradientFillSymbol
        Inherits IFillSymbol
        Property Style As esriGradientFillStyle
        Property ColorRamp As IColorRamp
        Property GradientAngle As Double
        Property GradientPercentage As Double
    End Interface

    Public Interface IPictureFillSymbol
        Inherits IFillSymbol
        Property Picture As stdole.IPictureDisp
        Property XScale As Double
        Property YScale As Double
        Property Angle As Double
        Property BackgroundColor As IColor
        Property BitmapTransparencyColor As IColor
        Property SwapForeGroundBackGroundColor As Boolean
    End Interface

    Public Interface IMarkerFillSymbol
        Inherits IFillSymbol
    End Interface

    Public Interface IDotDensityFillSymbol
        Inherits IFillSymbol
    End Interface

    Public Interface IMultiLayerFillSymbol
        Inherits IFillSymbol
        ReadOnly Property LayerCount As Integer
        ReadOnly Property Layer(index As Integer) As IFillSymbol
        Sub AddLayer(layer As IFillSymbol)
    End Interface

    Public Interface IMarkerSymbol
        Property Color As IColor
        Property Size As Double
        Property Angle As Double
        Property XOffset As Double
        Property YOffset As Double
    End Interface

    Public Interface ISimpleMarkerSymbol
        Inherits IMarkerSymbol
        Property Style As esriSimpleMarkerStyle
        Property Outline As Boolean
        Property OutlineColor As IColor
        Property OutlineSize As Double
    End Interface

    Public Interface ICharacterMarkerSymbol
        Inherits IMarkerSymbol
        Property Font As stdole.IFontDisp
        Property CharacterIndex As Integer
    End Interface

    Public Interface IArrowMarkerSymbol
        Inherits IMarkerSymbol
        Property Length As Double
        Property Width As Double
    End Interface

    Public Interface IPictureMarkerSymbol
        Inherits IMarkerSymbol
        Property Picture As stdole.IPictureDisp
        Property BackgroundColor As IColor
        Property BitmapTransparencyColor As IColor
        Property SwapForeGroundBackGroundColor As Boolean
    End Interface

    Public Interface IMultiLayerMarkerSymbol
        Inherits IMarkerSymbol
        ReadOnly Property LayerCount As Integer
        ReadOnly Property Layer(index As Integer) As IMarkerSymbol
        Sub AddLayer(layer As IMarkerSymbol)
    End Interface

    Public Interface ITextSymbol
        Property Angle As Double
        Property Color As IColor
        Property Size As Double
        Property Text As String
        Property Font As stdole.IFontDisp
        Property HorizontalAlignment As esriTextHorizontalAlignment
        Property VerticalAlignment As esriTextVerticalAlignment
    End Interface

    Public Interface IFormattedTextSymbol
        Inherits ITextSymbol
        Property Background As ITextBackground
        Property CharacterSpacing As Double
    End Interface

    Public Interface ITextBackground
        Sub QueryBoundary(hDC As Integer, transformation As ITransformation, boundary As IPolygon)
    End Interface

    Public Interface IBalloonCallout
        Inherits ITextBackground
        Property Symbol As IFillSymbol
    End Interface

    Public Interface ILineCallout
        Inherits ITextBackground
    End Interface

    Public Interface IMarkerTextBackground
        Inherits ITextBackground
        Property Symbol As IMarkerSymbol
    End Interface

    Public Interface IDisplayTransformation
        Inherits ITransformation
    End Interface

    Public Interface IDisplay
    End Interface

    Public Interface IScreenDisplay
        Inherits IDisplay
        ReadOnly Property DisplayTransformation As IDisplayTransformation
        ReadOnly Property WindowDC As Integer
    End Interface
#End Region

#Region "Base classes"
    ''' <summary>IClone for the stand-in's plain objects: Clone copies the fields (deep for IClone values and lists),
    ''' IsEqual compares them.</summary>
    Public MustInherit Class CloneableBase
        Implements IClone

        Private Iterator Function Fields() As IEnumerable(Of FieldInfo)
            Dim t As Type = Me.GetType
            Do While t IsNot GetType(CloneableBase)
                For Each f As FieldInfo In t.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                    Yield f
                Next
                t = t.BaseType
            Loop
        End Function

        Private Shared Function CopyOf(value As Object) As Object
            If TypeOf value Is IClone Then Return CType(value, IClone).Clone
            If TypeOf value Is Collections.IList Then
                Dim lst As Collections.IList = CType(Activator.CreateInstance(value.GetType), Collections.IList)
                For Each item As Object In CType(value, Collections.IList)
                    lst.Add(CopyOf(item))
                Next
                Return lst
            End If
            Return value
        End Function

        Private Shared Function Same(a As Object, b As Object) As Boolean
            If TypeOf a Is IClone AndAlso TypeOf b Is IClone Then Return CType(a, IClone).IsEqual(CType(b, IClone))
            If TypeOf a Is Collections.IList AndAlso TypeOf b Is Collections.IList Then
                Dim la As Collections.IList = CType(a, Collections.IList), lb As Collections.IList = CType(b, Collections.IList)
                Return la.Count = lb.Count AndAlso Enumerable.Range(0, la.Count).All(Function(i) Same(la(i), lb(i)))
            End If
            Return Equals(a, b)
        End Function

        Public Function Clone() As IClone Implements IClone.Clone
            Dim copy As Object = MemberwiseClone()
            For Each f As FieldInfo In Fields()
                f.SetValue(copy, CopyOf(f.GetValue(Me)))
            Next
            Return CType(copy, IClone)
        End Function

        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            If other Is Nothing OrElse other.GetType IsNot Me.GetType Then Return False
            Return Fields().All(Function(f) Same(f.GetValue(Me), f.GetValue(other)))
        End Function
    End Class

    ''' <summary>Every symbol: its NameString is the kind, e.g. "SimpleMarkerSymbol".</summary>
    Public MustInherit Class SymbolBase
        Inherits CloneableBase
        Implements ISymbol, IDisplayName

        Public ReadOnly Property NameString As String Implements IDisplayName.NameString
            Get
                Dim name As String = Me.GetType.Name
                Return If(name.EndsWith("Class"), name.Substring(0, name.Length - 5), name)
            End Get
        End Property

        Friend Shared Function Grey() As IColor
            Return New RgbColorClass With {.RGB = &H808080}
        End Function
    End Class

    Public MustInherit Class LineSymbolBase
        Inherits SymbolBase
        Implements ILineSymbol
        Public Property Color As IColor = New RgbColorClass Implements ILineSymbol.Color
        Public Property Width As Double = 1 Implements ILineSymbol.Width
    End Class

    Public MustInherit Class FillSymbolBase
        Inherits SymbolBase
        Implements IFillSymbol
        Public Property Color As IColor = Grey() Implements IFillSymbol.Color
        Public Property Outline As ILineSymbol = New SimpleLineSymbolClass Implements IFillSymbol.Outline
    End Class

    Public MustInherit Class MarkerSymbolBase
        Inherits SymbolBase
        Implements IMarkerSymbol
        Public Property Color As IColor = New RgbColorClass Implements IMarkerSymbol.Color
        Public Property Size As Double = 8 Implements IMarkerSymbol.Size
        Public Property Angle As Double Implements IMarkerSymbol.Angle
        Public Property XOffset As Double Implements IMarkerSymbol.XOffset
        Public Property YOffset As Double Implements IMarkerSymbol.YOffset
    End Class

    ''' <summary>The layers of a multi-layer symbol, each visible until LayerVisible turns it off.</summary>
    Public MustInherit Class MultiLayerSymbolBase(Of T)
        Inherits SymbolBase
        Implements ILayerVisible

        Protected _layers As New List(Of T)
        Private _visible As New List(Of Boolean)

        Protected Sub AddToLayers(layer As T)
            _layers.Add(layer)
            _visible.Add(True)
        End Sub

        Public Property LayerVisible(index As Integer) As Boolean Implements ILayerVisible.LayerVisible
            Get
                Return _visible(index)
            End Get
            Set(value As Boolean)
                _visible(index) = value
            End Set
        End Property
    End Class
#End Region

#Region "Colours and colour ramps"
    Public Class RgbColorClass
        Inherits CloneableBase
        Implements IRgbColor

        Public Property Red As Integer Implements IRgbColor.Red
        Public Property Green As Integer Implements IRgbColor.Green
        Public Property Blue As Integer Implements IRgbColor.Blue
        Public Property Transparency As Byte = 255 Implements IColor.Transparency
        Public Property NullColor As Boolean Implements IColor.NullColor

        Public Property RGB As Integer Implements IColor.RGB
            Get
                Return Red Or (Green << 8) Or (Blue << 16)
            End Get
            Set(value As Integer)
                Red = value And &HFF
                Green = (value >> 8) And &HFF
                Blue = (value >> 16) And &HFF
            End Set
        End Property
    End Class

    ''' <summary>Size colours running evenly from FromColor to ToColor.</summary>
    Public Class AlgorithmicColorRampClass
        Inherits CloneableBase
        Implements IAlgorithmicColorRamp

        Public Property FromColor As IColor = New RgbColorClass Implements IAlgorithmicColorRamp.FromColor
        Public Property ToColor As IColor = New RgbColorClass With {.RGB = &HFFFFFF} Implements IAlgorithmicColorRamp.ToColor
        Public Property Size As Integer = 2 Implements IColorRamp.Size

        ''' <summary>
        ''' Each colour is worked out when it is read, by blending the red, green and blue channels
        ''' in a straight line, with no CreateRamp call. In ArcObjects the ramp's colours exist only
        ''' after CreateRamp, and they are blended by the ramp's Algorithm (HSV, CIE Lab or Lab
        ''' LCh). For example, with Size 3 running from black to white, index 1 gives t = 0.5 and
        ''' each channel CInt(127.5) = 128, so the colour is 128, 128, 128.
        ''' </summary>
        Public ReadOnly Property Color(index As Integer) As IColor Implements IColorRamp.Color
            Get
                Dim t As Double = If(Size > 1, index / (Size - 1), 0)
                Dim mix As Func(Of Integer, Integer) = Function(shift) CInt(((FromColor.RGB >> shift) And &HFF) * (1 - t) + ((ToColor.RGB >> shift) And &HFF) * t)
                Return New RgbColorClass With {.Red = mix(0), .Green = mix(8), .Blue = mix(16)}
            End Get
        End Property
    End Class

    ''' <summary>A ramp of colours set one by one.</summary>
    Public Class PresetColorRampClass
        Inherits CloneableBase
        Implements IColorRamp

        Private _colors As New List(Of IColor)

        Public ReadOnly Property Size As Integer Implements IColorRamp.Size
            Get
                Return _colors.Count
            End Get
        End Property

        Public Property Color(index As Integer) As IColor Implements IColorRamp.Color
            Get
                Return _colors(index)
            End Get
            Set(value As IColor)
                Do While _colors.Count <= index
                    _colors.Add(Nothing)
                Loop
                _colors(index) = value
            End Set
        End Property
    End Class

    ''' <summary>Ramps joined end to end; Color(i) counts through the parts' colours.</summary>
    Public Class MultiPartColorRampClass
        Inherits CloneableBase
        Implements IMultiPartColorRamp

        Private _ramps As New List(Of IColorRamp)

        Public ReadOnly Property NumberOfRamps As Integer Implements IMultiPartColorRamp.NumberOfRamps
            Get
                Return _ramps.Count
            End Get
        End Property

        Public ReadOnly Property Ramp(index As Integer) As IColorRamp Implements IMultiPartColorRamp.Ramp
            Get
                Return _ramps(index)
            End Get
        End Property

        Public Sub AddRamp(ramp As IColorRamp) Implements IMultiPartColorRamp.AddRamp
            _ramps.Add(ramp)
        End Sub

        Public ReadOnly Property Size As Integer Implements IColorRamp.Size
            Get
                Return _ramps.Sum(Function(r) r.Size)
            End Get
        End Property

        Public ReadOnly Property Color(index As Integer) As IColor Implements IColorRamp.Color
            Get
                For Each r As IColorRamp In _ramps
                    If index < r.Size Then Return r.Color(index)
                    index -= r.Size
                Next
                Throw New ArgumentOutOfRangeException(NameOf(index))
            End Get
        End Property
    End Class
#End Region

#Region "Line symbols"
    Public Class SimpleLineSymbolClass
        Inherits LineSymbolBase
        Implements ISimpleLineSymbol
        Public Property Style As esriSimpleLineStyle Implements ISimpleLineSymbol.Style
    End Class

    Public Class CartographicLineSymbolClass
        Inherits LineSymbolBase
        Implements ICartographicLineSymbol, ILineProperties
        Public Property Cap As esriLineCapStyle Implements ICartographicLineSymbol.Cap
        Public Property Join As esriLineJoinStyle Implements ICartographicLineSymbol.Join
        Public Property Template As ITemplate Implements ILineProperties.Template
        Public Property LineDecoration As ILineDecoration Implements ILineProperties.LineDecoration
    End Class

    Public Class HashLineSymbolClass
        Inherits CartographicLineSymbolClass
        Implements IHashLineSymbol
    End Class

    Public Class MarkerLineSymbolClass
        Inherits CartographicLineSymbolClass
        Implements IMarkerLineSymbol
    End Class

    Public Class PictureLineSymbolClass
        Inherits LineSymbolBase
        Implements IPictureLineSymbol
        Public Sub New()
            Color = Nothing
        End Sub
        Public Property Picture As stdole.IPictureDisp Implements IPictureLineSymbol.Picture
        Public Property XScale As Double = 1 Implements IPictureLineSymbol.XScale
        Public Property YScale As Double = 1 Implements IPictureLineSymbol.YScale
        Public Property BackgroundColor As IColor Implements IPictureLineSymbol.BackgroundColor
        Public Property BitmapTransparencyColor As IColor Implements IPictureLineSymbol.BitmapTransparencyColor
        Public Property SwapForeGroundBackGroundColor As Boolean Implements IPictureLineSymbol.SwapForeGroundBackGroundColor
    End Class

    ''' <summary>Width is the widest layer; Color is layer 0's. Setting either sets every layer.</summary>
    Public Class MultiLayerLineSymbolClass
        Inherits MultiLayerSymbolBase(Of ILineSymbol)
        Implements MultiLayerLineSymbol

        Public ReadOnly Property LayerCount As Integer Implements IMultiLayerLineSymbol.LayerCount
            Get
                Return _layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(index As Integer) As ILineSymbol Implements IMultiLayerLineSymbol.Layer
            Get
                Return _layers(index)
            End Get
        End Property

        Public Sub AddLayer(layer As ILineSymbol) Implements IMultiLayerLineSymbol.AddLayer
            AddToLayers(layer)
        End Sub

        Public Property Width As Double Implements ILineSymbol.Width
            Get
                Return If(_layers.Count = 0, 0, _layers.Max(Function(l) l.Width))
            End Get
            Set(value As Double)
                _layers.ForEach(Sub(l) l.Width = value)
            End Set
        End Property

        Public Property Color As IColor Implements ILineSymbol.Color
            Get
                Return If(_layers.Count = 0, Nothing, _layers(0).Color)
            End Get
            Set(value As IColor)
                _layers.ForEach(Sub(l) l.Color = value)
            End Set
        End Property
    End Class

    Public Class TemplateClass
        Inherits CloneableBase
        Implements ITemplate

        Private _marks As New List(Of Double)
        Private _gaps As New List(Of Double)

        Public Property Interval As Double = 1 Implements ITemplate.Interval

        Public ReadOnly Property PatternElementCount As Integer Implements ITemplate.PatternElementCount
            Get
                Return _marks.Count
            End Get
        End Property

        Public Sub GetPatternElement(index As Integer, ByRef mark As Double, ByRef gap As Double) Implements ITemplate.GetPatternElement
            mark = _marks(index)
            gap = _gaps(index)
        End Sub

        Public Sub AddPatternElement(mark As Double, gap As Double) Implements ITemplate.AddPatternElement
            _marks.Add(mark)
            _gaps.Add(gap)
        End Sub
    End Class

    Public Class LineDecorationClass
        Inherits CloneableBase
        Implements ILineDecoration

        Private _elements As New List(Of ILineDecorationElement)

        Public ReadOnly Property ElementCount As Integer Implements ILineDecoration.ElementCount
            Get
                Return _elements.Count
            End Get
        End Property

        Public ReadOnly Property Element(index As Integer) As ILineDecorationElement Implements ILineDecoration.Element
            Get
                Return _elements(index)
            End Get
        End Property

        Public Sub AddElement(element As ILineDecorationElement) Implements ILineDecoration.AddElement
            _elements.Add(element)
        End Sub
    End Class

    ''' <summary>Markers along a line; a position runs from 0 (start) to 1 (end).</summary>
    Public Class SimpleLineDecorationElementClass
        Inherits CloneableBase
        Implements ISimpleLineDecorationElement

        Private _positions As New List(Of Double)

        Public Property MarkerSymbol As IMarkerSymbol = New ArrowMarkerSymbolClass Implements ISimpleLineDecorationElement.MarkerSymbol
        Public Property FlipFirst As Boolean Implements ISimpleLineDecorationElement.FlipFirst
        Public Property FlipAll As Boolean Implements ISimpleLineDecorationElement.FlipAll

        Public ReadOnly Property PositionCount As Integer Implements ISimpleLineDecorationElement.PositionCount
            Get
                Return _positions.Count
            End Get
        End Property

        Public ReadOnly Property Position(index As Integer) As Double Implements ISimpleLineDecorationElement.Position
            Get
                Return _positions(index)
            End Get
        End Property

        Public Sub AddPosition(position As Double) Implements ISimpleLineDecorationElement.AddPosition
            _positions.Add(position)
        End Sub
    End Class
#End Region

#Region "Fill symbols"
    Public Class SimpleFillSymbolClass
        Inherits FillSymbolBase
        Implements ISimpleFillSymbol
        Public Property Style As esriSimpleFillStyle Implements ISimpleFillSymbol.Style
    End Class

    Public Class LineFillSymbolClass
        Inherits FillSymbolBase
        Implements ILineFillSymbol
        Public Property LineSymbol As ILineSymbol = New SimpleLineSymbolClass Implements ILineFillSymbol.LineSymbol
        Public Property Angle As Double Implements ILineFillSymbol.Angle
        Public Property Separation As Double = 5 Implements ILineFillSymbol.Separation
        Public Property Offset As Double Implements ILineFillSymbol.Offset
    End Class

    Public Class GradientFillSymbolClass
        Inherits FillSymbolBase
        Implements IGradientFillSymbol
        Public Property Style As esriGradientFillStyle Implements IGradientFillSymbol.Style
        Public Property ColorRamp As IColorRamp = New AlgorithmicColorRampClass Implements IGradientFillSymbol.ColorRamp
        Public Property GradientAngle As Double Implements IGradientFillSymbol.GradientAngle
        Public Property GradientPercentage As Double = 1 Implements IGradientFillSymbol.GradientPercentage
    End Class

    Public Class PictureFillSymbolClass
        Inherits FillSymbolBase
        Implements IPictureFillSymbol, IFillProperties
        Public Sub New()
            Color = Nothing
        End Sub
        Public Property Picture As stdole.IPictureDisp Implements IPictureFillSymbol.Picture
        Public Property XScale As Double = 1 Implements IPictureFillSymbol.XScale
        Public Property YScale As Double = 1 Implements IPictureFillSymbol.YScale
        Public Property Angle As Double Implements IPictureFillSymbol.Angle
        Public Property BackgroundColor As IColor Implements IPictureFillSymbol.BackgroundColor
        Public Property BitmapTransparencyColor As IColor Implements IPictureFillSymbol.BitmapTransparencyColor
        Public Property SwapForeGroundBackGroundColor As Boolean Implements IPictureFillSymbol.SwapForeGroundBackGroundColor
        Public Property XSeparation As Double Implements IFillProperties.XSeparation
        Public Property YSeparation As Double Implements IFillProperties.YSeparation
    End Class

    Public Class MarkerFillSymbolClass
        Inherits FillSymbolBase
        Implements IMarkerFillSymbol, IFillProperties
        Public Property XSeparation As Double Implements IFillProperties.XSeparation
        Public Property YSeparation As Double Implements IFillProperties.YSeparation
    End Class

    Public Class DotDensityFillSymbolClass
        Inherits FillSymbolBase
        Implements IDotDensityFillSymbol
    End Class

    ''' <summary>Color and Outline are layer 0's. Setting either sets every layer.</summary>
    Public Class MultiLayerFillSymbolClass
        Inherits MultiLayerSymbolBase(Of IFillSymbol)
        Implements IMultiLayerFillSymbol

        Public ReadOnly Property LayerCount As Integer Implements IMultiLayerFillSymbol.LayerCount
            Get
                Return _layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(index As Integer) As IFillSymbol Implements IMultiLayerFillSymbol.Layer
            Get
                Return _layers(index)
            End Get
        End Property

        Public Sub AddLayer(layer As IFillSymbol) Implements IMultiLayerFillSymbol.AddLayer
            AddToLayers(layer)
        End Sub

        Public Property Color As IColor Implements IFillSymbol.Color
            Get
                Return If(_layers.Count = 0, Nothing, _layers(0).Color)
            End Get
            Set(value As IColor)
                _layers.ForEach(Sub(l) l.Color = value)
            End Set
        End Property

        Public Property Outline As ILineSymbol Implements IFillSymbol.Outline
            Get
                Return If(_layers.Count = 0, Nothing, _layers(0).Outline)
            End Get
            Set(value As ILineSymbol)
                _layers.ForEach(Sub(l) l.Outline = value)
            End Set
        End Property
    End Class
#End Region

#Region "Marker symbols"
    Public Class SimpleMarkerSymbolClass
        Inherits MarkerSymbolBase
        Implements ISimpleMarkerSymbol
        Public Property Style As esriSimpleMarkerStyle Implements ISimpleMarkerSymbol.Style
        Public Property Outline As Boolean Implements ISimpleMarkerSymbol.Outline
        Public Property OutlineColor As IColor = New RgbColorClass Implements ISimpleMarkerSymbol.OutlineColor
        Public Property OutlineSize As Double = 1 Implements ISimpleMarkerSymbol.OutlineSize
    End Class

    Public Class CharacterMarkerSymbolClass
        Inherits MarkerSymbolBase
        Implements ICharacterMarkerSymbol
        Public Property Font As stdole.IFontDisp = New stdole.StdFont With {.Name = "ESRI Default Marker", .Size = 8} Implements ICharacterMarkerSymbol.Font
        Public Property CharacterIndex As Integer = 33 Implements ICharacterMarkerSymbol.CharacterIndex
    End Class

    Public Class ArrowMarkerSymbolClass
        Inherits MarkerSymbolBase
        Implements IArrowMarkerSymbol
        Public Property Length As Double = 8 Implements IArrowMarkerSymbol.Length
        Public Property Width As Double = 6 Implements IArrowMarkerSymbol.Width
    End Class

    Public Class PictureMarkerSymbolClass
        Inherits MarkerSymbolBase
        Implements IPictureMarkerSymbol
        Public Sub New()
            Color = Nothing
        End Sub
        Public Property Picture As stdole.IPictureDisp Implements IPictureMarkerSymbol.Picture
        Public Property BackgroundColor As IColor Implements IPictureMarkerSymbol.BackgroundColor
        Public Property BitmapTransparencyColor As IColor Implements IPictureMarkerSymbol.BitmapTransparencyColor
        Public Property SwapForeGroundBackGroundColor As Boolean Implements IPictureMarkerSymbol.SwapForeGroundBackGroundColor
    End Class

    ''' <summary>Size is the largest layer's; Color is layer 0's. Setting either sets every layer.</summary>
    Public Class MultiLayerMarkerSymbolClass
        Inherits MultiLayerSymbolBase(Of IMarkerSymbol)
        Implements IMultiLayerMarkerSymbol

        Public Property Angle As Double Implements IMarkerSymbol.Angle
        Public Property XOffset As Double Implements IMarkerSymbol.XOffset
        Public Property YOffset As Double Implements IMarkerSymbol.YOffset

        Public ReadOnly Property LayerCount As Integer Implements IMultiLayerMarkerSymbol.LayerCount
            Get
                Return _layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(index As Integer) As IMarkerSymbol Implements IMultiLayerMarkerSymbol.Layer
            Get
                Return _layers(index)
            End Get
        End Property

        Public Sub AddLayer(layer As IMarkerSymbol) Implements IMultiLayerMarkerSymbol.AddLayer
            AddToLayers(layer)
        End Sub

        Public Property Size As Double Implements IMarkerSymbol.Size
            Get
                Return If(_layers.Count = 0, 0, _layers.Max(Function(l) l.Size))
            End Get
            Set(value As Double)
                _layers.ForEach(Sub(l) l.Size = value)
            End Set
        End Property

        Public Property Color As IColor Implements IMarkerSymbol.Color
            Get
                Return If(_layers.Count = 0, Nothing, _layers(0).Color)
            End Get
            Set(value As IColor)
                _layers.ForEach(Sub(l) l.Color = value)
            End Set
        End Property
    End Class
#End Region

#Region "Text symbols and backgrounds"
    Public Class TextSymbolClass
        Inherits SymbolBase
        Implements IFormattedTextSymbol
        Public Property Angle As Double Implements ITextSymbol.Angle
        Public Property Color As IColor = New RgbColorClass Implements ITextSymbol.Color
        Public Property Size As Double = 10 Implements ITextSymbol.Size
        Public Property Text As String = "" Implements ITextSymbol.Text
        Public Property Font As stdole.IFontDisp = New stdole.StdFont With {.Name = "Arial", .Size = 10} Implements ITextSymbol.Font
        Public Property HorizontalAlignment As esriTextHorizontalAlignment = esriTextHorizontalAlignment.esriTHACenter Implements ITextSymbol.HorizontalAlignment
        Public Property VerticalAlignment As esriTextVerticalAlignment = esriTextVerticalAlignment.esriTVABaseline Implements ITextSymbol.VerticalAlignment
        Public Property Background As ITextBackground Implements IFormattedTextSymbol.Background
        Public Property CharacterSpacing As Double Implements IFormattedTextSymbol.CharacterSpacing
    End Class

    ''' <summary>Without text metrics the stand-in cannot measure the text, so QueryBoundary leaves the boundary as given.</summary>
    Public MustInherit Class TextBackgroundBase
        Inherits CloneableBase
        Implements ITextBackground
        Public Sub QueryBoundary(hDC As Integer, transformation As ITransformation, boundary As IPolygon) Implements ITextBackground.QueryBoundary
        End Sub
    End Class

    Public Class BalloonCalloutClass
        Inherits TextBackgroundBase
        Implements IBalloonCallout, IQueryGeometry
        Public Property Symbol As IFillSymbol = New SimpleFillSymbolClass Implements IBalloonCallout.Symbol
    End Class

    Public Class LineCalloutClass
        Inherits TextBackgroundBase
        Implements ILineCallout
    End Class

    Public Class MarkerTextBackgroundClass
        Inherits TextBackgroundBase
        Implements IMarkerTextBackground
        Public Property Symbol As IMarkerSymbol = New SimpleMarkerSymbolClass Implements IMarkerTextBackground.Symbol
    End Class
#End Region

#Region "Symbol collections and displays"
    Public Class SymbolCollectionClass
        Implements ISymbolCollection

        Private ReadOnly _symbols As New Dictionary(Of Integer, ISymbol)

        ''' <summary>Nothing for an ID without a symbol.</summary>
        Public Property Symbol(symbolID As Integer) As ISymbol Implements ISymbolCollection.Symbol
            Get
                Dim result As ISymbol = Nothing
                _symbols.TryGetValue(symbolID, result)
                Return result
            End Get
            Set(value As ISymbol)
                _symbols(symbolID) = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' This display transformation has no members and converts nothing. In ArcObjects a display
    ''' transformation maps between map units and device units.
    ''' </summary>
    Public Class DisplayTransformationClass
        Implements IDisplayTransformation
    End Class

    Public Class ScreenDisplayClass
        Implements IScreenDisplay
        Public ReadOnly Property DisplayTransformation As IDisplayTransformation = New DisplayTransformationClass Implements IScreenDisplay.DisplayTransformation
        ''' <summary>
        ''' WindowDC is always 0 in this stub. In ArcObjects it gives the device context handle of
        ''' the display's window.
        ''' </summary>
        Public ReadOnly Property WindowDC As Integer Implements IScreenDisplay.WindowDC
    End Class
#End Region

End Namespace

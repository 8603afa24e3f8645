' Turns an ArcGIS character marker symbol into the values needed to draw it as text: font size,
' fill colour and opacity, a sign-flipped angle, font, character index and an x/y offset. The
' constructor reads everything from the symbol once. When the marker is both rotated and offset,
' CreateOffsets turns the offset by the marker angle. GetCSSStyles then turns the stored values
' into a style dictionary, scaled for map output and left unscaled for the legend. The
' pointer-event flags are set by callers after construction and only affect GetCSSStyles.
Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports albefen.Mappetizer4ArcGIS.Core.Helpers


Namespace Symbols
Friend Class Character

#Region "Member Variables"

    ''' <summary>
    ''' When set, GetCSSStyles writes pointer-events none, and this wins over _blnNeedsPointerEvent.
    ''' </summary>
    Private _blnChartPointerEventOff As Boolean
    Private _blnNeedsPointerEvent As Boolean
    Private _dblAngle As Double
    Private _dblFillOpacity As Double
    Private _dblFontSize As Double
    Private _dblXOffset As Double
    Private _dblYOffset As Double
    ''' <summary>
    ''' These defaults are overwritten by the constructor, which always assigns the symbol's
    ''' character index and font.
    ''' </summary>
    Private _intCharIndex As Integer = 33
    Private _objFontFamily As stdole.IFontDisp
    Private _strFillColor As String
    Private _strFontFamily As String = "ESRI Default Marker"
    Private _strID As String


#End Region

#Region "Constructors"

    Friend Sub New(ByVal objCharakterMarkerSymbol As ESRI.ArcGIS.Display.ICharacterMarkerSymbol)

        _dblFontSize = objCharakterMarkerSymbol.Size
        _dblAngle = objCharakterMarkerSymbol.Angle
        _strFillColor = ConvertHelpers.GetRGBStringFromColor(objCharakterMarkerSymbol.Color)
        _dblFillOpacity = ConvertHelpers.ConvertOpacityToPercent(objCharakterMarkerSymbol.Color.Transparency)

        ' A fully transparent or null colour becomes fill "none", which is the case GetCSSStyles
        ' checks when it adds pointer-events all.
        If (_dblFillOpacity = 0 Or objCharakterMarkerSymbol.Color.NullColor) Then
            _strFillColor = "none"
        End If

        '------------Check for MarkerOffset

        If (_dblAngle <> 0 And (objCharakterMarkerSymbol.YOffset <> 0 Or objCharakterMarkerSymbol.XOffset <> 0)) Then
            ' The offset is rotated only when the angle is non-zero and at least one offset is
            ' non-zero; otherwise the symbol's offsets are copied unchanged.
            Dim arr_dblOffsets() As Double = CreateOffsets(objCharakterMarkerSymbol.XOffset, objCharakterMarkerSymbol.YOffset)
            _dblXOffset = arr_dblOffsets(0)
            _dblYOffset = arr_dblOffsets(1)
        Else
            _dblXOffset = objCharakterMarkerSymbol.XOffset
            _dblYOffset = objCharakterMarkerSymbol.YOffset
        End If


        _objFontFamily = objCharakterMarkerSymbol.Font
        _intCharIndex = objCharakterMarkerSymbol.CharacterIndex

    End Sub

#End Region

#Region "Properties"

    Friend ReadOnly Property Angle() As Double
        Get
            ' The stored symbol angle is returned with its sign flipped, so 30 becomes -30.
            Return _dblAngle * -1
        End Get
    End Property

    Friend ReadOnly Property CharIndex() As Integer
        Get
            Return _intCharIndex
        End Get
    End Property

    Friend ReadOnly Property FillColor() As String
        Get
            Return _strFillColor
        End Get
    End Property

    Friend ReadOnly Property FillOpacity() As Double
        Get
            Return _dblFillOpacity
        End Get
    End Property

    Friend ReadOnly Property FontFamily() As String
        Get
            ' Reads the name from the font object taken from the symbol, not from _strFontFamily.
            Return _objFontFamily.Name
        End Get
    End Property

    Friend ReadOnly Property FontSize() As Double
        Get
            Return _dblFontSize
        End Get
    End Property

    Friend Property ID() As String
        Get
            Return _strID
        End Get
        Set(ByVal Value As String)
            _strID = Value
        End Set
    End Property

    Friend Property PointerEvents() As Boolean
        Get
            Return _blnNeedsPointerEvent
        End Get
        Set(ByVal Value As Boolean)
            _blnNeedsPointerEvent = Value
        End Set
    End Property

    Friend Property ChartPointerEventsOff() As Boolean
        Get
            Return _blnChartPointerEventOff
        End Get
        Set(ByVal Value As Boolean)
            _blnChartPointerEventOff = Value
        End Set
    End Property

    Friend ReadOnly Property XOffset() As Double
        Get
            Return _dblXOffset
        End Get
    End Property

    Friend ReadOnly Property YOffset() As Double
        Get
            Return _dblYOffset
        End Get
    End Property

#End Region

#Region "Public Methods"

    Friend Function GetCSSStyles(ByVal strSuffix As String) As Generic.Dictionary(Of String, String)

        Dim dicCssSettings As New Generic.Dictionary(Of String, String)
        Dim dblScaleRatio As Double = 1

        ' The suffix is compared case-insensitively. "leg" keeps a scale of 1, and any other
        ' suffix scales by the project's window-to-map ratio, so font size 10 with ratio 1.5 gives
        ' "15px".
        If Not strSuffix.ToLower() = "leg" Then
            dblScaleRatio = ProjectFactory.GetProject.GetWindowToMapSizeRatio()
        End If

        dicCssSettings.Add("font-size", (_dblFontSize * dblScaleRatio).ToXmlString() + "px")
        dicCssSettings.Add("fill", _strFillColor)
        dicCssSettings.Add("text-rendering", "optimizeSpeed")

        If strSuffix.ToLower() = "leg" Then
            ' Fill-opacity is written only for the legend and only when strictly between 0 and 1,
            ' because opacity 0 has already produced fill "none".
            If (_dblFillOpacity > 0 And _dblFillOpacity < 1) Then dicCssSettings.Add("fill-opacity", _dblFillOpacity.ToXmlString())
        End If

        If (_blnChartPointerEventOff) Then
            dicCssSettings.Add("pointer-events", "none")
        ElseIf (_blnNeedsPointerEvent And _strFillColor = "none" And strSuffix.ToLower = "map") Then
            dicCssSettings.Add("pointer-events", "all")
        End If

        Return dicCssSettings

    End Function

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Rotates the offset (x, y) about the origin by the marker angle and returns {x, y} rounded to
    ''' two decimals. Example: angle 90 with x=10, y=10 gives radius 14.14 and angle 3π/2+π/4=7π/4,
    ''' so the result is {-10, 10}.
    ''' </summary>
    Private Function CreateOffsets(ByVal dblXOffset As Double, ByVal dblYOffset As Double) As Double()
        Dim dblHypPoint As Double = Math.Sqrt(dblXOffset ^ 2 + dblYOffset ^ 2)
        ' The marker angle is converted to radians as 360 minus the angle; the point's own
        ' direction, measured from the positive y axis, is added below.
        Dim dblAngleInRadiants As Double = ((360 - _dblAngle) * Math.PI) / 180
        Dim dblAngleFrom As Double = Math.PI / 2
        Dim dblAngleSouth As Double = Math.PI
        Dim dblAngleFromNorth As Double = ((3 * Math.PI) / 2)
        Dim dblDegreeOpposite As Double = 2 * Math.PI
        Dim dblPointAsAngle As Double

        ' Off-axis points add atan(x/y), plus π when y is negative so that the direction lands in
        ' the correct half.
        If (dblXOffset > 0 And dblYOffset > 0) Or (dblXOffset < 0 And dblYOffset > 0) Then
            dblPointAsAngle = Math.Atan(dblXOffset / dblYOffset)
            dblAngleInRadiants += dblPointAsAngle
        ElseIf (dblXOffset > 0 And dblYOffset < 0) Or (dblXOffset < 0 And dblYOffset < 0) Then
            dblPointAsAngle = Math.Atan(dblXOffset / dblYOffset)
            dblAngleInRadiants += dblPointAsAngle + dblAngleSouth
        ElseIf (dblXOffset > 0) Then
            dblAngleInRadiants += dblAngleFrom
        ElseIf dblXOffset < 0 Then
            dblAngleInRadiants += dblAngleFromNorth
        ElseIf dblYOffset > 0 Then
            dblAngleInRadiants = dblAngleInRadiants
        ElseIf dblYOffset < 0 Then
            dblAngleInRadiants += dblAngleSouth
        End If

        ' Only one full turn is subtracted, so the angle is brought back into range for a single
        ' wrap-around only.
        If dblAngleInRadiants > dblDegreeOpposite Then
            dblAngleInRadiants -= dblDegreeOpposite
        End If

        Dim dblAlphaUnteresSeg As Double
        Dim dblAlphaOberesSeg As Double

        ' For a point on an axis, the rotated coordinates come from quadrant-wise cosines.
        ' Example: angle 90 with x=0, y=10 gives 3π/2, which falls in the third case and yields
        ' {-10, 0}.
        If dblXOffset = 0 Or dblYOffset = 0 Then
            'Cartesisches SinusDrama 4 hoch 10 Quadrantensystem
            If dblAngleInRadiants <= dblAngleFrom Then
                dblAlphaUnteresSeg = Math.Cos(dblAngleFrom - dblAngleInRadiants) * dblHypPoint
                dblAlphaOberesSeg = Math.Cos(dblAngleInRadiants) * dblHypPoint
            ElseIf dblAngleInRadiants > dblAngleFrom And dblAngleInRadiants <= dblAngleSouth Then
                dblAlphaUnteresSeg = Math.Cos(dblAngleInRadiants - dblAngleFrom) * dblHypPoint
                dblAlphaOberesSeg = Math.Cos(dblAngleSouth - dblAngleInRadiants) * dblHypPoint * -1
            ElseIf dblAngleInRadiants > dblAngleSouth And dblAngleInRadiants <= dblAngleFromNorth Then
                dblAlphaUnteresSeg = Math.Cos(dblAngleFromNorth - dblAngleInRadiants) * dblHypPoint * -1
                dblAlphaOberesSeg = Math.Cos(dblAngleInRadiants - dblAngleSouth) * dblHypPoint * -1
            ElseIf dblAngleInRadiants > dblAngleFromNorth Then
                dblAlphaUnteresSeg = Math.Cos(dblAngleInRadiants - dblAngleFromNorth) * dblHypPoint * -1
                dblAlphaOberesSeg = Math.Cos(dblDegreeOpposite - dblAngleInRadiants) * dblHypPoint
            End If
        Else
            ' Off-axis points use sine for x and cosine for y of the combined angle, both times
            ' the radius.
            dblAlphaUnteresSeg = Math.Sin(dblAngleInRadiants) * dblHypPoint

            dblAlphaOberesSeg = Math.Cos(dblAngleInRadiants) * dblHypPoint
        End If


        Return New Double() {Math.Round(dblAlphaUnteresSeg, 2, MidpointRounding.AwayFromZero), Math.Round(dblAlphaOberesSeg, 2, MidpointRounding.AwayFromZero)}

    End Function

#End Region

End Class
End Namespace

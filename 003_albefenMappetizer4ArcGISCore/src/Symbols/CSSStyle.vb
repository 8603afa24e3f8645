' Converts one ArcGIS ISymbol into CSS style rules for SVG map and legend output. The constructor
' hands the symbol to SetSymbolType, which picks one Analyse routine by the interface the symbol
' exposes. That routine fills the private fields: shape type, symbol style, scale type, fill and
' stroke colour, opacities, widths, dashes, gradients and character entries. GetCSSStyle later
' reads those fields through AppendCSSStyles and GetStylestring to build the rule text. The
' pointer-event setters only take effect inside AppendCSSStyles, so they must be called before
' GetCSSStyle. GetHatch separately builds one SVG hatch line from the same stored line settings.
Imports System.Text
Imports System.Drawing
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports stdole
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports System.Collections.Generic
Imports ESRI.ArcGIS.Carto
Imports System.Windows.Media

Namespace Symbols
    Friend Class CSSStyle
        Private _blnChartPointerEventOff As Boolean = False
        Private _blnHasOutline As Boolean = False
        Private _blnIsPartOfMultisymbol As Boolean = False
        Private _blnNeedsPointerEvent As Boolean = False
        Private _blnShapeRendering As Boolean = False
        Private _dblAngle As Double
        ''' <summary>
        ''' Starts fully opaque; the FillOpacity setter turns the fill colour into "none" when this
        ''' drops to 0.
        ''' </summary>
        Private _dblFillOpacity As Double = 1
        Private _dblMarkerRadius As Double
        Private _dblHatchLineOffset As Double
        Private _dblSeparation As Double
        Private _dblStrokeOpacity As Double = 1
        Private _dblStrokeWidth As Double
        Private _dblMarkerXOffset As Double
        Private _dblMarkerYOffset As Double
        ''' <summary>
        ''' Set only by AnalyseColorRampSymbol; every other symbol leaves it at the enum's zero
        ''' value, which AppendCSSStyles compares against LegEntryTypeBox.
        ''' </summary>
        Private _intLegEntryType As LegendEntryTypeEnum
        Private _intScaleSymbolType As ScaleSymbolTypeEnum = ScaleSymbolTypeEnum.ScaleSymbolNone
        Private _intShapeType As ShapeTypeEnum
        Private _intSymbolStyle As SymbolStyleeEnum
        ''' <summary>
        ''' Alternating dash length and gap, already multiplied by the template interval in
        ''' SetLineProperties; GetDashArray scales them again for map or legend.
        ''' </summary>
        Private _lstDashs As New List(Of Double)
        ''' <summary>
        ''' Filled only for character marker symbols, one entry per analysed character marker.
        ''' </summary>
        Private _lstLegChars As New List(Of Character)
        ''' <summary>
        ''' Non-null only after a gradient fill or colour-ramp symbol was analysed; HasGradients
        ''' reports exactly this.
        ''' </summary>
        Private _objGradients As Gradients
        Private _objSymbol As ISymbol
        Private _objPatterns As Patterns
        ''' <summary>
        ''' SVG keyword for no paint; MakeFillColorSettings or a zero fill opacity can reset it to
        ''' this value.
        ''' </summary>
        Private _strFillColor As String = "none"
        ''' <summary>
        ''' Stays Nothing unless a line analysis sets it; VB compares Nothing equal to "", so the
        ''' check in AppendCSSStyles then emits no stroke-linecap.
        ''' </summary>
        Private _strStrokeCap As String
        Private _strStrokeColor As String = "none"
        Private _strStrokeJoin As String = String.Empty

#Region "Constructor"
        Friend Sub New(symbol As ISymbol)
            SetSymbolType(symbol)
        End Sub

        ''' <summary>
        ''' Stores the supplied patterns before analysis, so HasPatterns is True for the object's
        ''' whole lifetime.
        ''' </summary>
        Friend Sub New(symbol As ISymbol, inPatterns As Patterns)
            _objPatterns = inPatterns
            SetSymbolType(symbol)
        End Sub
#End Region

#Region "Getter und Setter"
        Friend ReadOnly Property EntryType() As LegendEntryTypeEnum
            Get
                Return _intLegEntryType
            End Get
        End Property

        ''' <summary>
        ''' Setting 0 also forces the fill colour to "none", so callers must set the colour first
        ''' and the opacity second, or the colour would overwrite the "none".
        ''' </summary>
        Friend Property FillOpacity() As Double
            Get
                Return _dblFillOpacity
            End Get
            Set(value As Double)
                _dblFillOpacity = value
                If _dblFillOpacity = 0 Then
                    _strFillColor = "none"
                End If
            End Set
        End Property

        Friend ReadOnly Property HasDashes As Boolean
            Get
                If _lstDashs.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Friend ReadOnly Property HasGradients As Boolean
            Get
                If ((Not _objGradients Is Nothing)) Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Friend ReadOnly Property HasPatterns As Boolean
            Get
                If ((Not _objPatterns Is Nothing)) Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Friend Property IsPartOfMultisymbol As Boolean
            Get
                Return _blnIsPartOfMultisymbol
            End Get
            Set(value As Boolean)
                _blnIsPartOfMultisymbol = value
            End Set
        End Property

        Friend ReadOnly Property IsValid As Boolean
            Get
                If (Not _objSymbol Is Nothing) Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Friend Property OptimizeShapeRendering As Boolean
            Get
                Return _blnShapeRendering
            End Get
            Set(value As Boolean)
                _blnShapeRendering = value
            End Set
        End Property

        Friend ReadOnly Property ScaleSymbolType() As ScaleSymbolTypeEnum
            Get
                Return _intScaleSymbolType
            End Get
        End Property

        Friend Property ShapeType() As ShapeTypeEnum
            Get
                Return _intShapeType
            End Get
            Set(value As ShapeTypeEnum)
                _intShapeType = value
            End Set
        End Property

        Friend Property StrokeJoin() As String
            Get
                Return _strStrokeJoin
            End Get
            Set(value As String)
                _strStrokeJoin = value
            End Set
        End Property

        ''' <summary>
        ''' Same rule as FillOpacity: 0 forces the stroke colour to "none", so the colour has to be
        ''' assigned before the opacity.
        ''' </summary>
        Friend Property StrokeOpacity() As Double
            Get
                Return _dblStrokeOpacity
            End Get
            Set(value As Double)
                _dblStrokeOpacity = value
                If _dblStrokeOpacity = 0 Then
                    _strStrokeColor = "none"
                End If
            End Set
        End Property

        ''' <summary>
        ''' Only circle markers, single and multi lines, and polygons map to a known element; rect,
        ''' diamond, use, text and image markers all yield SymbolElementUnknown.
        ''' </summary>
        Friend ReadOnly Property SymbolElement() As SymbolElementEnum
            Get
                Select Case _intShapeType
                    Case ShapeTypeEnum.ShapeTypeCircleMarker
                        Return SymbolElementEnum.SymbolElementCircle
                    Case ShapeTypeEnum.ShapeTypeMultiLine, ShapeTypeEnum.ShapeTypeSingleLine
                        Return SymbolElementEnum.SymbolElementLine
                    Case ShapeTypeEnum.ShapeTypePolygon
                        Return SymbolElementEnum.SymbolElementPoly
                    Case Else
                        Return SymbolElementEnum.SymbolElementUnknown
                End Select
            End Get
        End Property
#End Region

#Region "Public methods"
        ''' <summary>
        ''' Builds a single rule such as ".L1LEG { fill:none;stroke:black }" for ID "L1" in the
        ''' legend. The "LEG"/"MAP" suffix keeps map and legend classes apart. Character and multi-line
        ''' styles return an empty string.
        ''' </summary>
        Friend Function GetCSSStyle(ID As String, forLegend As Boolean) As String
            ' The suffix becomes part of both the class name and any url(#...) reference, so map
            ' and legend copies of one ID never clash.
            Dim strSuffix As String = String.Empty
            If forLegend Then
                strSuffix = "LEG"
            Else
                strSuffix = "MAP"
            End If
            Dim strResult As String = String.Empty
            ' Only CSS, gradient, picture and hatching styles produce a rule; the two empty cases
            ' leave strResult empty on purpose.
            Select Case _intSymbolStyle
                Case SymbolStyleeEnum.SymbolStyleMultiLine
                Case SymbolStyleeEnum.SymbolStyleCharacter
                Case SymbolStyleeEnum.SymbolStyleCSS, SymbolStyleeEnum.SymbolStyleGradient, SymbolStyleeEnum.SymbolStylePicture, SymbolStyleeEnum.SymbolStyleHatching
                    Dim lstStyles As Dictionary(Of String, String) = AppendCSSStyles(ID, _blnShapeRendering, strSuffix)
                    ' For ID "L1" on the map with a hollow polygon and no outline, this gives
                    ' ".L1MAP { fill:none }".
                    strResult = "." + ID + strSuffix + " { " + GetStylestring(lstStyles) + " }"
            End Select
            Return strResult
        End Function

        Friend Sub SetChartPointerEventOff(chartPointerEventOff As Boolean)
            _blnChartPointerEventOff = chartPointerEventOff
        End Sub

        Friend Sub SetNeedsPointerEvent(hasPointerEvent As Boolean)
            _blnNeedsPointerEvent = hasPointerEvent
        End Sub
#End Region

#Region "private methods"
        ''' <summary>
        ''' Collects property/value pairs in a dictionary so GetStylestring can join them. Legend
        ''' output uses factor 1 and keeps widths within 1 and Constants.MaxStrokeWidth. Map output
        ''' multiplies widths and dashes by the project's window-to-map ratio and rounds them to the
        ''' project precision. Dictionary.Add throws on a duplicate key, so every key may be added
        ''' only once per call.
        ''' </summary>
        Private Function AppendCSSStyles(strID As String, blnShapeRender As Boolean, strSuffix As String) As Dictionary(Of String, String)
            Dim intPrecision As Integer = Management.ProjectFactory.GetProject.Precision
            Dim dblLegMapKoeff As Double = 1
            If strSuffix.ToLower <> "leg" Then
                dblLegMapKoeff = Management.ProjectFactory.GetProject.GetWindowToMapSizeRatio
            End If
            Dim lstStyles As New Dictionary(Of String, String)
            ' Shape types outside both cases, such as text or image markers, get only the optional
            ' shape-rendering entry.
            Select Case _intShapeType
                Case ShapeTypeEnum.ShapeTypePolygon, ShapeTypeEnum.ShapeTypeCircleMarker, _
                     ShapeTypeEnum.ShapeTypeRectMarker, ShapeTypeEnum.ShapeTypeDiamondMarker, _
                     ShapeTypeEnum.ShapeTypeUseMarker
                    Select Case _intSymbolStyle
                        Case SymbolStyleeEnum.SymbolStyleGradient, SymbolStyleeEnum.SymbolStylePicture, SymbolStyleeEnum.SymbolStyleHatching
                            ' Points the fill at a paint server whose id is ID plus suffix, e.g.
                            ' url(#L1LEG); the gradient, picture or hatch element must be written
                            ' elsewhere with exactly that id.
                            lstStyles.Add("fill", "url(#" + strID + strSuffix + ")")
                        Case Else
                            lstStyles.Add("fill", _strFillColor)
                    End Select
                    ' Box legend entries always get a thin black frame in the legend, whatever
                    ' outline the symbol itself has.
                    If _intLegEntryType = LegendEntryTypeEnum.LegEntryTypeBox And strSuffix.ToLower = "leg" Then
                        lstStyles.Add("stroke", "black")
                        lstStyles.Add("stroke-width", "1")
                    Else
                        ' No stroke keys at all when either width or opacity is zero, so SVG's
                        ' default of no stroke applies.
                        If _dblStrokeWidth > 0 And _dblStrokeOpacity > 0 Then
                            If strSuffix.ToLower = "leg" Then
                                If _intShapeType = ShapeTypeEnum.ShapeTypePolygon Then
                                    ' Both legend branches pass the width through
                                    ' GeneralHelpers.Between with 1 and Constants.MaxStrokeWidth
                                    ' as bounds; dblLegMapKoeff is 1 here.
                                    lstStyles.Add("stroke-width", GeneralHelpers.Between((_dblStrokeWidth * dblLegMapKoeff), 1, Constants.MaxStrokeWidth).ToString)
                                Else
                                    lstStyles.Add("stroke-width", GeneralHelpers.Between((_dblStrokeWidth * dblLegMapKoeff), 1, Constants.MaxStrokeWidth).ToString)
                                End If
                            Else
                                ' Example: width 0.4 and ratio 2.5 give 1.0, which is rounded to
                                ' the project precision by RoundPreventZero and then capped by
                                ' Constants.MaxStrokeWidth.
                                lstStyles.Add("stroke-width", Math.Min(ConvertHelpers.RoundPreventZero(_dblStrokeWidth * dblLegMapKoeff, intPrecision), Constants.MaxStrokeWidth).ToString)
                            End If
                            lstStyles.Add("stroke", _strStrokeColor)
                            ' A plain "<>" test is used, so both Nothing and "" skip the entry.
                            If _strStrokeCap <> "" Then lstStyles.Add("stroke-linecap", _strStrokeCap)
                            If _strStrokeJoin <> "" Then lstStyles.Add("stroke-linejoin", _strStrokeJoin)
                            ' Dashes get the same factor as the width, so the dash pattern keeps
                            ' its proportion to the line thickness.
                            If _lstDashs.Count > 0 Then lstStyles.Add("stroke-dasharray", GetDashArray(dblLegMapKoeff))
                        End If
                    End If
                    If strSuffix.ToLower = "leg" Then 'only in legend
                        ' Emitted only strictly between 0 and 1: 1 is the SVG default, and 0 has
                        ' already turned the fill into "none".
                        If _dblFillOpacity > 0 And _dblFillOpacity < 1 Then lstStyles.Add("fill-opacity", _dblFillOpacity.ToXmlString)
                    End If
                    ' Only unrotated squares get crisp rendering, because rotated squares would
                    ' render wrongly with it; the ContainsKey guard avoids a duplicate-key
                    ' exception.
                    If _intShapeType = ShapeTypeEnum.ShapeTypeRectMarker And _dblAngle = 0 Then
                        If Not lstStyles.ContainsKey("shape-rendering") Then lstStyles.Add("shape-rendering", "optimizeSpeed")
                    End If
                    ' Pointer-event rules apply to map output only; legend entries never get them.
                    If strSuffix.ToLower <> "leg" Then
                        ' With chart pointer events off, every non-polygon shape ignores the
                        ' mouse. Polygons fall through to the fill check below.
                        If _blnChartPointerEventOff And Not (_intShapeType = ShapeTypeEnum.ShapeTypePolygon) Then
                            lstStyles.Add("pointer-events", "none")
                        Else
                            ' "fill" is always present at this point because it is added first in
                            ' this branch. A hollow shape that needs events gets "all" when its
                            ' outline is visible, and otherwise "fill", so clicks inside still
                            ' register. Example: an unfilled polygon with a 1-unit outline becomes
                            ' "pointer-events:all".
                            If _blnNeedsPointerEvent And (_dblFillOpacity = 0 Or lstStyles("fill") = "none") Then
                                If _dblStrokeWidth > 0 And _dblStrokeOpacity > 0 Then
                                    lstStyles.Add("pointer-events", "all")
                                Else
                                    lstStyles.Add("pointer-events", "fill")
                                End If
                            End If
                        End If
                    End If
                Case ShapeTypeEnum.ShapeTypeMultiLine, ShapeTypeEnum.ShapeTypeSingleLine
                    ' Lines are never filled; only the stroke carries the symbol.
                    lstStyles.Add("fill", "none")
                    If _dblStrokeWidth > 0 Then
                        If _intSymbolStyle = SymbolStyleeEnum.SymbolStylePicture Then
                            ' Picture lines paint their stroke with the pattern element of the
                            ' same id plus suffix.
                            lstStyles.Add("stroke", "url(#" + strID + strSuffix + ")")
                        Else
                            lstStyles.Add("stroke", _strStrokeColor)
                        End If
                        If strSuffix.ToLower = "leg" Then 'only in legend
                            lstStyles.Add("stroke-width", GeneralHelpers.Between((_dblStrokeWidth * dblLegMapKoeff), 1, Constants.MaxStrokeWidth).ToString)
                        Else
                            lstStyles.Add("stroke-width", Math.Min(ConvertHelpers.RoundPreventZero(_dblStrokeWidth * dblLegMapKoeff, intPrecision), Constants.MaxStrokeWidth).ToString)
                        End If
                        If Not String.IsNullOrEmpty(_strStrokeCap) Then lstStyles.Add("stroke-linecap", _strStrokeCap)
                        If Not String.IsNullOrEmpty(_strStrokeJoin) Then lstStyles.Add("stroke-linejoin", _strStrokeJoin)
                        If _lstDashs.Count > 0 Then lstStyles.Add("stroke-dasharray", GetDashArray(dblLegMapKoeff))
                        If strSuffix.ToLower = "leg" Then 'only in legend
                            ' Like fill-opacity for areas, stroke-opacity is written only in the
                            ' legend and only for partial transparency.
                            If _dblStrokeOpacity > 0 And _dblStrokeOpacity < 1 Then lstStyles.Add("stroke-opacity", _dblStrokeOpacity.ToXmlString)
                        End If
                    End If
                    ' A line whose stroke opacity is zero still reacts to pointer events along its
                    ' stroke when chart pointer events are off.
                    If _blnChartPointerEventOff And _dblStrokeOpacity = 0 Then lstStyles.Add("pointer-events", "stroke")
            End Select
            ' Applies to every shape type; the ContainsKey check prevents a second entry when a
            ' rect marker already added one.
            If blnShapeRender Then
                If Not lstStyles.ContainsKey("shape-rendering") Then lstStyles.Add("shape-rendering", "optimizeSpeed")
            End If
            Return lstStyles
        End Function

        ''' <summary>
        ''' Builds one SVG path for a hatch line inside a pattern tile. The hatch direction is the
        ''' pattern rotation minus the symbol angle, moved into 0..360 by one added turn. Horizontal
        ''' directions (0, 180, 360) draw along x from 0 to the separation; vertical ones (90, 270)
        ''' draw along y. Any other direction leaves all four coordinates at 0. All lengths are
        ''' multiplied by dblWinToMapSizeRatio, and the pattern offset counts half.
        ''' </summary>
        Friend Function GetHatch(objPatterns As Patterns, dblWinToMapSizeRatio As Double) As XElement
            Dim dblDegree As Double = objPatterns.Rotation - _dblAngle
            If dblDegree < 0 Then
                ' Example: rotation 0 and symbol angle 90 give -90, which becomes 270 and so draws
                ' a vertical line.
                dblDegree = dblDegree + 360
            End If
            Dim dblStartX As Double = 0
            Dim dblStartY As Double = 0
            Dim dblEndX As Double = 0
            Dim dblEndY As Double = 0
            If dblDegree = 0 Or dblDegree = 180 Or dblDegree = 360 Then
                dblStartX = 0
                dblStartY = _dblHatchLineOffset * dblWinToMapSizeRatio + objPatterns.Offset * dblWinToMapSizeRatio / 2
                dblEndX = _dblSeparation * dblWinToMapSizeRatio
                dblEndY = _dblHatchLineOffset * dblWinToMapSizeRatio + objPatterns.Offset * dblWinToMapSizeRatio / 2
            ElseIf dblDegree = 90 Or dblDegree = 270 Then
                ' Example: hatch offset 2, pattern offset 4, separation 10 and ratio 1.5 give x =
                ' 3 + 3 = 6 and a path "M 6 0 L 6 15".
                dblStartX = _dblHatchLineOffset * dblWinToMapSizeRatio + objPatterns.Offset * dblWinToMapSizeRatio / 2
                dblStartY = 0
                dblEndX = _dblHatchLineOffset * dblWinToMapSizeRatio + objPatterns.Offset * dblWinToMapSizeRatio / 2
                dblEndY = _dblSeparation * dblWinToMapSizeRatio
            End If
            Dim strPathData As String = "M " + dblStartX.ToXmlString + " " + dblStartY.ToXmlString + " L " + dblEndX.ToXmlString + " " + dblEndY.ToXmlString
            ' Width is capped by Constants.MaxStrokeWidth, and stroke-opacity is always written,
            ' because the path carries its own inline style rather than a class.
            Dim strStyle As String = "fill:none; stroke-width:" + _
                                     Math.Min((_dblStrokeWidth * dblWinToMapSizeRatio), Constants.MaxStrokeWidth).ToXmlString + _
                                     "; stroke:" + _strStrokeColor + "; stroke-opacity:" + _dblStrokeOpacity.ToXmlString + _
                                     "; shape-rendering:optimizeSpeed"
            Dim xelt As New XElement(XName.Get("path"))
            xelt.Add(New XAttribute(XName.Get("d"), strPathData))
            xelt.Add(New XAttribute(XName.Get("style"), strStyle))
            Return xelt.CleanUpNS
        End Function

        Private Sub SetSymbolType(objSymbol As ISymbol)
            SetSymbolType(objSymbol, False, 0)
        End Sub

        Private Sub SetSymbolType(objSymbol As ISymbol, intLayerNr As Integer)
            SetSymbolType(objSymbol, False, intLayerNr)
        End Sub

        Private Sub SetSymbolType(objSymbol As ISymbol, blnIsMulti As Boolean)
            SetSymbolType(objSymbol, blnIsMulti, 0)
        End Sub

        ''' <summary>
        ''' Dispatches on the symbol's interfaces; the first matching branch wins. Nothing,
        ''' multi-layer symbols and chart symbols return at once and leave every field at its
        ''' default.
        ''' </summary>
        Private Sub SetSymbolType(objSymbol As ISymbol, blnIsMulti As Boolean, intLayerNo As Integer)
            If objSymbol Is Nothing Then Return
            If TypeOf (objSymbol) Is IMultiLayerFillSymbol Then Return
            If TypeOf (objSymbol) Is IMultiLayerLineSymbol Then Return
            If TypeOf (objSymbol) Is IMultiLayerMarkerSymbol Then Return
            If TypeOf (objSymbol) Is IBarChartSymbol Then Return
            If TypeOf (objSymbol) Is IPieChartSymbol Then Return
            If TypeOf (objSymbol) Is IStackedChartSymbol Then Return

            If TypeOf (objSymbol) Is ISimpleFillSymbol Then
                AnalyseSimpleFillSymbol(objSymbol)
            ElseIf TypeOf (objSymbol) Is ILineFillSymbol Then
                AnalyseLineFillSymbol(objSymbol)
            ElseIf TypeOf (objSymbol) Is IGradientFillSymbol Then
                AnalyseGradientFillSymbol(objSymbol)
            ElseIf TypeOf (objSymbol) Is IPictureFillSymbol Then
                AnalysePictureFillSymbol(objSymbol)
            ElseIf TypeOf (objSymbol) Is ISimpleLineSymbol Then
                AnalyseSimpleLineSymbol(objSymbol)
            ElseIf TypeOf (objSymbol) Is ICartographicLineSymbol And _
                Not (TypeOf (objSymbol) Is IMarkerLineSymbol Or _
                     TypeOf (objSymbol) Is IHashLineSymbol) Then
                AnalyseCartographicLineSymbol(objSymbol)
            ElseIf TypeOf (objSymbol) Is IPictureLineSymbol Then
                AnalysePictureLineSymbol(objSymbol)
            ElseIf TypeOf (objSymbol) Is ISimpleMarkerSymbol Then
                AnalyseSimpleMarkerSymbol(objSymbol)
            ElseIf TypeOf (objSymbol) Is ICharacterMarkerSymbol Then
                AnalyseCharacterMarkerSymbol(objSymbol, blnIsMulti, intLayerNo)
            ElseIf TypeOf (objSymbol) Is IPictureMarkerSymbol Then
                AnalysePictureMarkerSymbol(objSymbol)
            ElseIf TypeOf (objSymbol) Is IArrowMarkerSymbol Then
                AnalyseArrowMarkerSymbol(objSymbol)
            ElseIf TypeOf (objSymbol) Is IColorRampSymbol Then
                AnalyseColorRampSymbol(objSymbol)
            ElseIf TypeOf (objSymbol) Is IColorSymbol Then
                AnalyseColorSymbol(objSymbol)
            ElseIf TypeOf (objSymbol) Is IMarkerFillSymbol Then
                AnalyseMarkerFillSymbol(objSymbol)
            ElseIf TypeOf (objSymbol) Is IHashLineSymbol Then
                AnalyseHashLineSymbol(objSymbol)
            ElseIf TypeOf (objSymbol) Is IMarkerLineSymbol Then
                AnalyseMarkerLineSymbol(objSymbol)
            ElseIf TypeOf (objSymbol) Is IDotDensityFillSymbol Then
                'not found yet
            End If

        End Sub

#Region "AnalyseSymbolTypes"
        ''' <summary>
        ''' The outline is read before the fill; both write separate fields, so this order only
        ''' matters for stroke versus fill state.
        ''' </summary>
        Private Sub AnalyseSimpleFillSymbol(objSimpleFillSymbol As ISimpleFillSymbol)
            _intShapeType = ShapeTypeEnum.ShapeTypePolygon
            _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolPath
            _intSymbolStyle = SymbolStyleeEnum.SymbolStyleCSS
            SetLineProperties(objSimpleFillSymbol.Outline)
            MakeFillColorSettings(objSimpleFillSymbol.Color)
        End Sub

        ''' <summary>
        ''' Sets no shape type or style; it only gathers the outline, angle, separation and offset
        ''' that GetHatch reads. A fill without a line symbol leaves everything unset.
        ''' </summary>
        Private Sub AnalyseLineFillSymbol(objLineFillSymbol As ILineFillSymbol)
            Dim linS As ILineSymbol = objLineFillSymbol.LineSymbol
            If Not linS Is Nothing Then
                SetLineProperties(linS)
                _dblAngle = objLineFillSymbol.Angle
                _dblSeparation = objLineFillSymbol.Separation
                _dblHatchLineOffset = objLineFillSymbol.Offset
            End If
        End Sub

        ''' <summary>
        ''' Copies the ramp parameters into a Gradients object, which also makes HasGradients True;
        ''' the fill then points to url(#ID+suffix).
        ''' </summary>
        Private Sub AnalyseGradientFillSymbol(objGradientFillSymbol As IGradientFillSymbol)
            _intShapeType = ShapeTypeEnum.ShapeTypePolygon
            _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolPath
            _intSymbolStyle = SymbolStyleeEnum.SymbolStyleGradient
            _objGradients = New Gradients
            _objGradients.GradientType = objGradientFillSymbol.Style
            _objGradients.ColorRamp = objGradientFillSymbol.ColorRamp
            _objGradients.GradientAngle = objGradientFillSymbol.GradientAngle
            _objGradients.GradientPercentage = objGradientFillSymbol.GradientPercentage
            SetLineProperties(objGradientFillSymbol.Outline)
        End Sub

        Private Sub AnalysePictureFillSymbol(objPictureFillSymbol As IPictureFillSymbol)
            _intShapeType = ShapeTypeEnum.ShapeTypePolygon
            _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolPath
            ' The picture style makes AppendCSSStyles reference the pattern element by id instead
            ' of writing a colour.
            _intSymbolStyle = SymbolStyleeEnum.SymbolStylePicture
            Dim objPatterns As New Patterns
            Dim objFillSymbol As IFillProperties = objPictureFillSymbol
            objPatterns.XScale = objPictureFillSymbol.XScale
            objPatterns.YScale = objPictureFillSymbol.YScale
            objPatterns.Rotation = objPictureFillSymbol.Angle
            objPatterns.XSeparation = objFillSymbol.XSeparation
            objPatterns.YSeparation = objFillSymbol.YSeparation
            SetLineProperties(objPictureFillSymbol.Outline)
        End Sub

        ''' <summary>
        ''' Simple lines are not cartographic, so SetLineProperties stores no cap for them; the
        ''' round cap is set afterwards and is always emitted.
        ''' </summary>
        Private Sub AnalyseSimpleLineSymbol(objSimpleLineSymbol As ISimpleLineSymbol)
            _intSymbolStyle = SymbolStyleeEnum.SymbolStyleCSS
            _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolPath
            _intShapeType = ShapeTypeEnum.ShapeTypeSingleLine
            SetLineProperties(objSimpleLineSymbol)
            _strStrokeCap = "round"
        End Sub

        Private Sub AnalyseCartographicLineSymbol(objCartographicLineSymbol As ICartographicLineSymbol)
            _intSymbolStyle = SymbolStyleeEnum.SymbolStyleCSS
            _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolPath
            _intShapeType = ShapeTypeEnum.ShapeTypeSingleLine
            ' Dashes, cap and join come from SetLineProperties, because a cartographic symbol
            ' passes its template check there.
            SetLineProperties(objCartographicLineSymbol)
            Dim objLineProperties As ILineProperties = objCartographicLineSymbol
            Dim objTemplate As ITemplate = objLineProperties.Template
            Dim objLineDecoration1 As ILineDecoration = objLineProperties.LineDecoration
            If Not objLineDecoration1 Is Nothing Then
                If objLineDecoration1.ElementCount > 0 Then
                    Dim SimpleLineDecorationElement As ISimpleLineDecorationElement = objLineDecoration1.Element(0)
                    If Not SimpleLineDecorationElement Is Nothing Then
                        Dim markSym As IMarkerSymbol = SimpleLineDecorationElement.MarkerSymbol
                        If TypeOf (markSym) Is IMultiLayerMarkerSymbol Then
                            Dim objMultiLayerMarkerSymbol1 As IMultiLayerMarkerSymbol = markSym
                            If objMultiLayerMarkerSymbol1.LayerCount > 0 Then
                                markSym = objMultiLayerMarkerSymbol1.Layer(0)
                            End If
                        End If

                    End If
                End If
            End If
        End Sub

        Private Sub AnalysePictureLineSymbol(objPictureLineSymbol As IPictureLineSymbol)
            _intShapeType = ShapeTypeEnum.ShapeTypeSingleLine
            _intSymbolStyle = SymbolStyleeEnum.SymbolStylePicture
            _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolPath
            Dim objPatterns As New Patterns
            objPatterns.XScale = objPictureLineSymbol.XScale
            objPatterns.YScale = objPictureLineSymbol.YScale
            SetLineProperties(objPictureLineSymbol)
        End Sub

        ''' <summary>
        ''' Circles use half the size as radius; squares and diamonds use the full size. Example:
        ''' size 8 gives radius 4 for a circle and 8 for a square.
        ''' </summary>
        Private Sub AnalyseSimpleMarkerSymbol(objSimpleMarkerSymbol As ISimpleMarkerSymbol)
            _dblAngle = objSimpleMarkerSymbol.Angle
            _dblMarkerXOffset = objSimpleMarkerSymbol.XOffset
            _dblMarkerYOffset = objSimpleMarkerSymbol.YOffset
            _dblMarkerRadius = objSimpleMarkerSymbol.Size / 2
            _intSymbolStyle = SymbolStyleeEnum.SymbolStyleCSS
            Select Case objSimpleMarkerSymbol.Style
                Case esriSimpleMarkerStyle.esriSMSSquare
                    '-- optimizeSpeed macht eckige kasten, wenn die Grafik aber gedreht ist, werden die kaesten nicht korrekt gerendert -> also hoher dblAngle wird das nicht gesetzt
                    _intShapeType = ShapeTypeEnum.ShapeTypeRectMarker
                    _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolNone
                    _dblMarkerRadius = objSimpleMarkerSymbol.Size
                Case esriSimpleMarkerStyle.esriSMSDiamond
                    _intShapeType = ShapeTypeEnum.ShapeTypeDiamondMarker
                    _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolNone
                    _dblMarkerRadius = objSimpleMarkerSymbol.Size
                    ' A diamond is drawn as a square turned by an extra 45 degrees on top of the
                    ' symbol's own angle.
                    _dblAngle += 45
                Case Else
                    _intShapeType = ShapeTypeEnum.ShapeTypeCircleMarker
                    _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolCircle
            End Select
            MakeFillColorSettings(objSimpleMarkerSymbol.Color)
            ' Without an outline the stroke width stays 0, so AppendCSSStyles writes no stroke at
            ' all.
            If objSimpleMarkerSymbol.Outline Then
                MakeStrokeColorSettings(objSimpleMarkerSymbol.OutlineColor)
                _dblStrokeWidth = objSimpleMarkerSymbol.OutlineSize
            End If
        End Sub

        ''' <summary>
        ''' Character markers produce no CSS rule; the glyph data goes into a Character object kept
        ''' in _lstLegChars. Inside a multi-symbol the fill colour is not taken from this layer.
        ''' </summary>
        Private Sub AnalyseCharacterMarkerSymbol(objCharakterMarkerSymbol As ICharacterMarkerSymbol, blnIsMulti As Boolean, intLayerNo As Integer)
            _intSymbolStyle = SymbolStyleeEnum.SymbolStyleCharacter
            _intShapeType = ShapeTypeEnum.ShapeTypeTextMarker
            _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolText
            _dblAngle = objCharakterMarkerSymbol.Angle
            If Not blnIsMulti Then MakeFillColorSettings(objCharakterMarkerSymbol.Color)
            Dim objChar As New Character(objCharakterMarkerSymbol)
            objChar.ChartPointerEventsOff = _blnChartPointerEventOff
            ' Only invisible glyphs, with opacity 0 or a null colour, copy the pointer-event flag,
            ' so they can still be hit.
            If (ConvertHelpers.ConvertOpacityToPercent(objCharakterMarkerSymbol.Color.Transparency) = 0) Or _
                objCharakterMarkerSymbol.Color.NullColor Then
                objChar.PointerEvents = _blnNeedsPointerEvent
            End If
            _lstLegChars.Add(objChar)
        End Sub

        ''' <summary>
        ''' Image markers keep only placement data; the full size is stored as radius, and no fill
        ''' or stroke is set.
        ''' </summary>
        Private Sub AnalysePictureMarkerSymbol(objPictureMarkerSymbol As IPictureMarkerSymbol)
            Dim objPictureDisp As IPictureDisp = objPictureMarkerSymbol.Picture
            _intShapeType = ShapeTypeEnum.ShapeTypeImageMarker
            _intSymbolStyle = SymbolStyleeEnum.SymbolStylePicture
            _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolImage
            _dblMarkerXOffset = objPictureMarkerSymbol.XOffset
            _dblMarkerYOffset = objPictureMarkerSymbol.YOffset
            _dblAngle = objPictureMarkerSymbol.Angle
            _dblMarkerRadius = objPictureMarkerSymbol.Size
        End Sub

        ''' <summary>
        ''' Arrow markers are drawn as circles with half the symbol size as radius, filled with the
        ''' arrow colour.
        ''' </summary>
        Private Sub AnalyseArrowMarkerSymbol(objArrowMarkerSymbol As IArrowMarkerSymbol)
            _intShapeType = ShapeTypeEnum.ShapeTypeCircleMarker
            _intSymbolStyle = SymbolStyleeEnum.SymbolStyleCSS
            MakeFillColorSettings(objArrowMarkerSymbol.Color)
            _dblMarkerRadius = objArrowMarkerSymbol.Size / 2
        End Sub

        ''' <summary>
        ''' Used for colour-ramp legend entries: a vertical gradient (angle 270) across the whole
        ''' box (percentage 1).
        ''' </summary>
        Private Sub AnalyseColorRampSymbol(objColorRampSymbol As IColorRampSymbol)
            _intLegEntryType = LegendEntryTypeEnum.LegEntryTypeColorRamp
            _intShapeType = ShapeTypeEnum.ShapeTypePolygon
            _intSymbolStyle = SymbolStyleeEnum.SymbolStyleGradient
            _objGradients = New Gradients
            _objGradients.ColorRamp = objColorRampSymbol.ColorRamp
            _objGradients.GradientAngle = 270
            _objGradients.GradientPercentage = 1
        End Sub

        ''' <summary>
        ''' The stroke gets width 1 and opacity 1, but the stroke colour keeps its default value.
        ''' </summary>
        Private Sub AnalyseColorSymbol(objColorSymbol As IColorSymbol)
            _intShapeType = ShapeTypeEnum.ShapeTypePolygon
            _intSymbolStyle = SymbolStyleeEnum.SymbolStyleCSS
            StrokeOpacity = 1
            _dblStrokeWidth = 1
            If Not objColorSymbol.Color Is Nothing Then
                ' The colour is assigned before FillOpacity, so a fully transparent colour still
                ' ends as "none".
                _strFillColor = ConvertHelpers.GetRGBStringFromColor(objColorSymbol.Color)
                FillOpacity = ConvertHelpers.ConvertOpacityToPercent(objColorSymbol.Color.Transparency)
            End If
        End Sub

        Private Sub AnalyseMarkerFillSymbol(objMarkerFillSymbol As IMarkerFillSymbol)
            _intShapeType = ShapeTypeEnum.ShapeTypePolygon
            _intSymbolStyle = SymbolStyleeEnum.SymbolStyleCSS
            MakeFillColorSettings(objMarkerFillSymbol.Color)
            ' Outline colour and width are taken only when an outline exists; otherwise no stroke
            ' is emitted.
            If Not objMarkerFillSymbol.Outline Is Nothing Then
                MakeStrokeColorSettings(objMarkerFillSymbol.Outline.Color)
                _dblStrokeWidth = objMarkerFillSymbol.Outline.Width
                MakeFillColorSettings(objMarkerFillSymbol.Color)
            End If
        End Sub

        ''' <summary>
        ''' Takes only the overall colour and width; hash marks are drawn as a plain solid stroke.
        ''' </summary>
        Private Sub AnalyseHashLineSymbol(objHashLineSymbol As IHashLineSymbol)
            _intShapeType = ShapeTypeEnum.ShapeTypeSingleLine
            _intSymbolStyle = SymbolStyleeEnum.SymbolStyleCSS
            MakeStrokeColorSettings(objHashLineSymbol.Color)
            _dblStrokeWidth = objHashLineSymbol.Width
        End Sub

        ''' <summary>
        ''' Same as hash lines: the markers along the line are reduced to a solid stroke of the
        ''' symbol colour and width.
        ''' </summary>
        Private Sub AnalyseMarkerLineSymbol(objMarkerLineSymbol As IMarkerLineSymbol)
            _intShapeType = ShapeTypeEnum.ShapeTypeSingleLine
            _intSymbolStyle = SymbolStyleeEnum.SymbolStyleCSS
            MakeStrokeColorSettings(objMarkerLineSymbol.Color)
            _dblStrokeWidth = objMarkerLineSymbol.Width
        End Sub
#End Region

        ''' <summary>
        ''' A Nothing colour keeps the previous stroke colour. The opacity is applied after the
        ''' colour so that zero opacity can override it with "none".
        ''' </summary>
        Private Sub MakeStrokeColorSettings(objColor As IColor)
            If Not objColor Is Nothing Then
                _strStrokeColor = ConvertHelpers.GetRGBStringFromColor(objColor)
                StrokeOpacity = ConvertHelpers.ConvertOpacityToPercent(objColor.Transparency)
            End If
        End Sub

        ''' <summary>
        ''' The null-colour check runs last, so it wins over both the RGB string and the opacity.
        ''' Example: a null colour with full opacity still gives fill "none".
        ''' </summary>
        Private Sub MakeFillColorSettings(objColor As IColor)
            If Not objColor Is Nothing Then
                _strFillColor = ConvertHelpers.GetRGBStringFromColor(objColor)
                FillOpacity = ConvertHelpers.ConvertOpacityToPercent(objColor.Transparency)
                If objColor.NullColor Then
                    _strFillColor = "none"
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns the reference size unchanged; getTransWidth derives the width from it.
        ''' </summary>
        Private Function getTransHeight(objPic As IPictureDisp, dblRefSize As Double) As Double
            Return dblRefSize
        End Function

        Private Function getTransWidth(objPic As IPictureDisp, dblRefSize As Double) As Double
            ' Keeps the picture's aspect ratio: a 40 by 20 picture with reference 10 gives width
            ' 20. The "/" operator divides as floating point, so a zero height gives an infinite
            ' value rather than an exception.
            Return (objPic.Width * dblRefSize) / objPic.Height
        End Function

        ''' <summary>
        ''' Returns False, with nothing set, for no symbol, zero width or a colourless non-picture line.
        ''' Width and colour always come from the outer symbol, even when it is multi-layer.
        ''' </summary>
        Private Function SetLineProperties(objLineSymbol As ILineSymbol) As Boolean
            ' Besides setting width and colour, this reads the dash template, cap and join of the
            ' first visible layer of a multi-layer symbol. Marker, hash and non-cartographic lines
            ' return True without dashes, cap or join.
            If objLineSymbol Is Nothing Then Return False
            If objLineSymbol.Color Is Nothing And Not TypeOf (objLineSymbol) Is IPictureLineSymbol Then Return False 'at least  color or Picture!!!
            If objLineSymbol.Width = 0 Then Return False
            _dblStrokeWidth = objLineSymbol.Width
            MakeStrokeColorSettings(objLineSymbol.Color)
            If TypeOf objLineSymbol Is IMultiLayerLineSymbol Then
                Dim objML As IMultiLayerLineSymbol = objLineSymbol
                Dim objMLV As ILayerVisible = objLineSymbol
                ' Stops at the first visible layer; if no layer is visible, the outer symbol
                ' itself is checked below.
                For intI As Integer = 0 To objML.LayerCount - 1
                    If objMLV.LayerVisible(intI) Then
                        objLineSymbol = objML.Layer(intI)
                        Exit For
                    End If
                Next
            End If
            If TypeOf (objLineSymbol) Is IMarkerLineSymbol Then Return True
            If TypeOf (objLineSymbol) Is IHashLineSymbol Then Return True
            If TypeOf (objLineSymbol) Is ICartographicLineSymbol = False Then Return True
            Dim objTemplate As ITemplate = CType(objLineSymbol, ILineProperties).Template
            If Not objTemplate Is Nothing Then
                Dim dblInterval As Double = objTemplate.Interval
                If objTemplate.PatternElementCount > 0 Then 'template outline
                    Dim dblPatternLength As Double = Double.NaN
                    Dim dblGap As Double = Double.NaN
                    ' Each pattern element adds one dash and one gap scaled by the interval.
                    ' Example: interval 2 with elements (3,1) and (1,1) gives 6,2,2,2.
                    For intJ As Integer = 0 To objTemplate.PatternElementCount - 1
                        objTemplate.GetPatternElement(intJ, dblPatternLength, dblGap)
                        _lstDashs.Add(dblPatternLength * dblInterval)
                        _lstDashs.Add(dblGap * dblInterval)
                    Next
                End If
            End If
            Dim objLine As ICartographicLineSymbol = CType(objLineSymbol, ICartographicLineSymbol)
            ' Butt caps and any other style leave the cap empty, so no stroke-linecap is written
            ' and SVG's butt default applies.
            Select Case objLine.Cap 'cap settings
                Case esriLineCapStyle.esriLCSRound
                    _strStrokeCap = "round"
                Case esriLineCapStyle.esriLCSSquare
                    _strStrokeCap = "square"
                Case Else
                    _strStrokeCap = String.Empty
            End Select
            ' The join is read only for solid lines; a dashed line keeps whatever join was set
            ' before.
            If _lstDashs.Count = 0 Then 'joint settings
                Select Case objLine.Join
                    Case esriLineJoinStyle.esriLJSRound
                        _strStrokeJoin = "round"
                    Case esriLineJoinStyle.esriLJSBevel
                        _strStrokeJoin = "bevel"
                    Case Else
                        _strStrokeJoin = String.Empty
                End Select
            End If
            Return True
        End Function

        ''' <summary>
        ''' Joins the entries as key:value pairs separated by ";" and cuts the leading separator.
        ''' Example: fill none and stroke black give "fill:none;stroke:black". Entries with an empty
        ''' key are skipped; an empty dictionary gives an empty string.
        ''' </summary>
        Private Function GetStylestring(lstStyles As Dictionary(Of String, String)) As String
            Dim objBuilder As New StringBuilder
            For Each objEntry In lstStyles
                If Not String.IsNullOrEmpty(objEntry.Key) Then
                    objBuilder.Append(";" + objEntry.Key + ":" + objEntry.Value)
                End If
            Next
            If objBuilder.Length = 0 Then
                GetStylestring = String.Empty
            Else
                GetStylestring = objBuilder.ToString(1, objBuilder.ToString.Length - 1)
            End If
        End Function

        ''' <summary>
        ''' Scales every stored dash and gap by the given factor and joins them with commas.
        ''' Example: dashes 6,2 with factor 1.5 give "9,3".
        ''' </summary>
        Private Function GetDashArray(dblLegMapKoeff As Double) As String
            Dim objBuilder As New StringBuilder
            For Each dblDash In _lstDashs
                objBuilder.Append("," + (dblDash * dblLegMapKoeff).ToXmlString)
            Next
            If objBuilder.Length = 0 Then
                GetDashArray = String.Empty
            Else
                GetDashArray = objBuilder.ToString(1, objBuilder.ToString.Length - 1)
            End If
        End Function
#End Region

    End Class
End Namespace

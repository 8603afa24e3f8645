' Turns one ArcGIS symbol, legend class or renderer into a legend entry that can emit SVG elements
' for the legend and CSS rules for both the legend and the map. An Initialize overload hands the
' symbol to SetSymbolType, which dispatches on its interface to an Analyse routine. That routine
' fills in the shape type, symbol style, sizes, colours and dashes, may create gradient, pattern
' or line-decoration helpers, and may add child entries for layers, hatch lines or chart segments.
' Later calls read that state: GetSVGCode and its helpers draw the legend box, while
' GetStylesAsCss and GetStylesAsList build style dictionaries with a LEG or MAP suffix and share
' identical map rules through a dictionary the caller passes in. ID and the pointer-event flags
' must be set before Initialize, because the analysis copies them into child entries and character
' markers. Picture symbols are rendered to raster files in the project's symbols folder and linked
' through ImageUri.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Coretools
Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports albefen.Mappetizer4ArcGIS.Core.Symbols

Namespace Legend
Partial Public Class MVLegendEntry

    '#Region "Properties"
    ' #################################################################################################################

    Private _blnChartPointerEventOff As Boolean = False
    ''' <summary>
    ''' Set once the first outline found in a multi-layer hatch fill has been applied, so outlines
    ''' of later layers do not overwrite the stroke settings already taken.
    ''' </summary>
    Private _blnHasOutline As Boolean = False
    ''' <summary>
    ''' Recomputed by every GetStylesAsCss call; true only after a map pass that emitted at least
    ''' one rule or reused another entry's class.
    ''' </summary>
    Private _blnHasCSSEntries As Boolean = False
    ''' <summary>
    ''' Copied into character markers while they are analysed, so it only reaches them if
    ''' SetNeedsPointerEvent is called before Initialize; AppendStyleEntries also reads it when
    ''' building map styles.
    ''' </summary>
    Private _blnNeedsPointerEvent As Boolean = False
    ''' <summary>
    ''' Lets ConvertFont2PictureMarker fit width and height to the rendered bitmap only once per
    ''' entry, even when the image is rendered again.
    ''' </summary>
    Private _blnNeedsWidthHeightCorrection As Boolean = True

    ''' <summary>
    ''' Rotation as read from the ArcGIS symbol (plus 45 for diamonds); the public Angle property
    ''' exposes it negated.
    ''' </summary>
    Private _dblAngle As Double
    ''' <summary>
    ''' Fill opacity as a fraction kept apart from the colour string; the FillOpacity setter turns
    ''' the fill colour into none when it is set to 0.
    ''' </summary>
    Private _dblFillOpacity As Double = 1.0
    ''' <summary>
    ''' _dblHeight and _dblWidth hold the drawn symbol size in legend units; each Analyse routine
    ''' overwrites them for its symbol type, and the Height and Width properties return them rounded
    ''' to integers.
    ''' </summary>
    Private _dblHeight As Double
    ''' <summary>
    ''' Half the marker size for circles and pies, the full side for square and diamond markers, and
    ''' the full size for picture markers; drawing code uses it as radius or as rect side depending
    ''' on the shape.
    ''' </summary>
    Private _dblMarkerRadius As Double
    ''' <summary>
    ''' Hatch offset and separation come from a line fill symbol and are only consumed by GetHatch,
    ''' which runs on the child entries of a hatched polygon.
    ''' </summary>
    Private _dblHatchLineOffset As Double
    Private _dblSeparation As Double
    ''' <summary>
    ''' Stroke opacity as a fraction; setting StrokeOpacity to 0 turns the stroke colour into none.
    ''' </summary>
    Private _dblStrokeOpacity As Double = 1
    Private _dblMarkerXOffset As Double
    Private _dblMarkerYOffset As Double
    Private _dblWidth As Double
    ''' <summary>
    ''' Only used while there is no parent legend; otherwise the private ReferenceScaleRatio
    ''' property returns the parent's value.
    ''' </summary>
    Private _dblReferenceScaleRatio As Double = 1.0

    ''' <summary>
    ''' Chosen at construction, but the chart and colour ramp analyses overwrite it, which changes
    ''' the branch GetSVGCode takes and is passed on to child entries.
    ''' </summary>
    Private _intLegEntryType As LegendEntryTypeEnum
    Private _intScaleSymbolType As ScaleSymbolTypeEnum
    Private _intSymbolStyle As SymbolStyleeEnum
    Private _intShapeType As ShapeTypeEnum
    Private _intTop As Integer
    '#End Region

    Private _lstDashs As List(Of Double)
    ''' <summary>
    ''' Characters of a character marker, one per analysed glyph layer; they are drawn as text and
    ''' tspan elements or fed to the font-to-image conversion.
    ''' </summary>
    Private _lstLegChars As List(Of Character)
    ''' <summary>
    ''' Child entries created for hatch layers, line layers and chart segments; each shares this
    ''' entry's parent legend and reference scale ratio and is drawn and styled in list order.
    ''' </summary>
    Private _lstSubLegendEntries As List(Of MVLegendEntry)

    ''' <summary>
    ''' Only set for gradient fills and colour ramps; HasGradients and GetSvgCodeForGradients test
    ''' it for Nothing.
    ''' </summary>
    Private _objGradients As Gradients 'hier bleiben, weil nur anbdersweitig zu übergeben ist.
    ''' <summary>
    ''' Standard box in which the legend symbol is drawn, 24 wide and 12 high; rect sizes, line
    ''' lengths and centring use it, while GetSVGCode may only enlarge the height it passes on.
    ''' </summary>
    Private _objLegBoxSize As MVSize
    ''' <summary>
    ''' _objSymbol is the symbol being analysed and drawn and can be replaced by a single visible
    ''' sub-layer; _objSymbolPreProcessed keeps the symbol first handed in, which IsSymbolIdentical
    ''' compares against.
    ''' </summary>
    Private _objSymbol As ISymbol
    Private _objSymbolPreProcessed As ISymbol
    Private _objParentLegend As MVLegend
    ''' <summary>
    ''' Created only by the hatch, picture fill and picture line analyses; PatternsWidth,
    ''' PatternsHeight and the use-marker drawing dereference it, so they may only run after one of
    ''' those analyses.
    ''' </summary>
    Private _objPatterns As Patterns 'hier bleiben, weil nur anbdersweitig zu übergeben ist
    ''' <summary>
    ''' Set only when a cartographic line carries an arrow decoration; HasMarkers and
    ''' GetSvgCodeForMarkers depend on it.
    ''' </summary>
    Private _objLineDecorations As LineDecorations

    ''' <summary>
    ''' Set by GetStylesAsCss to the ID of an earlier entry whose map style string was identical;
    ''' empty means this entry owns its own class.
    ''' </summary>
    Private _strClassIDForMap As String = String.Empty
    ''' <summary>
    ''' Colour strings default to none, so an entry whose analysis sets no colour paints nothing.
    ''' </summary>
    Private _strFillColor As String = "none"
    ''' <summary>
    ''' Empty means no stroke-linecap is written; SetLineProperties sets round or square, and simple
    ''' lines force round.
    ''' </summary>
    Private _strStrokeCap As String = String.Empty
    Private _strStrokeColor As String = "none"
    ''' <summary>
    ''' Relative link of the form ../symbols/name.ext; the ImageUri getter validates it against the
    ''' file system on every read.
    ''' </summary>
    Private _strImageUri As String = String.Empty

    ''' <summary>
    ''' When true, character markers are drawn from a rendered image instead of font glyphs; Angle,
    ''' ShapeType, ScaleSymbolType and the text-marker drawing change their answer on it.
    ''' </summary>
    Public Property CharacterAsPicture() As Boolean
    Friend Property Heading() As String  'Feld für die Überschrift, wenn Heading
    ''' <summary>
    ''' Base of every CSS class and element id this entry writes; child entries append a letter or a
    ''' dash and an index to it, so it must be assigned before Initialize.
    ''' </summary>
    Public Property ID() As String  ' - Filename ohne Endung
    ''' <summary>
    ''' True for entries created as layers of a multi-layer symbol; GetStylesAsList then keeps a
    ''' single-line layer's stroke in map styles even when colour is set in code.
    ''' </summary>
    Friend Property IsPartOfMultisymbol() As Boolean
    Public Property Label() As String  ' - dieses Label hält der Kartenautor, also gewissermaßen der Layerentwickler, für so suggestiv, dass er es sinnvollerweise übersetzbar anlegen würde.
    Public Property Left() As Integer
    Friend Property StrokeJoin() As String  'Eigenschaft des Aussehens wie "miter" oder "round"
    ''' <summary>
    ''' Stroke width in symbol units; AppendStyleEntries scales and bounds it, and SymbolSize
    ''' reports it for lines.
    ''' </summary>
    Public Property StrokeWidth() As Double
    'Bestimmt, ob der Style im Code festgelegt wird.
    Friend Property StyleInCode() As Boolean
    '#End Region

    '#Region "Constructor"
    ' #################################################################################################################
    Public Sub New(parentLegend As MVLegend, legendEntryType As LegendEntryTypeEnum)
        ' Reads the ratio from parentLegend, so this overload needs a parent; passing Nothing
        ' throws before any field is set.
        InitializeNew(parentLegend, legendEntryType, parentLegend.ReferenceScaleRatio)
    End Sub

    ''' <summary>
    ''' Used for child entries, which pass on the creating entry's ratio explicitly.
    ''' </summary>
    Public Sub New(parentLegend As MVLegend, legendEntryType As LegendEntryTypeEnum, referenceScaleRatio As Double)
        InitializeNew(parentLegend, legendEntryType, referenceScaleRatio)
    End Sub

    ''' <summary>
    ''' Shared by both constructors; shape type and symbol style stay at their enum defaults until
    ''' an Initialize overload analyses a symbol.
    ''' </summary>
    Private Sub InitializeNew(parentLegend As MVLegend, legendEntryType As LegendEntryTypeEnum, referenceScaleRatio As Double)
        _objParentLegend = parentLegend
        _blnNeedsWidthHeightCorrection = True
        ' Width and height start equal to the box, 24 by 12, and keep these values for symbols
        ' whose analysis sets no size.
        _objLegBoxSize = New MVSize(24, 12)
        _dblHeight = _objLegBoxSize.Height
        _dblWidth = _objLegBoxSize.Width
        _dblReferenceScaleRatio = referenceScaleRatio

        _intLegEntryType = legendEntryType
        _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolNone
        _lstDashs = New List(Of Double)
        _lstLegChars = New List(Of Character)
        _lstSubLegendEntries = New List(Of MVLegendEntry)
        ID = String.Empty
        StyleInCode = False
        Top = 0
    End Sub

    ' #################################################################################################################
    '#End Region


    '#Region "Getter-Setter"
    ' #################################################################################################################

    Public ReadOnly Property Angle() As Double
        Get
            ' Picture characters are rotated when the image is rendered, so the image itself is
            ' not rotated again; every other angle is negated to reverse the rotation direction
            ' for SVG rotate().
            If _intShapeType = ShapeTypeEnum.ShapeTypeTextMarker And CharacterAsPicture = True Then
                Return 0.0
            Else
                Return _dblAngle * -1
            End If
        End Get
    End Property

    Public ReadOnly Property EntryType() As LegendEntryTypeEnum
        Get
            Return _intLegEntryType
        End Get
    End Property

    Public ReadOnly Property FillColor() As String
        Get
            Return _strFillColor
        End Get
    End Property

    Public Property FillOpacity() As Double
        Get
            Return _dblFillOpacity
        End Get
        Set(value As Double)
            _dblFillOpacity = value
            ' A later non-zero value does not bring the colour back, so the colour must be written
            ' before the opacity, as MakeFillColorSettings does.
            If _dblFillOpacity = 0 Then _strFillColor = "none"
        End Set
    End Property

    Public ReadOnly Property HasCSSEntries() As Boolean
        Get
            Return _blnHasCSSEntries
        End Get
    End Property

    Public ReadOnly Property HasDashes() As Boolean
        Get
            ' True as soon as SetLineProperties has stored any dash or gap length.
            If _lstDashs.Count > 0 Then Return True Else Return False
        End Get
    End Property

    Public ReadOnly Property HasGradients() As Boolean
        Get
            Return _objGradients IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property HasMarkers() As Boolean
        Get
            Return _objLineDecorations IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property HasPatterns() As Boolean
        Get
            Return _objPatterns IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property Height() As Integer
        Get
            Dim intTempHeight As Integer
            ' Every shape type ends in the same branch: the stored height rounded through
            ' ConvertToInteger.
            Select Case ShapeType
                Case Else
                    intTempHeight = ConvertHelpers.ConvertToInteger(_dblHeight)
            End Select
            Return intTempHeight
        End Get
    End Property

    Friend ReadOnly Property ClassIDForMap() As String
        Get
            ' Falls back to ID when GetStylesAsCss found no identical earlier map style to share.
            If String.IsNullOrEmpty(_strClassIDForMap) = True Then
                Return ID
            Else
                Return _strClassIDForMap
            End If
        End Get
    End Property

    Public Property ImageUri() As String
        Get
            ' Reading has a side effect: a stored link whose file is not found under the symbols
            ' export folder is cleared, so callers see an empty string and may render the image
            ' again; every read touches the file system.
            If String.IsNullOrEmpty(_strImageUri) = False Then
                If System.IO.File.Exists(IO.Path.Combine(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathSymbols), _strImageUri)) = False Then
                    _strImageUri = String.Empty
                End If
            End If
            Return _strImageUri
        End Get
        Set(value As String)
            _strImageUri = value
        End Set
    End Property

    Public ReadOnly Property IsValid() As Boolean
        Get
            ' An entry counts as valid once any Initialize path assigned a symbol; renderer types
            ' the renderer overload ignores leave it invalid.
            If _objSymbol IsNot Nothing Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Friend ReadOnly Property LineDecorations() As LineDecorations
        Get
            Return _objLineDecorations
        End Get
    End Property

    Friend ReadOnly Property MarkerCharacters() As List(Of Character)
        Get
            Return _lstLegChars
        End Get
    End Property

    Friend ReadOnly Property MarkerXOffset() As Double
        Get
            Return _dblMarkerXOffset
        End Get
    End Property

    Friend ReadOnly Property MarkerYOffset() As Double
        Get
            Return _dblMarkerYOffset
        End Get
    End Property

    Friend ReadOnly Property MarkerRadius() As Double
        Get
            Return _dblMarkerRadius
        End Get
    End Property

    Friend ReadOnly Property PatternsWidth() As Double
        Get
            ' Needs _objPatterns, which only the hatch and picture analyses create.
            Return _objPatterns.Width
        End Get
    End Property

    Friend ReadOnly Property PatternsHeight() As Double
        Get
            Return _objPatterns.Height
        End Get
    End Property

    Public ReadOnly Property ScaleSymbol() As Boolean
        Get
            ' Without a parent legend, symbols count as not scaled.
            If _objParentLegend IsNot Nothing Then Return _objParentLegend.ScaleSymbol Else Return False
        End Get
    End Property

    Public ReadOnly Property ScaleSymbolType() As ScaleSymbolTypeEnum
        Get
            ' Text and tspan scaling become image scaling when characters are drawn as pictures;
            ' all other scale types are passed through unchanged.
            If CharacterAsPicture = True And _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolTspan Then
                Return ScaleSymbolTypeEnum.ScaleSymbolImage
            ElseIf CharacterAsPicture = True And _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolText Then
                Return ScaleSymbolTypeEnum.ScaleSymbolImage
            Else
                Return _intScaleSymbolType
            End If
        End Get
    End Property

    Public Property ShapeType() As ShapeTypeEnum
        Get
            ' A text marker is reported as an image marker only when characters are drawn as
            ' pictures and the image file exists, so the reported shape changes once
            ' UpdateImageUsage or GetSVGCodeForTextMarker has created the image; code that needs
            ' the analysed type reads _intShapeType instead.
            If _intShapeType = ShapeTypeEnum.ShapeTypeTextMarker And CharacterAsPicture = True And String.IsNullOrEmpty(ImageUri) = False Then
                Return ShapeTypeEnum.ShapeTypeImageMarker
            Else
                Return _intShapeType
            End If
        End Get
        Set(value As ShapeTypeEnum)
            _intShapeType = value
        End Set
    End Property

    Public ReadOnly Property StrokeColor() As String
        Get
            Return _strStrokeColor
        End Get
    End Property

    Public Property StrokeOpacity() As Double
        Get
            Return _dblStrokeOpacity
        End Get
        Set(value As Double)
            _dblStrokeOpacity = value
            ' Setting 0 turns the stroke colour into none; a later non-zero value does not restore
            ' it.
            If _dblStrokeOpacity = 0 Then _strStrokeColor = "none"
        End Set
    End Property

    Friend ReadOnly Property ColorInCode() As Boolean
        Get
            ' Chart entries always keep their colours in CSS; other entries follow the parent
            ' legend, and without a parent colours stay in CSS as well.
            If EntryType = LegendEntryTypeEnum.LegEntryTypeChart Then
                Return False
            Else
                If _objParentLegend Is Nothing = False Then
                    Return _objParentLegend.ColorInCode
                End If
                Return False
            End If
        End Get
    End Property

    Friend ReadOnly Property StrokeWidthInCode() As Boolean
        Get
            ' Stroke width is left to code only when the parent scales symbols and the shape is a
            ' line or text; GetStylesAsList then drops stroke-width from map styles.
            If ScaleSymbol = True Then
                Select Case ShapeType
                    Case ShapeTypeEnum.ShapeTypeSingleLine _
                        , ShapeTypeEnum.ShapeTypeMultiLine _
                        , ShapeTypeEnum.ShapeTypeText _
                        , ShapeTypeEnum.ShapeTypeTextMarker
                        Return True
                End Select
            End If
            Return False
        End Get
    End Property

    Friend ReadOnly Property SubEntries() As List(Of MVLegendEntry)
        Get
            Return _lstSubLegendEntries
        End Get
    End Property

    Public ReadOnly Property SymbolElement() As SymbolElementEnum
        Get
            Select Case ShapeType
                ' Rect, diamond, use, chart and text markers all fall to the unknown element.
                Case ShapeTypeEnum.ShapeTypeImageMarker : Return SymbolElementEnum.SymbolElementPicture
                Case ShapeTypeEnum.ShapeTypeCircleMarker : Return SymbolElementEnum.SymbolElementCircle
                Case ShapeTypeEnum.ShapeTypeSingleLine _
                    , ShapeTypeEnum.ShapeTypeMultiLine : Return SymbolElementEnum.SymbolElementLine
                Case ShapeTypeEnum.ShapeTypePolygon : Return SymbolElementEnum.SymbolElementPoly
                Case Else
                    Return SymbolElementEnum.SymbolElementUnknown
            End Select
        End Get
    End Property

    Public ReadOnly Property Symbol() As ISymbol
        Get
            Return _objSymbol
        End Get
    End Property

    Public ReadOnly Property SymbolSize() As Double
        Get
            Select Case ShapeType
                ' Lines are sized by stroke width, circles by radius, everything else by the
                ' larger rounded side; e.g. a marker 14 wide and 10 high gives 14.
                Case ShapeTypeEnum.ShapeTypeSingleLine _
                    , ShapeTypeEnum.ShapeTypeMultiLine : Return StrokeWidth
                Case ShapeTypeEnum.ShapeTypeCircleMarker : Return MarkerRadius
                Case Else
                    Return Math.Max(Width, Height)
            End Select
        End Get
    End Property

    Public ReadOnly Property SymbolStyle() As SymbolStyleeEnum
        Get
            Return _intSymbolStyle
        End Get
    End Property

    'Gibt die Breite des Legendensymbols zurück.
    Public ReadOnly Property Width() As Integer
        Get
            ' Rounded through ConvertToInteger, like Height.
            Return ConvertHelpers.ConvertToInteger(_dblWidth)
        End Get
    End Property

    Public Property Top() As Integer
        Get
            ' Polygons are reported one unit lower; both the legend rect and the label position
            ' read this adjusted value.
            If ShapeType = ShapeTypeEnum.ShapeTypePolygon _
            Then Return _intTop + 1 _
            Else Return _intTop
        End Get
        Set(value As Integer)
            _intTop = value
        End Set
    End Property
    ' #################################################################################################################
    '#End Region

    Public Sub Initialize(legendClass As ILegendClass)
        ' The label is copied for every legend class, representation classes included.
        Label = legendClass.Label
        ' Representation classes keep their symbol for IsSymbolIdentical but are not analysed, so
        ' they get no colours or sizes from it.
        If TypeOf legendClass Is IRepresentationLegendClass Then
            _objSymbol = legendClass.Symbol
            _objSymbolPreProcessed = _objSymbol
            InitializeRepresentations(CType(legendClass, IRepresentationLegendClass))
        Else
            Initialize(legendClass.Symbol)
        End If
    End Sub

    ''' <summary>
    ''' Representation rules are not analysed; the entry becomes a plain CSS box without fill or
    ''' stroke.
    ''' </summary>
    Private Sub InitializeRepresentations(legendClass As IRepresentationLegendClass)
        ShapeType = ShapeTypeEnum.ShapeTypePolygon
        _intSymbolStyle = SymbolStyleeEnum.SymbolStyleCSS
    End Sub

    Public Sub Initialize(symbolRenderer As IFeatureRenderer)
        'Diagramme werden als BackgroundLayer gezeichnet.
        If TypeOf symbolRenderer Is IProportionalSymbolRenderer Or TypeOf symbolRenderer Is IClassBreaksRenderer Or TypeOf symbolRenderer Is IChartRenderer Then
            If TypeOf symbolRenderer Is IProportionalSymbolRenderer Then
                Dim objProportionalSymbolRenderer As IProportionalSymbolRenderer = CType(symbolRenderer, IProportionalSymbolRenderer)
                Initialize(CType(objProportionalSymbolRenderer.BackgroundSymbol, ISymbol))
            ElseIf TypeOf symbolRenderer Is IClassBreaksRenderer Then
                Dim objClassBreaksRenderer As IClassBreaksRenderer = CType(symbolRenderer, IClassBreaksRenderer)
                Initialize(CType(objClassBreaksRenderer.BackgroundSymbol, ISymbol))
            ElseIf TypeOf symbolRenderer Is IChartRenderer Then
                Dim objChartRenderer As IChartRenderer = CType(symbolRenderer, IChartRenderer)
                ' A chart renderer's base symbol may be Nothing, in which case SetSymbolType
                ' changes nothing.
                Initialize(objChartRenderer.BaseSymbol)
            End If
        End If
    End Sub

    Friend Sub Initialize(legendSymbol As ISymbol)
        ' Both the preprocessed and the working symbol start as the same reference; the
        ' multi-layer analyses may later replace only _objSymbol.
        _objSymbolPreProcessed = legendSymbol
        _objSymbol = legendSymbol
        SetSymbolType(_objSymbol)
    End Sub

    Public Sub UpdateImageUsage()
        ' Because ImageUri is empty at this point, ShapeType still reports the analysed type, so a
        ' text marker reaches the second branch rather than the image-marker one.
        If String.IsNullOrEmpty(ImageUri) = True Then 'only if not set in code image is prepared
            Select Case ShapeType
                Case ShapeTypeEnum.ShapeTypeImageMarker
                    ' The name is built from minutes, seconds and milliseconds of the current
                    ' time; CreateUniqueFileName is told to avoid existing bmp, gif and png files.
                    Dim strName As String = String.Format("i{0:mmssfff}", DateTime.Now)
                    Dim strImage As String = IOHelpers.CreateUniqueFileName(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathSymbols), strName, New String() {"bmp", "gif", "png"})
                    If String.IsNullOrEmpty(ImageUri) Then
                        ' MakePictureStuff appends the project raster format extension when
                        ' saving, and the link below uses the same extension, so link and file
                        ' name agree.
                        Me.MakePictureStuff(_objSymbol, strImage)
                        ImageUri = "../symbols/" & IO.Path.GetFileNameWithoutExtension(strImage) & "." & ProjectFactory.GetProject.RasterFormat
                    End If
                Case ShapeTypeEnum.ShapeTypeTextMarker
                    'special case: use default symbol html when "characterinfont" set to pictureonly
                    If CharacterAsPicture = True Then
                        ' Returns an empty string when conversion fails; the link then stays unset
                        ' and a later call tries again.
                        Dim tmpGifImage As String = ConvertFont2PictureMarker()
                        If String.IsNullOrEmpty(tmpGifImage) = False Then
                            ImageUri = "../symbols/" & IO.Path.GetFileName(tmpGifImage)
                        End If
                    End If

            End Select
        End If
    End Sub

    ''' <summary>
    ''' Matches a candidate against the symbol first passed to Initialize, not against a sub-layer
    ''' chosen during analysis: first by Equals, then through IClone.IsEqual. A candidate that is
    ''' Nothing, cannot be cast to IClone or whose comparison throws counts as different.
    ''' </summary>
    Public Function IsSymbolIdentical(ByRef inSymbol As ISymbol) As Boolean
        If inSymbol Is Nothing = True Then
            Return False
        End If
        If _objSymbolPreProcessed.Equals(inSymbol) = True Then
            Return True
        End If
        Dim blnIsEqual As Boolean
        Try
            blnIsEqual = CType(inSymbol, ESRI.ArcGIS.esriSystem.IClone).IsEqual(TryCast(_objSymbolPreProcessed, ESRI.ArcGIS.esriSystem.IClone))
        Catch ex As Exception
            Return False
        End Try
        If blnIsEqual = True Then
            Return True
        End If
        Return False
    End Function

#Region "Symbol preparation"
    ' #################################################################################################################

    Friend Function ConvertFont2PictureMarker() As String
        ' Renders all marker characters into one GIF in the symbols folder and returns its full
        ' path, or an empty string when the conversion reports failure or anything throws.
        Try
            Dim GifImage As String = "i" & String.Format("{0:mmssfff}", DateTime.Now)
            GifImage = IOHelpers.CreateUniqueFileName(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathSymbols), GifImage, New String() {"bmp", "gif", "png"})
            Dim objImageConverter As New ImageConvert
            Dim Ext As String = "gif"
            ' The extension is added here because the conversion parameters need the complete
            ' output file name.
            GifImage = GifImage & "." & Ext
            Dim strParameter As String = GetParameter4Font2Image(GifImage)
            If objImageConverter.ConvertFontToImage(GifImage, strParameter) = False Then Return String.Empty
            If Not _objParentLegend Is Nothing Then
                ' Only when the parent legend needs highlight images is the rendered bitmap
                ' opened, and the width or height is then refitted once to the image's aspect
                ' ratio through GetTransSize.
                If _objParentLegend.NeedHighlightImages Then
                    Using bmp As New Bitmap(GifImage)
                        If _blnNeedsWidthHeightCorrection = True Then
                            GetTransSize(bmp, _dblWidth, _dblHeight)
                            _blnNeedsWidthHeightCorrection = False
                        End If
                    End Using
                End If
            End If
            Return GifImage
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Produces the legend elements for this entry according to its entry type; headings, boxes,
    ''' colour ramps and charts each have their own layout, and firstEntry only matters for colour
    ''' ramps.
    ''' </summary>
    Friend Function GetSVGCode(firstEntry As Boolean) As List(Of XElement)
        'enforcement in case a annotation (textmarker) with pictures are marker-imgUri reset, otherwise it could possibly elicit double labeled.
        If _intShapeType = ShapeTypeEnum.ShapeTypeTextMarker Then
            ImageUri = String.Empty
        End If

        'Ermittlung der Höhe des Kästchens, in welchem die Symbolik gezeichnet wird. 
        Dim intBoxHeight As Integer = CInt(_objLegBoxSize.Height)
        ' The box grows to the symbol height plus 2 when the symbol is taller than the standard
        ' box; e.g. a symbol 20 high gives a box 22 high, while one 8 high keeps 12.
        If _dblHeight > intBoxHeight Then
            intBoxHeight = ConvertHelpers.ConvertToInteger(_dblHeight + 2.0)
        End If
        ' Line height of the normal font less 2, used to centre label baselines in the box.
        Dim fontHeight As Single = ProjectFactory.GetProject.MainTemplate.FontNormal.GetHeight - 2

        Dim lstToReturn As New List(Of XElement)
        Select Case _intLegEntryType
            Case LegendEntryTypeEnum.LegEntryTypeHeading
                ' Heading baselines sit 2 above the bottom of the box.
                Dim TopString = (Top + intBoxHeight - 2).ToString
                If Heading.Contains("\n") Then
                    Dim objHeadingText As XElement = <text x=<%= Left.ToString %> y=<%= TopString %> class="normal" xmlns="http://www.w3.org/2000/svg"></text>
                    Dim first As Boolean = True
                    ' The two characters backslash and n mark line breaks; they become CRLF and
                    ' the text is split on CR, and Trim removes the LF left at the start of each
                    ' following piece.
                    For Each head As String In Heading.Replace("\n", vbCrLf).Split(CChar(vbCr))
                        If first Then
                            ' The first line uses the text element's own y; each following line
                            ' moves down 1.1em through dy.
                            objHeadingText.Add(<tspan x=<%= Left.ToString %> xmlns="http://www.w3.org/2000/svg"><%= head.Trim %></tspan>.CleanUpNS)
                            first = False
                        Else
                            objHeadingText.Add(<tspan x=<%= Left.ToString %> dy="1.1em" xmlns="http://www.w3.org/2000/svg"><%= head.Trim %></tspan>.CleanUpNS)
                        End If
                    Next
                    lstToReturn.Add(objHeadingText.CleanUpNS)
                Else
                    lstToReturn.Add(<text x=<%= Left.ToString %> y=<%= TopString %> class="normal" xmlns="http://www.w3.org/2000/svg"><%= Heading %></text>.CleanUpNS)
                End If

            Case LegendEntryTypeEnum.LegEntryTypeBox
                lstToReturn = GetSvgCodeForBoxes(intBoxHeight)

            Case LegendEntryTypeEnum.LegEntryTypeColorRamp
                ' Only the first colour ramp entry draws the ramp rect, tall enough for three
                ' boxes and the two gaps between them; e.g. a box 12 high gives 36 plus twice the
                ' legend's entry gap.
                If firstEntry = True Then
                    Dim ClassString As String = ID & "LEG"
                    Dim TopperString As String = (intBoxHeight * 3 + MVLegend.YOffsetLegendEntry * 2).ToString

                    lstToReturn.Add(<rect x=<%= Left.ToString %> y=<%= Top %>
                                        class=<%= ClassString %>
                                        width=<%= _objLegBoxSize.Width.ToXmlString %> height=<%= TopperString %>
                                        xmlns="http://www.w3.org/2000/svg"/>.CleanUpNS)
                End If
                ' The label baseline lies half the box height plus half the font height below Top;
                ' e.g. Top 0, box 12 and a font height of 10 give 11.
                If String.IsNullOrEmpty(Label) = False Then
                    'text unter das obere rect-Angle
                    Dim TopperString As String = (Top + (intBoxHeight / 2) + (fontHeight / 2)).ToXmlString
                    lstToReturn.Add(<text x=<%= _objParentLegend.LabelXOffset.ToString %> y=<%= TopperString %>
                                        class="normal"
                                        xmlns="http://www.w3.org/2000/svg"><%= Label %></text>.CleanUpNS)
                End If

            Case LegendEntryTypeEnum.LegEntryTypeChart
                ' Charts add their own shapes and their own label.
                lstToReturn.AddRange(GetSvgCodeForCharts())
        End Select
        Return lstToReturn
    End Function

    ''' <summary>
    ''' Returns Nothing without a gradient; the gradient id is ID plus LEG or MAP, matching the url
    ''' the fill style points at.
    ''' </summary>
    Friend Function GetSvgCodeForGradients(forLegend As Boolean, onlyFirstLast As Boolean) As XElement
        If _objGradients Is Nothing = True Then
            Return Nothing
        End If
        Dim strSuffix As String = ID & GetIDSuffix(forLegend)
        Return _objGradients.GetSVGCode(strSuffix, onlyFirstLast)
    End Function

    Friend Function GetSvgCodeForMarkers() As List(Of XElement)
        If _objLineDecorations Is Nothing Then Return New List(Of XElement)
        ' Map markers scale with the window-to-map ratio times the reference scale ratio and
        ' always use the MAP suffix.
        Dim dblRatio As Double = ProjectFactory.GetProject.GetWindowToMapSizeRatio() * ReferenceScaleRatio
        Return _objLineDecorations.GetSVGCode(ID & GetIDSuffix(False), dblRatio)
    End Function

    Friend Function GetSvgCodeForPatterns(forLegend As Boolean) As XElement
        If _objPatterns Is Nothing Then Return Nothing
        Dim dblRatio As Double = 1
        ' The legend draws the pattern at its own size; the map scales it by the window-to-map
        ' ratio.
        If forLegend = False Then dblRatio = ProjectFactory.GetProject.GetWindowToMapSizeRatio()
        Dim svgCodePatterns As XElement = _objPatterns.GetSVGCode(ID & GetIDSuffix(forLegend), dblRatio, FillColor, FillOpacity)
        Dim intCount As Integer = 0
        Dim dblCurrentAngle As Double = 0.0
        ' Hatch lines come from the child entries, with intCount choosing horizontal (0) or
        ' vertical (1) in GetHatch. intCount advances when an entry's angle differs from the angle
        ' read at position intCount plus 1, and the loop stops after two orientations. E.g. two
        ' layers with different angles: the first adds a horizontal line and raises intCount to 1,
        ' and the second adds a vertical line; layers with equal angles all stay horizontal.
        For Each objLegEntry As MVLegendEntry In _lstSubLegendEntries
            If intCount < _lstSubLegendEntries.Count - 1 Then dblCurrentAngle = _lstSubLegendEntries(intCount + 1).Angle
            svgCodePatterns.Add(objLegEntry.GetHatch(_objPatterns, dblRatio, intCount))
            If objLegEntry.Angle <> dblCurrentAngle Then intCount += 1
            If intCount > 1 Then Exit For
        Next
        Return svgCodePatterns.CleanUpNS()
    End Function

    Friend Function GetStylesAsList() As Dictionary(Of String, String)
        ' Map styles without forced optimizeSpeed.
        Return GetStylesAsList(forLegend:=False, optimizeSpeed:=False)
    End Function
#End Region

#Region "Setter-Getter"

    ''' <summary>
    ''' Starts from AppendStyleEntries and, for map output with a parent legend, removes what is
    ''' applied in code instead: the fill, or the stroke for lines, when colour is set in code; and
    ''' stroke-width when stroke width is in code or the parent draws proportional symbols.
    ''' </summary>
    Private Function GetStylesAsList(forLegend As Boolean, optimizeSpeed As Boolean) As Dictionary(Of String, String)
        Dim lstStyles As Dictionary(Of String, String) = AppendStyleEntries(optimizeSpeed, GetIDSuffix(forLegend))
        If forLegend = False AndAlso _objParentLegend IsNot Nothing Then
            If ColorInCode = True Then
                Select Case ShapeType
                    Case ShapeTypeEnum.ShapeTypeMultiLine
                        ' A multi-line entry always loses its stroke; a single line keeps it when
                        ' it is a layer of a multi-layer symbol, so each layer's colour stays in
                        ' CSS.
                        If lstStyles.ContainsKey("stroke") = True Then lstStyles.Remove("stroke")
                    Case ShapeTypeEnum.ShapeTypeSingleLine
                        If IsPartOfMultisymbol = False AndAlso lstStyles.ContainsKey("stroke") = True Then lstStyles.Remove("stroke")
                    Case Else
                        If lstStyles.ContainsKey("fill") = True Then lstStyles.Remove("fill")
                End Select
            End If
            If StrokeWidthInCode = True AndAlso lstStyles.ContainsKey("stroke-width") = True Then lstStyles.Remove("stroke-width")
            If ShapeType = ShapeTypeEnum.ShapeTypeSingleLine Or ShapeType = ShapeTypeEnum.ShapeTypeMultiLine Then
                Select Case _objParentLegend.GraphicShapeType
                    ' The case lists ranges of enum values, so it relies on the declared order of
                    ' GraphicShapeEnum: every value between each pair of bounds matches.
                    Case GraphicShapeEnum.GraphicShapePropSymbol To GraphicShapeEnum.GraphicShapePropWidthSymbol, GraphicShapeEnum.GraphicShapePropAreaSymbol To GraphicShapeEnum.GraphicShapePropExclusionSymbol
                        If lstStyles.ContainsKey("stroke-width") = True Then lstStyles.Remove("stroke-width")
                End Select
            End If
        End If
        Return lstStyles
    End Function

    ''' <summary>
    ''' Builds the style string with one property left out by name; a name that is not present
    ''' changes nothing.
    ''' </summary>
    Friend Function GetStylesAsString(forLegend As Boolean, without As String) As String
        Dim lstEntries = GetStylesAsList(forLegend, False)
        If lstEntries.ContainsKey(without) = True Then lstEntries.Remove(without)
        Return GetStylestring(lstEntries)
    End Function

#End Region

#Region "CSS generation"

    ''' <summary>
    ''' Passes forLegend as the optimizeSpeed flag too, so legend rules get shape-rendering
    ''' optimizeSpeed and map rules do not, unless the shape switches it off below.
    ''' </summary>
    Friend Function GetStylesAsCss(forLegend As Boolean, toOptimizeCssList As Dictionary(Of String, String)) As List(Of String)
        Return GetStylesAsCss(forLegend, forLegend, toOptimizeCssList)
    End Function

    ''' <summary>
    ''' Returns CSS rule strings for this entry and its children. For the map, lstToOptimizeCss maps
    ''' each style string already emitted to the ID of its first owner. An entry whose styles match
    ''' an earlier one writes no rule and records that ID in _strClassIDForMap instead, so one
    ''' dictionary must be passed for all entries of a map.
    ''' </summary>
    Private Function GetStylesAsCss(blnForLegend As Boolean, blnOptimizeSpeed As Boolean, lstToOptimizeCss As Dictionary(Of String, String)) As List(Of String)
        Dim lstToReturn As New List(Of String)
        ' Headings and empty entries produce no rules.
        If _intLegEntryType = LegendEntryTypeEnum.LegEntryTypeHeading Or _intLegEntryType = LegendEntryTypeEnum.LegEntryTypeNone Then
            Return lstToReturn
        End If

        Dim strSuffix As String = GetIDSuffix(blnForLegend)
        Select Case SymbolStyle
            Case SymbolStyleeEnum.SymbolStyleCSS, SymbolStyleeEnum.SymbolStyleGradient, SymbolStyleeEnum.SymbolStyleHatching, SymbolStyleeEnum.SymbolStylePicture
                ' Rotated rect markers, diamonds and circles do not get optimizeSpeed; the changed
                ' flag is also passed on to multi-line children below.
                If ShapeType = ShapeTypeEnum.ShapeTypeRectMarker And Angle <> 0 Or ShapeType = ShapeTypeEnum.ShapeTypeDiamondMarker Or ShapeType = ShapeTypeEnum.ShapeTypeCircleMarker Then
                    blnOptimizeSpeed = False
                End If

                ' Picture styles reference an image, which is produced here: a picture fill
                ' renders into the file named by its pattern's link when that path is not found,
                ' other picture symbols get a new uniquely named file and link once.
                If SymbolStyle = SymbolStyleeEnum.SymbolStylePicture Then
                    If _objPatterns IsNot Nothing Then
                        ' The path uses the pattern link's file name without directory or
                        ' extension; MakePictureStuff adds the raster format extension when
                        ' saving.
                        Dim strPictFilename As String = IO.Path.Combine(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathSymbols), IO.Path.GetFileNameWithoutExtension(_objPatterns.ImageUri))
                        If System.IO.File.Exists(strPictFilename) = False Then
                            MakePictureStuff(_objSymbol, strPictFilename)
                        End If
                    Else
                        Dim strName As String = String.Format("i{0:mmssfff}", DateTime.Now)
                        Dim strImage As String = IOHelpers.CreateUniqueFileName(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathSymbols), strName, New String() {"bmp", "gif", "png"})
                        If String.IsNullOrEmpty(ImageUri) Then
                            MakePictureStuff(_objSymbol, strImage)
                            ImageUri = "../symbols/" & IO.Path.GetFileNameWithoutExtension(strImage) & "." & ProjectFactory.GetProject.RasterFormat
                        End If
                    End If
                End If

                Dim lstStyles As Dictionary(Of String, String) = GetStylesAsList(blnForLegend, blnOptimizeSpeed)
                ' Reset before each pass, so a shared class from an earlier call is not kept.
                _strClassIDForMap = String.Empty
                If lstStyles.Count > 0 Then
                    Dim strStyles As String = GetStylestring(lstStyles)
                    Dim strClass As String = "." & ID & strSuffix
                    ' Legend rules are always written; a map rule is written only for the first
                    ' entry with a given style string. E.g. two classes with identical red fills
                    ' produce one rule, and the second entry's ClassIDForMap returns the first
                    ' entry's ID.
                    If blnForLegend = True Then
                        lstToReturn.Add(strClass & " { " & strStyles & " }")
                    ElseIf lstToOptimizeCss.ContainsKey(strStyles) = False Then
                        lstToOptimizeCss.Add(strStyles, ID)
                        lstToReturn.Add(strClass & " { " & strStyles & " }")
                    Else
                        _strClassIDForMap = lstToOptimizeCss(strStyles)
                    End If
                End If
        End Select

        Select Case ShapeType
            Case ShapeTypeEnum.ShapeTypeMultiLine
                ' Each line layer writes its own rule with the same optimizeSpeed setting.
                For Each objSubEntry As MVLegendEntry In _lstSubLegendEntries
                    lstToReturn.AddRange(objSubEntry.GetStylesAsCss(blnForLegend, blnOptimizeSpeed, lstToOptimizeCss))
                Next

            Case ShapeTypeEnum.ShapeTypeChart
                Select Case SymbolStyle
                    ' Bar and stacked segments always get optimizeSpeed; pie segments never do.
                    Case SymbolStyleeEnum.SymbolStyleBarChart, SymbolStyleeEnum.SymbolStyleStackedChart
                        For Each objSubEntry As MVLegendEntry In _lstSubLegendEntries
                            lstToReturn.AddRange(objSubEntry.GetStylesAsCss(blnForLegend, True, lstToOptimizeCss))
                        Next
                    Case SymbolStyleeEnum.SymbolStylePieChart
                        For Each objSubEntry As MVLegendEntry In _lstSubLegendEntries
                            lstToReturn.AddRange(objSubEntry.GetStylesAsCss(blnForLegend, False, lstToOptimizeCss))
                        Next
                End Select

            Case ShapeTypeEnum.ShapeTypeTextMarker
                Dim blnFirst As Boolean = True
                ' Character rules: for the map, the first character drops its fill when colour is
                ' set in code, and every character drops font-size.
                For Each objCharacter As Character In MarkerCharacters
                    Dim lstCharStyles As Dictionary(Of String, String) = objCharacter.GetCSSStyles(strSuffix)
                    If blnForLegend = False Then
                        If blnFirst And ColorInCode Then
                            blnFirst = False
                            If lstCharStyles.ContainsKey("fill") = True Then lstCharStyles.Remove("fill")
                        End If
                        If ScaleSymbol = True AndAlso lstCharStyles.ContainsKey("font-size") = True Then lstCharStyles.Remove("font-size")
                        If lstCharStyles.ContainsKey("font-size") = True Then lstCharStyles.Remove("font-size")
                    End If
                    If lstCharStyles.Count > 0 Then
                        ' Rules are named after each character's own ID, e.g. the entry ID plus a
                        ' layer letter.
                        lstToReturn.Add("." & objCharacter.ID & strSuffix & " { " & GetStylestring(lstCharStyles) & " }")
                    End If
                Next
        End Select

        ' Legend passes always leave the flag false, so HasCSSEntries reflects only the most
        ' recent call.
        _blnHasCSSEntries = False
        If Not blnForLegend And (lstToReturn.Count > 0 Or String.IsNullOrEmpty(_strClassIDForMap) = False) Then
            _blnHasCSSEntries = True
        End If
        Return lstToReturn
    End Function

#End Region

#Region "Public Methods"
    ' Set/SetNeeds von public Properties

    Public Sub SetChartPointerEventOff(chartPointerEventOff As Boolean)
        ' Read when map styles are built and copied into character markers during analysis, so it
        ' must be set before Initialize to affect those characters.
        _blnChartPointerEventOff = chartPointerEventOff
    End Sub

    'brauchbar wenn: Point-Event-Legendenfunktion, mWinof und OSM-Binding: Die Kommunikation zwischen Kartenelement und HTML soll hier passieren. Für Parameter ist der pointer-event auf 'none' zu setzen, was hier oder dort gemacht werden muss.
    Public Sub SetNeedsPointerEvent(hasPointerEvent As Boolean)
        ' Like the chart flag, this must be set before Initialize to reach character markers.
        _blnNeedsPointerEvent = hasPointerEvent
    End Sub
#End Region

#Region "Private and Friend Methods"
    '#################################################################################################################

    Private ReadOnly Property ReferenceScaleRatio() As Double
        Get
            ' A parent legend's ratio takes precedence over the one given to the constructor.
            If _objParentLegend Is Nothing = True Then
                Return _dblReferenceScaleRatio
            Else
                Return _objParentLegend.ReferenceScaleRatio
            End If
        End Get
    End Property
#End Region

    '#Region "Private Methods"
    ' #################################################################################################################
#Region "SVGCode Preparation"
    ''' <summary>
    ''' Draws the chart preview by casting _objSymbol to the chart, marker and specific chart
    ''' interfaces, so it only works for entries whose analysed symbol is a chart symbol. One shape
    ''' is drawn per child entry in order, each styled by the child's LEG class, and the label
    ''' follows the last shape.
    ''' </summary>
    Private Function GetSvgCodeForCharts() As List(Of XElement)
        Dim lstToReturn As New List(Of XElement)
        Dim fontHeight As Single = ProjectFactory.GetProject.MainTemplate.FontNormal.GetHeight - 2
        Dim objChartSymbol As IChartSymbol = CType(_objSymbol, IChartSymbol)
        Dim objMarker As IMarkerSymbol = CType(_objSymbol, IMarkerSymbol)
        Select Case SymbolStyle
            Case SymbolStyleeEnum.SymbolStyleBarChart
                Dim BarChar As IBarChartSymbol = CType(_objSymbol, IBarChartSymbol)
                Dim BarWidth As Double = BarChar.Width
                Dim BarSpacing As Double = BarChar.Spacing
                Dim BarX As Integer = Left
                Dim BarY As Integer = Top
                ' For vertical bars the start y is moved up by the entry height.
                If BarChar.VerticalBars = True Then
                    BarY = Top - Me.Height
                End If
                Dim symbolNum As Integer = 1
                For Each objBarLegendEntry As MVLegendEntry In _lstSubLegendEntries
                    ' Bar length is the value scaled so that MaxValue maps to the marker size;
                    ' e.g. value 50, size 20 and maximum 100 give 10. With MaxValue 0 no bar is
                    ' drawn, but symbolNum still advances.
                    If objChartSymbol.MaxValue <> 0 Then
                        Dim tmpHeight As Double = objChartSymbol.Value(symbolNum - 1) * objMarker.Size / objChartSymbol.MaxValue
                        Dim tmpHeightString As String = tmpHeight.ToXmlString
                        Dim tmpWidthString As String = BarWidth.ToXmlString
                        ' Horizontal bars take the length as width and the bar width as height;
                        ' vertical bars swap the two.
                        If BarChar.VerticalBars = True Then
                            tmpHeightString = BarWidth.ToXmlString
                            tmpWidthString = tmpHeight.ToXmlString
                        End If
                        Dim objRectElement As XElement = <rect class=<%= objBarLegendEntry.ID & "LEG" %>
                                                             x=<%= BarX.ToString %>
                                                             y=<%= BarY.ToString %>
                                                             width=<%= tmpHeightString %>
                                                             height=<%= tmpWidthString %>
                                                             xmlns="http://www.w3.org/2000/svg"/>

                        With objRectElement
                            If BarChar.VerticalBars = True Then .Add(New XAttribute("transform", "scale(1,-1)"))
                        End With

                        lstToReturn.Add(objRectElement.CleanUpNS)
                        ' Each bar shifts the next one by spacing plus bar width, to the right for
                        ' vertical bars and downwards for horizontal ones; e.g. width 6 and
                        ' spacing 2 give steps of 8.
                        If BarChar.VerticalBars = True Then
                            BarX = BarX + ConvertHelpers.ConvertToInteger(BarSpacing + BarWidth)
                        Else
                            BarY = BarY + ConvertHelpers.ConvertToInteger(BarSpacing + BarWidth)
                        End If
                    End If
                    symbolNum += 1
                Next objBarLegendEntry
                If String.IsNullOrEmpty(Label) = False Then
                    'def label
                    BarX = BarX + 8
                    BarY = ConvertHelpers.ConvertToInteger(Top + (_dblHeight + fontHeight) / 2)
                    If _objParentLegend.LabelXOffset > BarX Then BarX = _objParentLegend.LabelXOffset

                    lstToReturn.Add(<text x=<%= BarX.ToString %> y=<%= BarY.ToString %>
                                        class="normal"
                                        xmlns="http://www.w3.org/2000/svg"><%= Label %></text>.CleanUpNS)
                End If

            Case SymbolStyleeEnum.SymbolStylePieChart
                'A-|--B
                '  \ /
                '    C
                'A = (Left, Top), B = (x0, y0), C = (x1, y1)
                'center = (x2, y2); C = (x2, y2)
                Dim x0, y0, x1, y1, x2, y2 As Double
                ' The pie centre lies half the marker size right of and below the entry's corner;
                ' the analysis set the radius to half that size, so the pie fills the size square.
                x2 = Left + objMarker.Size / 2
                y2 = Top + objMarker.Size / 2
                x0 = 0.0
                y0 = 0.0
                Dim objPieChartSymbol As IPieChartSymbol = CType(_objSymbol, IPieChartSymbol)
                ' Every slice covers an equal share of the circle whatever the chart values are;
                ' slice n ends at n times 360 divided by the count. Clockwise pies start at the
                ' top, (0, -r); e.g. with four slices and r 10 the first slice ends at 90 plus 90
                ' degrees, i.e. (-10, 0).
                If objPieChartSymbol.Clockwise = True Then
                    x0 = 0.0
                    y0 = _dblMarkerRadius * -1.0
                    Dim symbolNum As Integer = 1
                    For Each objPieLegEntry As MVLegendEntry In _lstSubLegendEntries
                        Dim CurrentAngle As Double = ((symbolNum * 360) / _lstSubLegendEntries.Count)
                        x1 = Math.Round(Math.Cos(((CurrentAngle + 90.0) * Math.PI) / 180.0) * _dblMarkerRadius, 3, MidpointRounding.AwayFromZero)
                        y1 = Math.Round(Math.Sin(((CurrentAngle + 90.0) * Math.PI) / 180.0) * _dblMarkerRadius * -1.0, 3, MidpointRounding.AwayFromZero)
                        ' The path moves to the centre, draws a line to the previous end point and
                        ' an arc of radius r with sweep flag 0 to the new end point, then closes;
                        ' the new end point becomes the next slice's start.
                        Dim defStringPath As String = "M " & x2.ToXmlString & " " & y2.ToXmlString & " L " & (x0 + x2).ToXmlString & " " & (y0 + y2).ToXmlString & " A " & _dblMarkerRadius.ToXmlString & " " & _
                                                      _dblMarkerRadius.ToXmlString & " 0 0 0 " & (x1 + x2).ToXmlString & " " & (y1 + y2).ToXmlString & " Z"
                        lstToReturn.Add(<path class=<%= objPieLegEntry.ID & "LEG" %>
                                            d=<%= defStringPath %>
                                            xmlns="http://www.w3.org/2000/svg"/>)
                        x0 = x1
                        y0 = y1
                        symbolNum += 1
                    Next
                Else
                    ' Other pies start at (r, 0); with four slices and r 10 the first end point is
                    ' cos 90 and minus sin 90 times 10, i.e. (0, -10), the top.
                    x0 = _dblMarkerRadius
                    y0 = 0.0
                    Dim symbolNum As Integer = 1
                    For Each objPieLegEntry As MVLegendEntry In _lstSubLegendEntries
                        Dim CurrentAngle As Double = (symbolNum * 360) / _lstSubLegendEntries.Count
                        x1 = Math.Round(Math.Cos((CurrentAngle * Math.PI) / 180.0) * _dblMarkerRadius, 3, MidpointRounding.AwayFromZero)
                        y1 = Math.Round(Math.Sin((CurrentAngle * Math.PI) / 180.0) * _dblMarkerRadius * -1.0, 3, MidpointRounding.AwayFromZero)
                        Dim defStringPath As String = "M " & x2.ToXmlString & " " & y2.ToXmlString & " L " & (x0 + x2).ToXmlString & " " & (y0 + y2).ToXmlString & " A " & _dblMarkerRadius.ToXmlString & " " & _
                                                      _dblMarkerRadius.ToXmlString & " 0 0 0 " & (x1 + x2).ToXmlString & " " & (y1 + y2).ToXmlString & " Z"
                        lstToReturn.Add(<path class=<%= objPieLegEntry.ID & "LEG" %>
                                            d=<%= defStringPath %>
                                            xmlns="http://www.w3.org/2000/svg"/>)
                        x0 = x1
                        y0 = y1
                        symbolNum += 1
                    Next
                End If
                ' The label starts 8 past the pie but never left of the legend's label column, and
                ' its baseline is centred on the entry height.
                If String.IsNullOrEmpty(Label) = False Then
                    'def label
                    x0 = Left + objMarker.Size + 8
                    y0 = Top + _dblHeight / 2 + fontHeight / 2
                    If _objParentLegend.LabelXOffset > x0 Then x0 = _objParentLegend.LabelXOffset

                    lstToReturn.Add(<text x=<%= ConvertHelpers.ConvertToInteger(x0) %> y=<%= ConvertHelpers.ConvertToInteger(y0) %>
                                        class="normal"
                                        xmlns="http://www.w3.org/2000/svg"><%= Label %></text>.CleanUpNS)
                End If
            Case SymbolStyleeEnum.SymbolStyleStackedChart
                Dim objStackedChart As IStackedChartSymbol = CType(_objSymbol, IStackedChartSymbol)
                Dim objMg As IMarkerSymbol = objMarker
                Dim BarWidth As Double
                BarWidth = objStackedChart.Width
                Dim BarX As Integer = Left
                Dim BarY As Integer = Top
                If objStackedChart.VerticalBar = True Then
                    BarY = Top - Me.Height
                End If
                Dim symbolNum As Integer = 1
                For Each objStChartLegEntry As MVLegendEntry In _lstSubLegendEntries
                    Dim dblRectWidth As Double = 0
                    Dim dblRectHeight As Double = 0
                    ' Segments are stacked end to end: in fixed charts each segment gets an equal
                    ' share of the marker size, e.g. size 30 and three segments give 10 each;
                    ' otherwise a segment is its value times the size over MaxValue.
                    If objStackedChart.VerticalBar = True Then
                        dblRectWidth = BarWidth
                        If objStackedChart.Fixed = True Then
                            dblRectHeight = objMg.Size / _lstSubLegendEntries.Count
                        Else
                            dblRectHeight = objChartSymbol.Value(symbolNum - 1) * objMg.Size / objChartSymbol.MaxValue
                        End If
                    Else
                        If objStackedChart.Fixed = True Then
                            dblRectWidth = objMg.Size / _lstSubLegendEntries.Count
                        Else
                            dblRectWidth = objChartSymbol.Value(symbolNum - 1) * objMg.Size / objChartSymbol.MaxValue
                        End If
                        dblRectHeight = BarWidth
                    End If

                    Dim objRectElement As XElement = <rect class=<%= objStChartLegEntry.ID & "LEG" %>
                                                         x=<%= BarX.ToString %>
                                                         y=<%= BarY.ToString %>
                                                         width=<%= ConvertHelpers.ConvertToInteger(dblRectWidth) %>
                                                         height=<%= ConvertHelpers.ConvertToInteger(dblRectHeight) %>
                                                         xmlns="http://www.w3.org/2000/svg"/>
                    With objRectElement
                        If objStackedChart.VerticalBar = True Then .Add(New XAttribute("transform", "scale(1,-1)"))
                    End With
                    lstToReturn.Add(objRectElement.CleanUpNS)
                    ' The next segment starts where this one ended, after integer rounding of its
                    ' size, moving down for vertical bars and right for horizontal ones.
                    If objStackedChart.VerticalBar = True Then
                        BarY = BarY + ConvertHelpers.ConvertToInteger(dblRectHeight)
                    Else
                        BarX = BarX + ConvertHelpers.ConvertToInteger(dblRectWidth)
                    End If
                    symbolNum += 1
                Next
                If String.IsNullOrEmpty(Label) = False Then
                    'def label
                    BarX = BarX + 8
                    BarY = ConvertHelpers.ConvertToInteger(Top + (_dblHeight + fontHeight) / 2)
                    If _objParentLegend.LabelXOffset > BarX Then BarX = _objParentLegend.LabelXOffset

                    lstToReturn.Add(<text x=<%= BarX.ToString %> y=<%= BarY.ToString %>
                                        class="normal"
                                        xmlns="http://www.w3.org/2000/svg"><%= Label %></text>.CleanUpNS)
                End If
        End Select
        Return lstToReturn
    End Function

    ''' <summary>
    ''' Draws the symbol in the legend box according to shape type and adds the label at the
    ''' legend's label column; the elements carry the entry's LEG class, so the legend CSS rules
    ''' apply to them.
    ''' </summary>
    Private Function GetSvgCodeForBoxes(intBoxHeight As Integer) As List(Of XElement)
        Dim lstToReturn As New List(Of XElement)
        Dim strClass As String = ID & "LEG"

        Select Case ShapeType
            Case ShapeTypeEnum.ShapeTypePolygon
                ' Polygons fill the whole standard box.
                lstToReturn.Add(<rect x=<%= Left.ToString %>
                                    y=<%= Top.ToString %>
                                    width=<%= _objLegBoxSize.Width.ToXmlString %>
                                    height=<%= _objLegBoxSize.Height.ToXmlString %>
                                    class=<%= strClass %>
                                    xmlns="http://www.w3.org/2000/svg"/>)

            Case ShapeTypeEnum.ShapeTypeSingleLine _
                , ShapeTypeEnum.ShapeTypeMultiLine
                ' Lines run across the box width at half the standard box height; e.g. Top 10 and
                ' height 12 give y 16.
                Dim LineY As String = (Top + (_objLegBoxSize.Height / 2)).ToXmlString
                If ShapeType = ShapeTypeEnum.ShapeTypeMultiLine Then
                    ' Multi-line entries draw one coincident line per layer in list order, each
                    ' with the layer's own class, so later layers paint over earlier ones.
                    For Each objLegendEntry As MVLegendEntry In _lstSubLegendEntries
                        Dim objLine As XElement = <line x1=<%= Left.ToString %>
                                                      y1=<%= LineY %>
                                                      x2=<%= (Left + _objLegBoxSize.Width).ToXmlString %>
                                                      y2=<%= LineY %>
                                                      xmlns="http://www.w3.org/2000/svg"/>
                        With objLine
                            .Add(New XAttribute("class", objLegendEntry.ID & "LEG"))
                        End With
                        lstToReturn.Add(objLine)
                    Next
                Else
                    Dim objLine As XElement = <line x1=<%= Left.ToString %>
                                                  y1=<%= LineY %>
                                                  x2=<%= (Left + _objLegBoxSize.Width).ToXmlString %>
                                                  y2=<%= LineY %>
                                                  xmlns="http://www.w3.org/2000/svg"/>
                    With objLine
                        .Add(New XAttribute("class", (ID & "LEG")))
                    End With
                    lstToReturn.Add(objLine)
                End If

            Case ShapeTypeEnum.ShapeTypeTextMarker
                lstToReturn = GetSVGCodeForTextMarker(intBoxHeight)

            Case ShapeTypeEnum.ShapeTypeCircleMarker
                ' Circles are centred in the box; e.g. Left 0, Top 0, width 24 and box height 12
                ' give the centre (12, 6).
                Dim CircleX As String = (Left + _objLegBoxSize.Width / 2).ToXmlString
                Dim CircleY As String = (Top + intBoxHeight / 2).ToXmlString

                lstToReturn.Add(<circle class=<%= strClass %>
                                    cx=<%= CircleX %>
                                    cy=<%= CircleY %>
                                    r=<%= Math.Round(_dblMarkerRadius, 3, MidpointRounding.AwayFromZero).ToXmlString %>
                                    xmlns="http://www.w3.org/2000/svg"/>)

            Case ShapeTypeEnum.ShapeTypeDiamondMarker, ShapeTypeEnum.ShapeTypeRectMarker
                ' The rect side equals _dblMarkerRadius, the full marker size for squares and
                ' diamonds. It is centred horizontally, and y works out to Top plus the box height
                ' minus the side, e.g. side 6 in a box 12 high starts at Top plus 6.
                Dim RectX As String = (Left + (_objLegBoxSize.Width / 2) - (_dblMarkerRadius / 2)).ToXmlString
                Dim RectY As String = (Top + (intBoxHeight - (_dblMarkerRadius * 2) / 2)).ToXmlString

                Dim objRectElement As XElement = <rect class=<%= strClass %>
                                                     x=<%= RectX %>
                                                     y=<%= RectY %>
                                                     width=<%= _dblMarkerRadius.ToXmlString %>
                                                     height=<%= _dblMarkerRadius.ToXmlString %>
                                                     xmlns="http://www.w3.org/2000/svg"/>
                With objRectElement
                    ' Diamonds carry the 45 degrees added during analysis, which turns the square
                    ' into a diamond here; rotation is about the box centre at half the symbol
                    ' height.
                    If Angle <> 0.0 Then
                        Dim rectTransform As String = "rotate(" & Angle.ToXmlString & "," & (Left + _objLegBoxSize.Width / 2).ToXmlString & "," & (Top + _dblHeight / 2).ToXmlString & ")"
                        .Add(New XAttribute("transform", rectTransform))
                    End If
                End With
                lstToReturn.Add(objRectElement)

            Case ShapeTypeEnum.ShapeTypeUseMarker
                ' Centres the pattern shape, which needs _objPatterns, and links to the element
                ' whose id is the entry ID plus SLEG, filled with the entry's LEG paint.
                Dim RectX As String = (Left + (_objLegBoxSize.Width / 2) - (_objPatterns.Width / 2)).ToXmlString
                Dim RectY As String = (Top + (_dblHeight / 2) - (_objPatterns.Height / 2)).ToXmlString

                Dim objRectElement As XElement = <use x=<%= RectX %>
                                                     y=<%= RectY %>
                                                     xlink:href=<%= "#" & ID & "SLEG" %>
                                                     style=<%= "fill:url(#" & strClass & ")" %>
                                                     xmlns:xlink="http://www.w3.org/1999/xlink"
                                                     xmlns="http://www.w3.org/2000/svg"/>
                With objRectElement
                    If Angle <> 0.0 Then
                        Dim rectTransform As String = "rotate(" & Angle.ToXmlString & "," & (Left + _objPatterns.Width / 2).ToXmlString & "," & (Top + _objPatterns.Height / 2).ToXmlString & ")"
                        .Add(New XAttribute("transform", rectTransform))
                    End If
                End With
                lstToReturn.Add(objRectElement)

            Case ShapeTypeEnum.ShapeTypeImageMarker
                ' The file name is computed in any case but only used when no valid image link
                ' exists yet.
                Dim GifImage As String = "i" & String.Format("{0:mmssfff}", DateTime.Now)
                GifImage = IOHelpers.CreateUniqueFileName(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathSymbols), GifImage, New String() {"bmp", "gif", "png"})
                If String.IsNullOrEmpty(ImageUri) Then
                    Me.MakePictureStuff(_objSymbol, GifImage)
                    ImageUri = "../symbols/" & IO.Path.GetFileNameWithoutExtension(GifImage) & "." & ProjectFactory.GetProject.RasterFormat
                End If
                ' The image is centred in the box using the aspect-corrected width and height;
                ' e.g. box 24 by 12 and an image 10 by 8 at Left 0, Top 0 land at (7, 2).
                Dim RectX As String = (Left + (_objLegBoxSize.Width / 2) - (_dblWidth / 2)).ToXmlString
                Dim RectY As String = (Top + (intBoxHeight - _dblHeight) / 2).ToXmlString

                Dim objRectElement As XElement = <image xlink:href=<%= ImageUri %>
                                                     x=<%= RectX %>
                                                     y=<%= RectY %>
                                                     width=<%= _dblWidth.ToXmlString %>
                                                     height=<%= _dblHeight.ToXmlString %>
                                                     preserveAspectRatio="xMidYMid"
                                                     xmlns:xlink="http://www.w3.org/1999/xlink"
                                                     xmlns="http://www.w3.org/2000/svg"/>

                With objRectElement
                    If Angle <> 0.0 Then
                        Dim rectTransform As String = "rotate(" & Angle.ToXmlString & "," & (Left + _objLegBoxSize.Width / 2).ToXmlString & "," & (Top + _dblHeight / 2).ToXmlString & ")"
                        .Add(New XAttribute("transform", rectTransform))
                    End If
                End With
                lstToReturn.Add(objRectElement)
        End Select

        ' Box labels use the font size in points less 2, not the line height used by GetSVGCode;
        ' e.g. Top 0, box 12 and a 10 point font give 6 plus 4, a baseline at 10.
        If String.IsNullOrEmpty(Label) = False Then
            Dim intFontHeight As Single = ProjectFactory.GetProject.MainTemplate.FontNormal.SizeInPoints - 2
            Dim TopperString As String = (Top + intBoxHeight / 2 + intFontHeight / 2).ToXmlString
            lstToReturn.Add(<text x=<%= _objParentLegend.LabelXOffset.ToString %> y=<%= TopperString %>
                                class="normal"
                                xmlns="http://www.w3.org/2000/svg"><%= Label %></text>)
        End If
        Return lstToReturn
    End Function

    ' Baut eine Dictionary mit Style-Namen und Werten auf aus den Eigenschaften der LegendEntry
    ' in Abhängigkeit von blnShapeRender (true: shape-rendering wird mit eingebaut, false: shape-rendering wird mit eingebaut, wenn rectangle)
    Private Function AppendStyleEntries(blnShapeRender As Boolean, strSuffix As String) As Dictionary(Of String, String)
        Dim lstToReturn As New Dictionary(Of String, String)
        Dim intPrecision As Integer = ProjectFactory.GetProject.Precision

        ' Wenn in der Legende, dann leer lassen, wenn in der Karte, dann das Verhältnis Kartengröße zu Fenstergröße berücksichtigen
        Dim dblSizeRelation As Double = 1.0
        ' E.g. a window-to-map ratio of 0.5 and a reference ratio of 2 leave sizes unchanged on
        ' the map.
        If strSuffix.ToLower <> "leg" Then dblSizeRelation = ProjectFactory.GetProject.GetWindowToMapSizeRatio() * ReferenceScaleRatio

        Select Case ShapeType

        #Region ": ShapeTypeCircleMarker; ShapeTypeDiamondMarker; ShapeTypePolygon; ShapeTypeRectMarker; ShapeTypeUseMarker"
            Case ShapeTypeEnum.ShapeTypeCircleMarker, ShapeTypeEnum.ShapeTypeDiamondMarker, ShapeTypeEnum.ShapeTypePolygon, ShapeTypeEnum.ShapeTypeRectMarker, ShapeTypeEnum.ShapeTypeUseMarker

                ' Bei SymbolTypen, bei denen die Färbung als html ausgeführt werden kann.
                Select Case SymbolStyle
                    ' Gradient, hatching and picture fills point at the paint server with id ID
                    ' plus suffix, the same id the gradient and pattern definitions get.
                    Case SymbolStyleeEnum.SymbolStyleGradient, SymbolStyleeEnum.SymbolStyleHatching, SymbolStyleeEnum.SymbolStylePicture
                        lstToReturn.Add("fill", "url(#" & ID & strSuffix & ")")
                    Case Else
                        lstToReturn.Add("fill", FillColor)
                End Select

                ' Tested before the stroke branch, so only unstroked polygons get crispEdges; the
                ' later optimizeSpeed checks then leave this value in place.
                If ShapeType = ShapeTypeEnum.ShapeTypePolygon And StrokeColor = "none" AndAlso lstToReturn.ContainsKey("shape-rendering") = False Then
                    lstToReturn.Add("shape-rendering", "crispEdges")
                End If

                ' Stroke properties are written only for a positive width with a non-zero stroke
                ' opacity.
                If StrokeWidth > 0 And _dblStrokeOpacity > 0 Then
                    If strSuffix.ToLower = "leg" Then
                        ' Wenn in der Legende, dann nicht kleiner 1, aber nicht größer Max_Strichstärke
                        If ShapeType = ShapeTypeEnum.ShapeTypePolygon Then
                            ' In the legend the scaled width is passed to Between with the bounds
                            ' 1 and Constants.MaxStrokeWidth.
                            lstToReturn.Add("stroke-width", GeneralHelpers.Between(StrokeWidth * dblSizeRelation, 1.0, Helpers.Constants.MaxStrokeWidth).ToXmlString)
                        Else
                            lstToReturn.Add("stroke-width", GeneralHelpers.Between(StrokeWidth * dblSizeRelation, 1.0, Helpers.Constants.MaxStrokeWidth).ToXmlString)
                        End If
                    Else
                        ' Wenn in der Map, dann Werte nicht kleiner 0.1 nicht größer Max_Strichstärke und mit Rundungsrestriktionen
                        lstToReturn.Add("stroke-width", Math.Min(ConvertHelpers.RoundPreventZero(StrokeWidth * dblSizeRelation, intPrecision), Helpers.Constants.MaxStrokeWidth).ToXmlString)
                    End If
                    lstToReturn.Add("stroke", StrokeColor)
                    If String.IsNullOrEmpty(_strStrokeCap) = False Then lstToReturn.Add("stroke-linecap", _strStrokeCap)
                    If String.IsNullOrEmpty(StrokeJoin) = False Then lstToReturn.Add("stroke-linejoin", StrokeJoin)
                    ' Dash lengths are scaled with the same ratio as the stroke width.
                    If _lstDashs.Count > 0 Then lstToReturn.Add("stroke-dasharray", GetDashArray(dblSizeRelation))
                End If

                ' Partial fill opacity is written only for the legend; picture fills use opacity
                ' instead of fill-opacity, so the whole image fades.
                If strSuffix.ToLower = "leg" AndAlso (_dblFillOpacity > 0 And _dblFillOpacity < 1) Then
                    If SymbolStyle = SymbolStyleeEnum.SymbolStylePicture Then
                        lstToReturn.Add("opacity", _dblFillOpacity.ToXmlString)
                    Else
                        lstToReturn.Add("fill-opacity", _dblFillOpacity.ToXmlString)
                    End If
                End If
                ' Unrotated squares get optimizeSpeed even when blnShapeRender is false.
                If ShapeType = ShapeTypeEnum.ShapeTypeRectMarker And Angle = 0 AndAlso lstToReturn.ContainsKey("shape-rendering") = False Then lstToReturn.Add("shape-rendering", "optimizeSpeed")

                ' Map pointer events: with chart pointer events off, everything but polygons
                ' ignores the mouse. Otherwise an entry that needs pointer events but shows no
                ' fill reacts on fill and stroke (all) when it has a visible stroke, and on its
                ' fill area alone (fill) when it does not.
                If strSuffix.ToLower <> "leg" Then
                    If _blnChartPointerEventOff = True And ShapeType <> ShapeTypeEnum.ShapeTypePolygon Then
                        lstToReturn.Add("pointer-events", "none")
                    ElseIf _blnNeedsPointerEvent = True And (_dblFillOpacity = 0 Or lstToReturn("fill") = "none") Then
                        If StrokeWidth > 0 And _dblStrokeOpacity > 0 Then lstToReturn.Add("pointer-events", "all") Else lstToReturn.Add("pointer-events", "fill")
                    End If
                End If
        #End Region

        #Region ": ShapeTypeMultiLine; ShapeTypeSingleLine"
            Case ShapeTypeEnum.ShapeTypeMultiLine, ShapeTypeEnum.ShapeTypeSingleLine
                ' Lines never get a fill, so closed line paths show no interior.
                lstToReturn.Add("fill", "none")
                If StrokeWidth > 0.0 Then
                    ' Bei SymbolTypen, bei denen die Strichfarbe als html ausgeführt werden kann.
                    Select Case SymbolStyle
                        Case SymbolStyleeEnum.SymbolStylePicture
                            ' Picture lines stroke with the pattern whose id is ID plus suffix.
                            lstToReturn.Add("stroke", "url(#" & ID & strSuffix & ")")
                        Case Else
                            lstToReturn.Add("stroke", StrokeColor)
                    End Select

                    ' Wenn in der Legende, dann nicht kleiner 1, aber nicht größer Max_Strichstärke
                    If strSuffix.ToLower = "leg" Then
                        lstToReturn.Add("stroke-width", GeneralHelpers.Between(StrokeWidth * dblSizeRelation, 1.0, Helpers.Constants.MaxStrokeWidth).ToXmlString)
                    Else
                        ' Wenn in der Map, dann Werte nicht kleiner 0.1 nicht größer Max_Strichstärke und mit Rundungsrestriktionen
                        lstToReturn.Add("stroke-width", Math.Min(ConvertHelpers.RoundPreventZero(StrokeWidth * dblSizeRelation, intPrecision), Helpers.Constants.MaxStrokeWidth).ToXmlString)
                    End If
                    If String.IsNullOrEmpty(_strStrokeCap) = False Then lstToReturn.Add("stroke-linecap", _strStrokeCap)
                    If String.IsNullOrEmpty(StrokeJoin) = False Then lstToReturn.Add("stroke-linejoin", StrokeJoin)

                    If _lstDashs.Count > 0 Then lstToReturn.Add("stroke-dasharray", GetDashArray(dblSizeRelation))
                    ' Stroke opacity is written only in the legend.
                    If strSuffix.ToLower = "leg" Then
                        ' Deckung von Linien nur für die Legende berücksichtigen
                        If _dblStrokeOpacity > 0 And _dblStrokeOpacity < 1 Then lstToReturn.Add("stroke-opacity", _dblStrokeOpacity.ToXmlString)
                    End If
                End If
                ' With chart pointer events off and an invisible stroke, the line still reacts on
                ' its stroke area.
                If _blnChartPointerEventOff = True And _dblStrokeOpacity = 0 Then lstToReturn.Add("pointer-events", "stroke")
        #End Region

        #Region ": ShapeTypeText; ShapeTypeTextMarker"
            Case ShapeTypeEnum.ShapeTypeText, ShapeTypeEnum.ShapeTypeTextMarker
                ' Text and character markers only get a fill here; per-character rules are built
                ' in GetStylesAsCss.
                lstToReturn.Add("fill", FillColor)
        #End Region

        End Select

        If blnShapeRender Then
            If lstToReturn.ContainsKey("shape-rendering") = False Then lstToReturn.Add("shape-rendering", "optimizeSpeed")
        End If
        Return lstToReturn
    End Function

    ''' <summary>
    ''' LEG for legend output, MAP for the map; AppendStyleEntries compares the suffix with leg
    ''' ignoring case.
    ''' </summary>
    Private Function GetIDSuffix(blnForLegend As Boolean) As String
        Dim strSuffix As String = String.Empty
        If blnForLegend = True Then
            strSuffix = "LEG"
        Else
            strSuffix = "MAP"
        End If
        Return strSuffix
    End Function

    'Die Legendendaten pro Legendeneintrag (Verweisrichtung beachten) in CoreSymbol, Gradients, LegendEntry, MVLegend, MVLegendGenerator, Patterns, Character
    ' #################################################################################################################

#Region "ESRI Symbol processing"

    Private Sub SetSymbolType(objSymbol As ISymbol)
        ' Overloads that fill in not-multi and layer number 0 where they are not given.
        SetSymbolType(objSymbol, False, 0)
    End Sub

    Private Sub SetSymbolType(objSymbol As ISymbol, intLayerNr As Integer)
        SetSymbolType(objSymbol, False, intLayerNr)
    End Sub

    Private Sub SetSymbolType(objSymbol As ISymbol, blnIsMulti As Boolean)
        SetSymbolType(objSymbol, blnIsMulti, 0)
    End Sub

    ''' <summary>
    ''' Dispatches on the symbol's interfaces in a fixed order and the first match wins, so the
    ''' order decides how a symbol with several interfaces is treated; e.g. cartographic lines that
    ''' are also marker or hash lines fall through to the older-symbol branches. blnIsMulti and
    ''' intLayerNo only reach character markers; Nothing, dot density fills and unmatched types
    ''' leave the entry unchanged.
    ''' </summary>
    Private Sub SetSymbolType(objSymbol As ISymbol, blnIsMulti As Boolean, intLayerNo As Integer)

        If objSymbol Is Nothing = False Then

            #Region "FillSymbols DONE"
            ' #################################################################################################################
            If TypeOf objSymbol Is IMultiLayerFillSymbol Then
                AnalyseMultiLayerFillSymbol(CType(objSymbol, IMultiLayerFillSymbol))

            ElseIf TypeOf objSymbol Is IMultiLayerLineSymbol Then
                AnalyseMultiLayerLineSymbol(CType(objSymbol, IMultiLayerLineSymbol))

            ElseIf TypeOf objSymbol Is IMultiLayerMarkerSymbol Then
                AnalyseMultiLayerMarkerSymbol(CType(objSymbol, IMultiLayerMarkerSymbol))

            ElseIf TypeOf objSymbol Is ISimpleFillSymbol Then
                AnalyseSimpleFillSymbol(CType(objSymbol, ISimpleFillSymbol))

            ElseIf TypeOf objSymbol Is ILineFillSymbol Then
                AnalyseLineFillSymbol(CType(objSymbol, ILineFillSymbol))

            ElseIf TypeOf objSymbol Is IGradientFillSymbol Then
                AnalyseGradientFillSymbol(CType(objSymbol, IGradientFillSymbol))


            ElseIf TypeOf objSymbol Is IPictureFillSymbol Then
                AnalysePictureFillSymbol(CType(objSymbol, IPictureFillSymbol))
                #End Region

                #Region "LineSymbols DONE"
                ' #################################################################################################################
            ElseIf TypeOf objSymbol Is ISimpleLineSymbol Then
                AnalyseSimpleLineSymbol(CType(objSymbol, ISimpleLineSymbol))

            ElseIf TypeOf objSymbol Is ICartographicLineSymbol And Not TypeOf objSymbol Is IMarkerLineSymbol And Not TypeOf objSymbol Is IHashLineSymbol Then 'Die vielseitigsten mit LineProperties stehen am ENDE vom Kaskadenzug
                AnalyseCartographicLineSymbol(CType(objSymbol, ICartographicLineSymbol))

            ElseIf TypeOf objSymbol Is IPictureLineSymbol Then
                AnalysePictureLineSymbol(CType(objSymbol, IPictureLineSymbol))

                #End Region

                #Region "MarkerSymbols DONE"
                ' #################################################################################################################
            ElseIf TypeOf objSymbol Is ISimpleMarkerSymbol Then
                AnalyseSimpleMarkerSymbol(CType(objSymbol, ISimpleMarkerSymbol))

            ElseIf TypeOf objSymbol Is ICharacterMarkerSymbol Then
                AnalyseCharacterMarkerSymbol(CType(objSymbol, ICharacterMarkerSymbol),
                                             blnIsMulti, intLayerNo)
            ElseIf TypeOf objSymbol Is IPictureMarkerSymbol Then
                AnalysePictureMarkerSymbol(CType(objSymbol, IPictureMarkerSymbol))

            ElseIf TypeOf objSymbol Is IArrowMarkerSymbol Then
                AnalyseArrowMarkerSymbol(CType(objSymbol, IArrowMarkerSymbol))

                #End Region

                #Region "ChartSymbols DONE"
                ' #################################################################################################################
            ElseIf TypeOf objSymbol Is IBarChartSymbol Then
                AnalyseBarChartSymbol(CType(objSymbol, IBarChartSymbol))

            ElseIf TypeOf objSymbol Is IPieChartSymbol Then
                AnalysePieChartSymbol(CType(objSymbol, IPieChartSymbol))

            ElseIf TypeOf objSymbol Is IStackedChartSymbol Then
                AnalyseStackedChartSymbol(CType(objSymbol, IStackedChartSymbol))

                #End Region

                #Region "ColorSymbols DONE"
                ' #################################################################################################################
            ElseIf TypeOf objSymbol Is IColorRampSymbol Then
                AnalyseColorRampSymbol(CType(objSymbol, IColorRampSymbol))

            ElseIf TypeOf objSymbol Is IColorSymbol Then
                AnalyseColorSymbol(CType(objSymbol, IColorSymbol))
                #End Region

                #Region "Older Symbols"
                ' #################################################################################################################
            ElseIf TypeOf objSymbol Is IMarkerFillSymbol Then
                AnalyseMarkerFillSymbol(CType(objSymbol, IMarkerFillSymbol))

            ElseIf TypeOf objSymbol Is IHashLineSymbol Then
                AnalyseHashLineSymbol(CType(objSymbol, IHashLineSymbol))

            ElseIf TypeOf objSymbol Is IMarkerLineSymbol Then
                AnalyseMarkerLineSymbol(CType(objSymbol, IMarkerLineSymbol))

            ElseIf TypeOf objSymbol Is IDotDensityFillSymbol Then
                ' dot density fill symbols are not analysed

            ElseIf TypeOf objSymbol Is ITextSymbol Then
                AnalyseTextSymbol(CType(objSymbol, ITextSymbol))
                #End Region

            End If
        End If
    End Sub

    ''' <summary>
    ''' Collects the visible layers, or all layers when the symbol has no layer visibility. If the
    ''' first visible layer is a line fill, the symbol becomes a hatched polygon whose line-fill
    ''' layers are child entries that also define the shared pattern. Otherwise the first visible
    ''' layer replaces _objSymbol and is analysed alone.
    ''' </summary>
    Private Sub AnalyseMultiLayerFillSymbol(objMultiLayerFillSymbol As IMultiLayerFillSymbol)
        Dim lstFillSymbols As New List(Of IFillSymbol)

        Dim objFeatureFXLayerVisible As ILayerVisible = TryCast(objMultiLayerFillSymbol, ILayerVisible)
        For intLayerCount = 0 To objMultiLayerFillSymbol.LayerCount - 1
            If objFeatureFXLayerVisible Is Nothing OrElse objFeatureFXLayerVisible.LayerVisible(intLayerCount) Then lstFillSymbols.Add(objMultiLayerFillSymbol.Layer(intLayerCount))
        Next

        ' Only the first visible layer decides between the hatch path and the single-layer path.
        If TypeOf lstFillSymbols.Item(0) Is ILineFillSymbol Then
            For intLayerCount As Integer = 0 To lstFillSymbols.Count - 1
                If TypeOf lstFillSymbols.Item(intLayerCount) Is ISimpleFillSymbol Then
                    ' The first simple-fill layer is analysed on this entry for its fill colour
                    ' and ends the scan, so line-fill layers after it are ignored; the hatching
                    ' style set after the loop replaces its CSS style.
                    SetSymbolType(CType(lstFillSymbols.Item(intLayerCount), ISymbol))
                    If Not _blnHasOutline Then
                        ' Only the first outline found is applied; later layers keep it through
                        ' _blnHasOutline.
                        If SetLineProperties(lstFillSymbols.Item(intLayerCount).Outline) Then _blnHasOutline = True
                    End If
                    Exit For
                ElseIf TypeOf lstFillSymbols.Item(intLayerCount) Is ILineFillSymbol Then

                    'neuer LegendEntry
                    Dim objPatternLegendEntry As ILineFillSymbol = CType(lstFillSymbols.Item(intLayerCount), ILineFillSymbol)

                    ' Each line-fill layer becomes a child entry analysed on its own, which gives
                    ' it the separation and offset GetHatch needs.
                    Dim legendEntry As New MVLegendEntry(_objParentLegend, _intLegEntryType, ReferenceScaleRatio)
                    legendEntry.Initialize(CType(objPatternLegendEntry, ISymbol))

                    'Properties with general validity
                    If Not _blnHasOutline Then
                        If SetLineProperties(objPatternLegendEntry.Outline) Then _blnHasOutline = True
                    End If
                    If Not objPatternLegendEntry.LineSymbol Is Nothing Then
                        If _objPatterns Is Nothing Then
                            ' The pattern takes offset and rotation from the first line layer that
                            ' has a line symbol; its tile size follows each such layer's
                            ' separation, so the last one sets it.
                            _objPatterns = New Patterns
                            _objPatterns.Offset = objPatternLegendEntry.LineSymbol.Width
                            _objPatterns.Rotation = objPatternLegendEntry.Angle
                        End If
                        _objPatterns.SetHeight(objPatternLegendEntry.Separation, isScaled:=True)
                        _objPatterns.SetWidth(objPatternLegendEntry.Separation, isScaled:=True)
                    End If

                    'Entry in Entry-Liste
                    legendEntry.IsPartOfMultisymbol = True
                    _lstSubLegendEntries.Add(legendEntry)
                End If
            Next

            ShapeType = ShapeTypeEnum.ShapeTypePolygon
            _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolPath
            _intSymbolStyle = SymbolStyleeEnum.SymbolStyleHatching
        Else
            ' Ein Subsymbol, weiterrechen
            _objSymbol = CType(lstFillSymbols.Item(0), ISymbol)
            SetSymbolType(_objSymbol)
        End If
    End Sub

    ''' <summary>
    ''' A single visible layer is analysed as if it were the whole symbol. With several, every layer
    ''' becomes a child entry, from the highest index down, whose ID gets a letter: with three
    ''' layers, index 2 gets a, 1 gets b and 0 gets c.
    ''' </summary>
    Private Sub AnalyseMultiLayerLineSymbol(objMultiLayerLineSymbol As IMultiLayerLineSymbol)
        Dim lstLineSymbols As New List(Of ILineSymbol)
        Dim objFeatureFXLayerVisible As ILayerVisible = TryCast(objMultiLayerLineSymbol, ILayerVisible)
        For intLayerCount = 0 To objMultiLayerLineSymbol.LayerCount - 1
            If objFeatureFXLayerVisible Is Nothing OrElse objFeatureFXLayerVisible.LayerVisible(intLayerCount) Then lstLineSymbols.Add(objMultiLayerLineSymbol.Layer(intLayerCount))
        Next
        ' The visible layer replaces _objSymbol, as in the fill case.
        If lstLineSymbols.Count = 1 Then
            _objSymbol = CType(lstLineSymbols.Item(0), ISymbol)
            SetSymbolType(_objSymbol)
        Else
            ' Layer Nr. 1 bestimmt weitgehend den Symboltypen und die gemeinsam wichtigen Merkmale
            'zuerst die neuen Entries anlegen:
            Dim blnStrokeDashArray As Boolean = False
            Dim intLayerMax As Integer = lstLineSymbols.Count - 1
            For i As Integer = intLayerMax To 0 Step -1
                ' Analysing the highest layer here first gives this entry its stroke, cap and dash
                ' settings before the overrides after the loop.
                If i = intLayerMax Then SetSymbolType(CType(lstLineSymbols.Item(i), ISymbol))

                Dim objLineLegendEntry As ILineSymbol = lstLineSymbols.Item(i)
                Dim legendEntry As New MVLegendEntry(_objParentLegend, _intLegEntryType, ReferenceScaleRatio)

                legendEntry.Initialize(CType(objLineLegendEntry, ISymbol))
                legendEntry.ID = ID & Convert.ToChar(intLayerMax + 97 - i)
                '!Potenziell nicht Multi, falls alle anderen filtr weg sind, daher:
                If i = intLayerMax Then legendEntry.ShapeType = ShapeTypeEnum.ShapeTypeMultiLine

                If legendEntry.HasDashes = True Then blnStrokeDashArray = True
                legendEntry.IsPartOfMultisymbol = True
                'Entry in Entry-Liste
                _lstSubLegendEntries.Add(legendEntry)
            Next

            'dann eigene Eigenschaften festlegen:
            For Each objSubEntry As MVLegendEntry In _lstSubLegendEntries
                'wenn mindestens einer dasharray hat, dannkann die join-id-form kaputt gehen. Dieses Problem wird durch das Aussetzen des join-types gelöst.
                If blnStrokeDashArray = True Then objSubEntry.StrokeJoin = String.Empty
            Next

            ' The entry is drawn through its children as a multi-line; its height becomes the
            ' width of the whole symbol.
            ShapeType = ShapeTypeEnum.ShapeTypeMultiLine
            _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolGPath
            _intSymbolStyle = SymbolStyleeEnum.SymbolStyleMultiLine
            _dblHeight = objMultiLayerLineSymbol.Width
        End If
    End Sub

    ''' <summary>
    ''' A stack whose highest visible layer is a character marker is analysed layer by layer into
    ''' MarkerCharacters, highest index first with layer numbers 0, 1 and so on, and its fill colour
    ''' comes from the highest layer only. A stack whose highest visible layer is anything else is
    ''' represented by its first visible layer alone.
    ''' </summary>
    Private Sub AnalyseMultiLayerMarkerSymbol(objMultiLayerMarkerSymbol As IMultiLayerMarkerSymbol)
        Dim lstMarkerSymbols As New List(Of IMarkerSymbol)
        Dim objFeatureFXLayerVisible As ILayerVisible = TryCast(objMultiLayerMarkerSymbol, ILayerVisible)
        For intLayerCount = 0 To objMultiLayerMarkerSymbol.LayerCount - 1
            If objFeatureFXLayerVisible Is Nothing OrElse objFeatureFXLayerVisible.LayerVisible(intLayerCount) Then _
            lstMarkerSymbols.Add(objMultiLayerMarkerSymbol.Layer(intLayerCount))
        Next

        If lstMarkerSymbols.Count = 1 Then
            _objSymbol = CType(lstMarkerSymbols.Item(0), ISymbol)
            SetSymbolType(_objSymbol)
        ElseIf lstMarkerSymbols.Count > 1 Then
            Dim intLayerMax As Integer = lstMarkerSymbols.Count - 1
            If TypeOf lstMarkerSymbols.Item(intLayerMax) Is ICharacterMarkerSymbol Then
                ' from bottom to top
                For i As Integer = intLayerMax To 0 Step -1
                    If TypeOf lstMarkerSymbols.Item(i) Is ICharacterMarkerSymbol Then
                        ' Non-character layers of such a stack are skipped; each character call
                        ' overwrites the size and angle fields, so the last analysed layer sets
                        ' them before the adjustment below.
                        SetSymbolType(CType(lstMarkerSymbols.Item(i), ISymbol), True, intLayerMax - i)
                    End If
                    If i = intLayerMax Then
                        MakeFillColorSettings(lstMarkerSymbols(intLayerMax).Color)
                    End If
                Next

                _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolTspan
                ' Width becomes at least two thirds of the stack size, and height follows width;
                ' e.g. an 18 point stack gives at least 12 by 12.
                _dblWidth = Math.Max(_dblWidth, objMultiLayerMarkerSymbol.Size / 3 * 2)
                _dblHeight = _dblWidth

            Else
                SetSymbolType(CType(lstMarkerSymbols.Item(0), ISymbol))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Outline first, then fill; SetLineProperties returns false and changes nothing when the
    ''' outline is missing, colourless or zero wide.
    ''' </summary>
    Private Sub AnalyseSimpleFillSymbol(objSimpleFillSymbol As ISimpleFillSymbol)
        ShapeType = ShapeTypeEnum.ShapeTypePolygon
        _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolPath
        _intSymbolStyle = SymbolStyleeEnum.SymbolStyleCSS

        SetLineProperties(objSimpleFillSymbol.Outline)
        MakeFillColorSettings(objSimpleFillSymbol.Color)
    End Sub

    ''' <summary>
    ''' Mostly reached for the child entries of hatch fills: only stroke settings and hatch geometry
    ''' are stored, shape type and style stay as they are, and a line fill without a line symbol
    ''' changes nothing.
    ''' </summary>
    Private Sub AnalyseLineFillSymbol(objLineFillSymbol As ILineFillSymbol)
        Dim objLineSymbol As ILineSymbol = objLineFillSymbol.LineSymbol
        If objLineSymbol Is Nothing Then
            Exit Sub
        End If
        SetLineProperties(objLineSymbol)

        _dblAngle = objLineFillSymbol.Angle
        _dblSeparation = objLineFillSymbol.Separation
        _dblHatchLineOffset = objLineFillSymbol.Offset
    End Sub

    ''' <summary>
    ''' One gradient per entry, referenced from the fill as url(#ID plus suffix).
    ''' </summary>
    Private Sub AnalyseGradientFillSymbol(objGradientFillSymbol As IGradientFillSymbol)
        ShapeType = ShapeTypeEnum.ShapeTypePolygon
        _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolPath
        _intSymbolStyle = SymbolStyleeEnum.SymbolStyleGradient

        _objGradients = New Gradients 'pro Entry ein Gradient
        _objGradients.GradientType = objGradientFillSymbol.Style ' 'Denkbar, dass Style hiesig auf GradientType geht. Zumindest jetzt als allg Style geführt.
        _objGradients.ColorRamp = objGradientFillSymbol.ColorRamp
        _objGradients.GradientAngle = objGradientFillSymbol.GradientAngle
        _objGradients.GradientPercentage = objGradientFillSymbol.GradientPercentage

        SetLineProperties(objGradientFillSymbol.Outline)

    End Sub

    Private Sub AnalyseSimpleLineSymbol(objSimpleLineSymbol As ISimpleLineSymbol)
        _intSymbolStyle = SymbolStyleeEnum.SymbolStyleCSS
        _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolPath
        ShapeType = ShapeTypeEnum.ShapeTypeSingleLine
        _dblHeight = objSimpleLineSymbol.Width

        SetLineProperties(objSimpleLineSymbol)
        ' Simple lines always get round caps.
        _strStrokeCap = "round"
    End Sub

    ''' <summary>
    ''' Besides the stroke settings, an arrow on the first decoration element, or on the first layer
    ''' of a multi-layer decoration marker, becomes a LineDecorations helper: arrow length as width,
    ''' arrow width as height, with start and end flags for positions exactly 0 and 1. Other
    ''' positions and marker types are ignored.
    ''' </summary>
    Private Sub AnalyseCartographicLineSymbol(objCartographicLineSymbol As ICartographicLineSymbol)
        _intSymbolStyle = SymbolStyleeEnum.SymbolStyleCSS
        _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolPath
        ShapeType = ShapeTypeEnum.ShapeTypeSingleLine
        _dblHeight = objCartographicLineSymbol.Width

        SetLineProperties(objCartographicLineSymbol)
        Dim objLinePropertiesForMarker As ILineProperties = CType(objCartographicLineSymbol, ILineProperties)
        Dim objTemplate As ITemplate = objLinePropertiesForMarker.Template
        Dim objLineDecoration As ILineDecoration = objLinePropertiesForMarker.LineDecoration
        If objLineDecoration Is Nothing = False Then
            If objLineDecoration.ElementCount > 0 Then
                Dim objSimpleLineDecorationElement As ISimpleLineDecorationElement = CType(objLineDecoration.Element(0), ISimpleLineDecorationElement)
                If objSimpleLineDecorationElement Is Nothing = False Then
                    Dim objMarkerSymbol As IMarkerSymbol = objSimpleLineDecorationElement.MarkerSymbol
                    If TypeOf objMarkerSymbol Is IMultiLayerMarkerSymbol Then
                        Dim objMultiLayerMarkerSymbol As IMultiLayerMarkerSymbol = CType(objMarkerSymbol, IMultiLayerMarkerSymbol)
                        If objMultiLayerMarkerSymbol.LayerCount > 0 Then objMarkerSymbol = objMultiLayerMarkerSymbol.Layer(0)
                    End If
                    If TypeOf objMarkerSymbol Is IArrowMarkerSymbol Then

                        Dim objArrowMarkerSymbol2 As IArrowMarkerSymbol = CType(objMarkerSymbol, IArrowMarkerSymbol)

                        _objLineDecorations = New LineDecorations
                        _objLineDecorations.Width = objArrowMarkerSymbol2.Length
                        _objLineDecorations.Height = objArrowMarkerSymbol2.Width
                        _objLineDecorations.Color = ConvertHelpers.GetRGBStringFromColor(objArrowMarkerSymbol2.Color)
                        If objSimpleLineDecorationElement.FlipFirst = True Then _objLineDecorations.FlipFirst = True
                        If objSimpleLineDecorationElement.FlipAll = True Then _objLineDecorations.FlipAll = True
                        For i As Integer = 0 To objSimpleLineDecorationElement.PositionCount - 1
                            If objSimpleLineDecorationElement.Position(i) = 0 Then
                                _objLineDecorations.PositionStart = True
                            ElseIf objSimpleLineDecorationElement.Position(i) = 1 Then
                                _objLineDecorations.PositionEnd = True
                            End If
                        Next
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' A size of 10 gives a circle of radius 5 in a 10 square, a square with side 10, or a diamond
    ''' with side 10, a bounding size of 14 and 45 degrees of extra rotation.
    ''' </summary>
    Private Sub AnalyseSimpleMarkerSymbol(objSimpleMarkerSymbol As ISimpleMarkerSymbol)
        _dblHeight = objSimpleMarkerSymbol.Size
        _dblWidth = _dblHeight
        _dblAngle = objSimpleMarkerSymbol.Angle
        _dblMarkerXOffset = objSimpleMarkerSymbol.XOffset
        _dblMarkerYOffset = objSimpleMarkerSymbol.YOffset
        _dblMarkerRadius = objSimpleMarkerSymbol.Size / 2
        _intSymbolStyle = SymbolStyleeEnum.SymbolStyleCSS

        Select Case objSimpleMarkerSymbol.Style
            Case esriSimpleMarkerStyle.esriSMSSquare
                ShapeType = ShapeTypeEnum.ShapeTypeRectMarker
                _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolRect
                _dblMarkerRadius = objSimpleMarkerSymbol.Size
            Case esriSimpleMarkerStyle.esriSMSDiamond
                ShapeType = ShapeTypeEnum.ShapeTypeDiamondMarker
                _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolRect
                _dblHeight = objSimpleMarkerSymbol.Size * 1.4
                _dblWidth = _dblHeight
                _dblMarkerRadius = objSimpleMarkerSymbol.Size
                _dblAngle += 45.0
            Case Else
                ShapeType = ShapeTypeEnum.ShapeTypeCircleMarker
                _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolCircle
        End Select

        MakeFillColorSettings(objSimpleMarkerSymbol.Color)
        ' Outline colour and width are taken only when the outline flag is set.
        If objSimpleMarkerSymbol.Outline = True Then
            MakeStrokeColorSettings(objSimpleMarkerSymbol.OutlineColor)
            StrokeWidth = objSimpleMarkerSymbol.OutlineSize
        End If
    End Sub

    ''' <summary>
    ''' Becomes a circle marker only when the entry has no children yet; colour and sizes are
    ''' updated in either case.
    ''' </summary>
    Private Sub AnalyseArrowMarkerSymbol(objArrowMarkerSymbol As IArrowMarkerSymbol)
        If _lstSubLegendEntries.Count = 0 Then
            ShapeType = ShapeTypeEnum.ShapeTypeCircleMarker
            _intSymbolStyle = SymbolStyleeEnum.SymbolStyleCSS
        End If
        MakeFillColorSettings(objArrowMarkerSymbol.Color)
        _dblMarkerRadius = objArrowMarkerSymbol.Size / 2.0
        _dblHeight = objArrowMarkerSymbol.Width
        _dblWidth = objArrowMarkerSymbol.Length
    End Sub

    ''' <summary>
    ''' Turns the entry into a chart, sizes it from the last segment's value and creates one child
    ''' per segment, named ID-0, ID-1 and so on.
    ''' </summary>
    Private Sub AnalyseBarChartSymbol(objBarChartSymbol As IBarChartSymbol)
        _intLegEntryType = LegendEntryTypeEnum.LegEntryTypeChart
        ShapeType = ShapeTypeEnum.ShapeTypeChart
        _intSymbolStyle = SymbolStyleeEnum.SymbolStyleBarChart
        Dim symbArray As ISymbolArray = CType(objBarChartSymbol, ISymbolArray)
        Dim chartSymbol As IChartSymbol = CType(objBarChartSymbol, IChartSymbol)
        ' With MaxValue 0 the entry keeps its default box size.
        If chartSymbol.MaxValue <> 0 Then
            Dim objMarker As IMarkerSymbol = CType(objBarChartSymbol, IMarkerSymbol)
            If objBarChartSymbol.VerticalBars = True Then
                ' E.g. last value 40, size 30, maximum 60 and three bars 6 wide: vertical bars
                ' give height 20 and width 18.
                _dblHeight = chartSymbol.Value(symbArray.SymbolCount - 1) * objMarker.Size / chartSymbol.MaxValue
                _dblWidth = objBarChartSymbol.Width * symbArray.SymbolCount
            Else
                _dblWidth = chartSymbol.Value(symbArray.SymbolCount - 1) * objMarker.Size / chartSymbol.MaxValue
                _dblHeight = objBarChartSymbol.Width * symbArray.SymbolCount
            End If
        End If
        For intSymbN As Integer = 0 To symbArray.SymbolCount - 1
            'erzeuge Einträge für alle sectors
            Dim objBarSymbolEntry As MVLegendEntry = AddChartSublayer(symbArray.Symbol(intSymbN), ID & "-" & intSymbN)
            _lstSubLegendEntries.Add(objBarSymbolEntry)
        Next
    End Sub

    ''' <summary>
    ''' Pies are square at the marker size; each segment child takes the pie outline's width and
    ''' colour when the outline is used.
    ''' </summary>
    Private Sub AnalysePieChartSymbol(objPieChartSymbol As IPieChartSymbol)
        _intLegEntryType = LegendEntryTypeEnum.LegEntryTypeChart
        ShapeType = ShapeTypeEnum.ShapeTypeChart
        _intSymbolStyle = SymbolStyleeEnum.SymbolStylePieChart
        Dim objMarker As IMarkerSymbol = CType(objPieChartSymbol, IMarkerSymbol)
        _dblHeight = objMarker.Size
        _dblWidth = _dblHeight
        _dblMarkerRadius = objMarker.Size / 2
        Dim symbArray As ISymbolArray = CType(objPieChartSymbol, ISymbolArray)
        For intSymbN As Integer = 0 To symbArray.SymbolCount - 1
            'erzeuge Einträge für alle sectors
            Dim objPieSymbolEntry As MVLegendEntry = AddChartSublayer(symbArray.Symbol(intSymbN), ID & "-" & intSymbN)
            If objPieChartSymbol.UseOutline = True Then
                objPieSymbolEntry.StrokeWidth = objPieChartSymbol.Outline.Width
                objPieSymbolEntry.MakeStrokeColorSettings(objPieChartSymbol.Outline.Color)
            End If
            _lstSubLegendEntries.Add(objPieSymbolEntry)
        Next
    End Sub

    ''' <summary>
    ''' Sizes accumulate over all segments, e.g. values 10 and 20 with size 30 and maximum 60 give 5
    ''' plus 10, i.e. 15 along the stacking direction; fixed charts then use the full marker size
    ''' instead.
    ''' </summary>
    Private Sub AnalyseStackedChartSymbol(objStackedChartSymbol As IStackedChartSymbol)
        _intLegEntryType = LegendEntryTypeEnum.LegEntryTypeChart
        ShapeType = ShapeTypeEnum.ShapeTypeChart
        _intSymbolStyle = SymbolStyleeEnum.SymbolStyleStackedChart
        _dblHeight = 0.0
        _dblWidth = 0.0
        Dim symbArray As ISymbolArray = CType(objStackedChartSymbol, ISymbolArray)
        Dim objMarker As IMarkerSymbol = CType(objStackedChartSymbol, IMarkerSymbol)
        For intSymbN As Integer = 0 To symbArray.SymbolCount - 1
            'create a legend entry for each sector.
            Dim objChartSymb As IChartSymbol = CType(objStackedChartSymbol, IChartSymbol)
            If objStackedChartSymbol.VerticalBar = True Then
                _dblHeight += objChartSymb.Value(intSymbN) * objMarker.Size / objChartSymb.MaxValue
                _dblWidth = objStackedChartSymbol.Width
            Else
                _dblWidth += objChartSymb.Value(intSymbN) * objMarker.Size / objChartSymb.MaxValue
                _dblHeight = objStackedChartSymbol.Width
            End If
            Dim objStackedSymbolEntry As MVLegendEntry = AddChartSublayer(symbArray.Symbol(intSymbN), ID & "-" & intSymbN)
            If objStackedChartSymbol.UseOutline = True Then
                objStackedSymbolEntry.StrokeWidth = objStackedChartSymbol.Outline.Width
                objStackedSymbolEntry.MakeStrokeColorSettings(objStackedChartSymbol.Outline.Color)
            End If
            _lstSubLegendEntries.Add(objStackedSymbolEntry)
        Next
        ' Fixed stacks always span the marker size in the stacking direction, matching the equal
        ' shares drawn by GetSvgCodeForCharts.
        If objStackedChartSymbol.Fixed = True Then
            If objStackedChartSymbol.VerticalBar = True Then
                _dblHeight = objMarker.Size
            Else
                _dblWidth = objMarker.Size
            End If
        End If
    End Sub

    ''' <summary>
    ''' Colour ramps become a vertical gradient, angle 270 over the full extent, drawn by the colour
    ''' ramp branch of GetSVGCode.
    ''' </summary>
    Private Sub AnalyseColorRampSymbol(objColorRampSymbol As IColorRampSymbol)
        _intLegEntryType = LegendEntryTypeEnum.LegEntryTypeColorRamp
        ShapeType = ShapeTypeEnum.ShapeTypePolygon
        _intSymbolStyle = SymbolStyleeEnum.SymbolStyleGradient

        'Gradient
        _objGradients = New Gradients 'pro entry ein gradient
        _objGradients.ColorRamp = objColorRampSymbol.ColorRamp
        _objGradients.GradientAngle = 270.0
        _objGradients.GradientPercentage = 1.0
    End Sub

    ''' <summary>
    ''' Stroke opacity and width are set to 1; the fill colour is taken only from a non-null colour.
    ''' </summary>
    Private Sub AnalyseColorSymbol(objColorSymbol As IColorSymbol)
        ShapeType = ShapeTypeEnum.ShapeTypePolygon
        _intSymbolStyle = SymbolStyleeEnum.SymbolStyleCSS

        StrokeOpacity = 1
        StrokeWidth = 1
        If objColorSymbol.Color Is Nothing = False Then
            If objColorSymbol.Color.NullColor = False Then
                _strFillColor = ConvertHelpers.GetRGBStringFromColor(objColorSymbol.Color)
            End If
            ' Opacity is read from any colour present, even a null one, and an opacity of 0 turns
            ' the fill back to none.
            FillOpacity = ConvertHelpers.ConvertOpacityToPercent(objColorSymbol.Color.Transparency)
        End If
    End Sub

    ''' <summary>
    ''' Marker fills are shown as a plain polygon in the symbol's colour with its outline; the
    ''' markers themselves are not drawn.
    ''' </summary>
    Private Sub AnalyseMarkerFillSymbol(objMarkerFillSymbol As IMarkerFillSymbol)
        ShapeType = ShapeTypeEnum.ShapeTypePolygon
        _intSymbolStyle = SymbolStyleeEnum.SymbolStyleCSS
        MakeFillColorSettings(objMarkerFillSymbol.Color)
        If objMarkerFillSymbol.Outline Is Nothing = False Then
            MakeStrokeColorSettings(objMarkerFillSymbol.Outline.Color)
            StrokeWidth = objMarkerFillSymbol.Outline.Width
            MakeFillColorSettings(objMarkerFillSymbol.Color)
        End If
    End Sub

    ''' <summary>
    ''' Hash lines are shown as plain lines in the symbol colour, as wide as the symbol.
    ''' </summary>
    Private Sub AnalyseHashLineSymbol(objHashLineSymbol As IHashLineSymbol)
        ShapeType = ShapeTypeEnum.ShapeTypeSingleLine
        _intSymbolStyle = SymbolStyleeEnum.SymbolStyleCSS
        _dblHeight = objHashLineSymbol.Width
        MakeStrokeColorSettings(objHashLineSymbol.Color)
        StrokeWidth = objHashLineSymbol.Width
    End Sub

    ''' <summary>
    ''' Marker lines are shown as plain lines in the symbol colour, as wide as the symbol.
    ''' </summary>
    Private Sub AnalyseMarkerLineSymbol(objMarkerLineSymbol As IMarkerLineSymbol)
        ShapeType = ShapeTypeEnum.ShapeTypeSingleLine
        _intSymbolStyle = SymbolStyleeEnum.SymbolStyleCSS
        _dblHeight = objMarkerLineSymbol.Width
        MakeStrokeColorSettings(objMarkerLineSymbol.Color)
        StrokeWidth = objMarkerLineSymbol.Width
    End Sub

    ''' <summary>
    ''' Children inherit the parent legend, entry type and reference ratio; the ID is assigned
    ''' before Initialize so that character markers in the segment symbol are named after it.
    ''' </summary>
    Private Function AddChartSublayer(objSymbol As ISymbol, strID As String) As MVLegendEntry
        Dim entry As New MVLegendEntry(_objParentLegend, _intLegEntryType, ReferenceScaleRatio)
        entry.ID = strID
        entry.Initialize(objSymbol)

        Return entry
    End Function

    ''' <summary>
    ''' Nothing is ignored; the colour is written before the opacity, so an opacity of 0 leaves the
    ''' stroke at none.
    ''' </summary>
    Friend Sub MakeStrokeColorSettings(objColor As IColor)
        If objColor Is Nothing = False Then
            _strStrokeColor = ConvertHelpers.GetRGBStringFromColor(objColor)
            StrokeOpacity = ConvertHelpers.ConvertOpacityToPercent(objColor.Transparency)
        End If
    End Sub

    ''' <summary>
    ''' NullColor is checked last, so it overrides the colour string even when the opacity is not 0.
    ''' </summary>
    Private Sub MakeFillColorSettings(objColor As IColor)
        If objColor Is Nothing = False Then
            _strFillColor = ConvertHelpers.GetRGBStringFromColor(objColor)
            FillOpacity = ConvertHelpers.ConvertOpacityToPercent(objColor.Transparency)
            If objColor.NullColor = True Then _strFillColor = "none"
        End If
    End Sub

    ''' <summary>
    ''' Only the picture's width-to-height ratio is used. When the reference width is the smaller
    ''' side, the width is multiplied by picture width over height; otherwise the height is
    ''' multiplied by picture height over width. E.g. 20 by 20 with a picture 100 by 50 gives 20 by
    ''' 10, and 12 by 20 gives 24 by 20.
    ''' </summary>
    Private Sub GetTransSize(objPic As stdole.IPictureDisp, ByRef dblRefSizeWidth As Double, ByRef dblRefSizeHeight As Double)
        If dblRefSizeWidth < dblRefSizeHeight Then
            dblRefSizeWidth = objPic.Width * dblRefSizeWidth / objPic.Height
        Else
            dblRefSizeHeight = objPic.Height * dblRefSizeHeight / objPic.Width
        End If
    End Sub

    Private Sub GetTransSize(objPic As Bitmap, ByRef dblRefSizeWidth As Double, ByRef dblRefSizeHeight As Double)
        If dblRefSizeWidth < dblRefSizeHeight Then
            dblRefSizeWidth = objPic.Width * dblRefSizeWidth / objPic.Height
        Else
            dblRefSizeHeight = objPic.Height * dblRefSizeHeight / objPic.Width
        End If
    End Sub

    ''' <summary>
    ''' Copies width and colour, and for cartographic lines dashes, cap and join, into this entry.
    ''' Returns false without any change for a missing line, a colourless non-picture line or zero
    ''' width, and true otherwise.
    ''' </summary>
    Private Function SetLineProperties(objLineSymbol As ILineSymbol) As Boolean
        If objLineSymbol Is Nothing Then Return False
        If objLineSymbol.Color Is Nothing And Not TypeOf objLineSymbol Is IPictureLineSymbol Then Return False
        If objLineSymbol.Width = 0 Then Return False

        'The width and the color are DONE both in SET and ANALYSE...(but not part of the LineProperty)
        StrokeWidth = objLineSymbol.Width
        MakeStrokeColorSettings(objLineSymbol.Color)

        ' For a multi-layer line, width and colour were already taken from the whole symbol; only
        ' the first visible layer is examined for dashes, cap and join.
        If TypeOf objLineSymbol Is IMultiLayerLineSymbol Then
            Dim objMultiLayerLineSymbol As IMultiLayerLineSymbol = CType(objLineSymbol, IMultiLayerLineSymbol)
            Dim objFeatureFXLayerVisible As ILayerVisible = TryCast(objLineSymbol, ILayerVisible)
            For intLayerCount = 0 To objMultiLayerLineSymbol.LayerCount - 1
                If objFeatureFXLayerVisible Is Nothing OrElse objFeatureFXLayerVisible.LayerVisible(intLayerCount) Then
                    objLineSymbol = objMultiLayerLineSymbol.Layer(intLayerCount) : Exit For
                End If
            Next
        End If
        If TypeOf objLineSymbol Is IMarkerLineSymbol Then
            Return True
        ElseIf TypeOf objLineSymbol Is IHashLineSymbol Then
            Return True
        ElseIf Not TypeOf objLineSymbol Is ICartographicLineSymbol Then
            Return True
        Else
            Dim objEsriTemplate As ITemplate = CType(objLineSymbol, ILineProperties).Template
            If Not objEsriTemplate Is Nothing Then
                Dim dblEsriPatternInterval As Double = objEsriTemplate.Interval
                If objEsriTemplate.PatternElementCount > 0 Then
                    Dim dblDashLength As Double = Double.NaN
                    Dim dblDashSpace As Double = Double.NaN
                    For j As Integer = 0 To objEsriTemplate.PatternElementCount - 1
                        ' Each pattern element adds a dash and a gap, both multiplied by the
                        ' template interval; e.g. interval 2 with elements (3, 1) and (1, 1) gives
                        ' 6, 2, 2, 2. The values are appended to _lstDashs.
                        objEsriTemplate.GetPatternElement(j, dblDashLength, dblDashSpace)
                        'dashes
                        _lstDashs.Add(dblDashLength * dblEsriPatternInterval)

                        'spaces between the dashes
                        _lstDashs.Add(dblDashSpace * dblEsriPatternInterval)
                    Next j
                End If
            End If

            Dim objCartographicLineSymbol As ICartographicLineSymbol = CType(objLineSymbol, ICartographicLineSymbol)
            ' Butt caps and any other style leave the cap empty, so no stroke-linecap is written.
            Select Case objCartographicLineSymbol.Cap
                Case esriLineCapStyle.esriLCSRound : _strStrokeCap = "round"
                Case esriLineCapStyle.esriLCSSquare : _strStrokeCap = "square"
                Case Else : _strStrokeCap = String.Empty
            End Select

            ' Joins are set only when no dashes were collected; with dashes StrokeJoin keeps its
            ' previous value.
            If _lstDashs.Count = 0 Then
                Select Case objCartographicLineSymbol.Join
                    Case esriLineJoinStyle.esriLJSRound : StrokeJoin = "round"
                    Case esriLineJoinStyle.esriLJSBevel : StrokeJoin = "bevel"
                    Case Else : StrokeJoin = String.Empty
                End Select
            End If
            Return True
        End If
    End Function
#End Region

#Region "Style related"

    ''' <summary>
    ''' Joins the entries as key:value separated by semicolons and strips the leading separator;
    ''' e.g. fill red and stroke none give fill:red;stroke:none. Entries with an empty key are
    ''' skipped, and an empty dictionary gives an empty string.
    ''' </summary>
    Private Function GetStylestring(lstStyles As Dictionary(Of String, String)) As String
        Dim sbFinal = New StringBuilder
        ' Save all formatting properties to the string builder.
        For Each kvpStyle As KeyValuePair(Of String, String) In lstStyles
            If String.IsNullOrEmpty(kvpStyle.Key) = False Then
                sbFinal.Append(";" & kvpStyle.Key & ":" & kvpStyle.Value)
            End If
        Next
        If sbFinal.Length = 0 Then
            Return String.Empty
        End If
        Return sbFinal.ToString(1, sbFinal.ToString.Length - 1)
    End Function

    ''' <summary>
    ''' Draws one hatch line in the pattern tile for this child entry: count 1 gives a vertical
    ''' line, any other count a horizontal one. The line is as long as the scaled separation and
    ''' shifted by the line offset plus half the pattern offset; e.g. offset 0, pattern offset 2,
    ''' separation 8 and ratio 1 give M 0 1 L 8 1.
    ''' </summary>
    Private Function GetHatch(objPatterns As Patterns, dblWinToMapSizeRatio As Double, count As Integer) As XElement
        Dim strPathHLy As String

        Dim dblAngle As Double = 0.0
        If count = 1 Then dblAngle = 90.0

        Dim dblHLPAx As Double = 0.0
        Dim dblHLPAy As Double = 0.0
        Dim dblHLPEx As Double = 0.0
        Dim dblHLPEy As Double = 0.0
        If dblAngle = 0 Or dblAngle = 180 Or dblAngle = 360 Then
            dblHLPAx = 0.0
            dblHLPAy = _dblHatchLineOffset * dblWinToMapSizeRatio + (objPatterns.Offset * dblWinToMapSizeRatio / 2)
            dblHLPEx = _dblSeparation * dblWinToMapSizeRatio
            dblHLPEy = _dblHatchLineOffset * dblWinToMapSizeRatio + (objPatterns.Offset * dblWinToMapSizeRatio / 2)
        ElseIf dblAngle = 90 Or dblAngle = 270 Then
            dblHLPAx = _dblHatchLineOffset * dblWinToMapSizeRatio + (objPatterns.Offset * dblWinToMapSizeRatio / 2)
            dblHLPAy = 0.0
            dblHLPEx = _dblHatchLineOffset * dblWinToMapSizeRatio + (objPatterns.Offset * dblWinToMapSizeRatio / 2)
            dblHLPEy = _dblSeparation * dblWinToMapSizeRatio
        End If

        strPathHLy = "M " & dblHLPAx.ToXmlString & " " & dblHLPAy.ToXmlString & " L " & dblHLPEx.ToXmlString & " " & dblHLPEy.ToXmlString

        ' Stroke width is kept between 1 and the maximum stroke width; e.g. 0.5 becomes 1.
        Dim strStyLine As String = Math.Max(1, Math.Min(StrokeWidth, CDbl(Helpers.Constants.MaxStrokeWidth))).ToXmlString
        ' For scaled symbols the path gets vector-effect non-scaling-stroke, which keeps the hatch
        ' line width constant when the drawing is scaled; the style strings of both branches are
        ' the same.
        If ScaleSymbol = True Then
            Dim strSty1Line As String = "fill:none;" &
                " stroke-width:" & strStyLine &
                "; stroke:" & StrokeColor &
                "; stroke-opacity:" & _dblStrokeOpacity.ToXmlString &
                "; shape-rendering:optimizeSpeed"

            Dim lxelemLine As XElement = <path d=<%= strPathHLy %>
                                             vector-effect="non-scaling-stroke"
                                             style=<%= strSty1Line %>
                                             xmlns="http://www.w3.org/2000/svg"/>
            Return lxelemLine.CleanUpNS
        Else
            Dim strSty2Line As String = "fill:none;" &
                " stroke-width:" & strStyLine &
                "; stroke:" & StrokeColor &
                "; stroke-opacity:" & _dblStrokeOpacity.ToXmlString &
                "; shape-rendering:optimizeSpeed"

            Dim lxelemLine As XElement = <path d=<%= strPathHLy %>
                                             style=<%= strSty2Line %>
                                             xmlns="http://www.w3.org/2000/svg"/>
            Return lxelemLine.CleanUpNS
        End If
    End Function

    ''' <summary>
    ''' Scales each stored length by the coefficient and joins them with commas; e.g. lengths 4 and
    ''' 2 with coefficient 0.5 give 2,1, and no lengths give an empty string.
    ''' </summary>
    Private Function GetDashArray(dblLegMapKoeff As Double) As String

        Dim sbuff As StringBuilder = New StringBuilder
        ' Save all DashArray properties to the string builder.

        For Each dblDash In _lstDashs
            sbuff.Append("," & (dblDash * dblLegMapKoeff).ToXmlString)
        Next
        If sbuff.Length = 0 Then
            Return String.Empty
        End If
        Return sbuff.ToString(1, sbuff.ToString.Length - 1)
    End Function

#End Region

#Region "Pictures - Patterns - Textures"

    ''' <summary>
    ''' Records scale, rotation, separation and bitmap size in a pattern and reserves a unique image
    ''' link; the image file itself is written later, when GetStylesAsCss finds it missing.
    ''' </summary>
    Private Sub AnalysePictureFillSymbol(objPictureFillSymbol As IPictureFillSymbol)
        ShapeType = ShapeTypeEnum.ShapeTypePolygon
        _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolPath
        _intSymbolStyle = SymbolStyleeEnum.SymbolStylePicture
        Dim objIPictureFillSymbol As IFillProperties = CType(objPictureFillSymbol, IFillProperties)
        _objPatterns = New Patterns
        _objPatterns.XScale = objPictureFillSymbol.XScale
        _objPatterns.YScale = objPictureFillSymbol.YScale
        _objPatterns.Rotation = objPictureFillSymbol.Angle
        _objPatterns.XSeparation = objIPictureFillSymbol.XSeparation
        _objPatterns.YSeparation = objIPictureFillSymbol.YSeparation
        Dim objPicture As stdole.IPictureDisp = objPictureFillSymbol.Picture
        If objPicture Is Nothing = False Then
            Using bmp As Bitmap = (New ImageConvert).GetImage(objPicture)
                _objPatterns.SetWidth(bmp.Width)
                _objPatterns.SetHeight(bmp.Height)

                Dim strHLPGifImage As String = "i" & String.Format("{0:mmssfff}", DateTime.Now)
                strHLPGifImage = IOHelpers.CreateUniqueFileName(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathSymbols), strHLPGifImage, New String() {"gif", "png"})
                _objPatterns.ImageUri = "../symbols/" & System.IO.Path.GetFileNameWithoutExtension(strHLPGifImage) & "." & ProjectFactory.GetProject.RasterFormat
            End Using
        End If
        System.Threading.Thread.Sleep(1)
        SetLineProperties(objPictureFillSymbol.Outline)
    End Sub

    ''' <summary>
    ''' The size is applied to both sides and then fitted to the picture's aspect ratio; a picture
    ''' that cannot be read leaves the default box size, and _dblMarkerRadius gets the full size.
    ''' </summary>
    Private Sub AnalysePictureMarkerSymbol(objPictureMarkerSymbol As IPictureMarkerSymbol)
        ShapeType = ShapeTypeEnum.ShapeTypeImageMarker
        _intSymbolStyle = SymbolStyleeEnum.SymbolStylePicture
        _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolImage
        Dim objPicture As stdole.IPictureDisp = Nothing
        Try
            ' A failing Picture read is ignored; the entry is still treated as an image marker.
            objPicture = objPictureMarkerSymbol.Picture
        Catch ex As Exception
        End Try

        If objPicture Is Nothing = False Then
            _dblWidth = objPictureMarkerSymbol.Size
            _dblHeight = objPictureMarkerSymbol.Size
            GetTransSize(objPicture, _dblWidth, _dblHeight)
        End If
        _dblMarkerXOffset = objPictureMarkerSymbol.XOffset
        _dblMarkerYOffset = objPictureMarkerSymbol.YOffset
        _dblAngle = objPictureMarkerSymbol.Angle
        _dblMarkerRadius = objPictureMarkerSymbol.Size
    End Sub

    ''' <summary>
    ''' As with picture fills, only the pattern and its future image link are prepared here; the
    ''' stroke later refers to the pattern through url(#ID plus suffix).
    ''' </summary>
    Private Sub AnalysePictureLineSymbol(objPictureLineSymbol As IPictureLineSymbol)
        ShapeType = ShapeTypeEnum.ShapeTypeSingleLine
        _intSymbolStyle = SymbolStyleeEnum.SymbolStylePicture
        _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolPath
        _dblHeight = objPictureLineSymbol.Width
        _objPatterns = New Patterns
        _objPatterns.XScale = objPictureLineSymbol.XScale
        _objPatterns.YScale = objPictureLineSymbol.YScale
        Dim objPicture As stdole.IPictureDisp = objPictureLineSymbol.Picture
        If objPicture Is Nothing = False Then
            Using bmp As Bitmap = (New ImageConvert).GetImage(objPicture)
                _objPatterns.SetWidth(bmp.Width)
                _objPatterns.SetHeight(bmp.Height)

                Dim strHLPGifImage As String = "i" & String.Format("{0:mmssfff}", DateTime.Now)
                strHLPGifImage = IOHelpers.CreateUniqueFileName(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathSymbols), strHLPGifImage, New String() {"gif", "png"})
                _objPatterns.ImageUri = "../symbols/" & System.IO.Path.GetFileNameWithoutExtension(strHLPGifImage) & "." & ProjectFactory.GetProject.RasterFormat
            End Using
        End If
        System.Threading.Thread.Sleep(1)
        SetLineProperties(objPictureLineSymbol)
    End Sub

    ''' <summary>
    ''' Writes the symbol's picture to strPictFilename plus the raster extension after applying its
    ''' colours. A non-null background colour is painted behind the image, while a null background
    ''' colour, or the bitmap transparency colour when one exists, is made transparent. A non-null
    ''' foreground colour recolours the image, and the swap flag exchanges colours. Non-picture
    ''' symbols and symbols without a picture write nothing.
    ''' </summary>
    Private Sub MakePictureStuff(objSymbol As ISymbol, strPictFilename As String)
        Dim blnSwapColors As Boolean = False
        Dim objBackgroundColor As Color = Color.Empty
        Dim coBackgroundColor As Color = Color.Empty
        Dim coForeGroundColor As Color = Color.Empty
        Dim objColorTransparency As Color = Color.Empty
        Dim coColorTransparency As Color = Color.Empty

        Dim objPic As stdole.IPictureDisp = Nothing

        If TypeOf objSymbol Is IPictureFillSymbol Then
            Dim objPictureFillSymbol As IPictureFillSymbol = CType(objSymbol, IPictureFillSymbol)
            objPic = objPictureFillSymbol.Picture
            If objPictureFillSymbol.BackgroundColor Is Nothing = False Then
                If objPictureFillSymbol.BackgroundColor.NullColor = False Then
                    coBackgroundColor = ConvertHelpers.GetColorFromRGB(objPictureFillSymbol.BackgroundColor)
                Else
                    objBackgroundColor = ConvertHelpers.GetColorFromRGB(objPictureFillSymbol.BackgroundColor)
                End If
            End If
            If objPictureFillSymbol.Color Is Nothing = False Then
                If objPictureFillSymbol.Color.NullColor = False Then
                    coForeGroundColor = ConvertHelpers.GetColorFromRGB(objPictureFillSymbol.Color)
                End If
            End If
            If objPictureFillSymbol.BitmapTransparencyColor Is Nothing = False Then
                objBackgroundColor = ConvertHelpers.GetColorFromRGB(objPictureFillSymbol.BitmapTransparencyColor)
            End If
            blnSwapColors = objPictureFillSymbol.SwapForeGroundBackGroundColor
        ElseIf TypeOf objSymbol Is IPictureMarkerSymbol Then
            Dim objPictureMarkerSymbol As IPictureMarkerSymbol = CType(objSymbol, IPictureMarkerSymbol)
            objPic = objPictureMarkerSymbol.Picture
            If objPictureMarkerSymbol.BackgroundColor Is Nothing = False Then
                If objPictureMarkerSymbol.BackgroundColor.NullColor = False Then
                    coBackgroundColor = ConvertHelpers.GetColorFromRGB(objPictureMarkerSymbol.BackgroundColor)
                Else
                    objBackgroundColor = ConvertHelpers.GetColorFromRGB(objPictureMarkerSymbol.BackgroundColor)
                End If
            End If
            If objPictureMarkerSymbol.Color Is Nothing = False Then
                If objPictureMarkerSymbol.Color.NullColor = False Then
                    coForeGroundColor = ConvertHelpers.GetColorFromRGB(objPictureMarkerSymbol.Color)
                End If
            End If
            If objPictureMarkerSymbol.BitmapTransparencyColor Is Nothing = False Then
                objBackgroundColor = ConvertHelpers.GetColorFromRGB(objPictureMarkerSymbol.BitmapTransparencyColor)
            End If
            blnSwapColors = objPictureMarkerSymbol.SwapForeGroundBackGroundColor
        ElseIf TypeOf objSymbol Is IPictureLineSymbol Then
            Dim objPictureLineSymbol As IPictureLineSymbol = CType(objSymbol, IPictureLineSymbol)
            objPic = objPictureLineSymbol.Picture
            If objPictureLineSymbol.BackgroundColor Is Nothing = False Then
                If objPictureLineSymbol.BackgroundColor.NullColor = False Then
                    coBackgroundColor = ConvertHelpers.GetColorFromRGB(objPictureLineSymbol.BackgroundColor)
                Else
                    objBackgroundColor = ConvertHelpers.GetColorFromRGB(objPictureLineSymbol.BackgroundColor)
                End If
            End If
            If objPictureLineSymbol.Color Is Nothing = False Then
                If objPictureLineSymbol.Color.NullColor = False Then
                    coForeGroundColor = ConvertHelpers.GetColorFromRGB(objPictureLineSymbol.Color)
                End If
            End If
            If objPictureLineSymbol.BitmapTransparencyColor Is Nothing = False Then
                objBackgroundColor = ConvertHelpers.GetColorFromRGB(objPictureLineSymbol.BitmapTransparencyColor)
            End If
            blnSwapColors = objPictureLineSymbol.SwapForeGroundBackGroundColor
        End If

        If objPic Is Nothing = False Then
            Dim objImageConverter As New ImageConvert
            Using objBitmap As Bitmap = objImageConverter.GetImage(objPic)
                ' Recolouring and swapping come before transparency, so the transparent colour is
                ' matched against the already recoloured bitmap.
                If Not coForeGroundColor.IsEmpty Then objImageConverter.ChangeForegroundColor(objBitmap, coForeGroundColor)
                If blnSwapColors = True Then objImageConverter.SwapColors(objBitmap)
                If Not objBackgroundColor.IsEmpty Then objBitmap.MakeTransparent(objBackgroundColor)

                If coBackgroundColor.IsEmpty = False Then
                    ' The variant with a background is copied into a new bitmap before saving, and
                    ' both are disposed afterwards.
                    Using objBackImage As Image = objImageConverter.ChangeBackgroundColor(objBitmap, coBackgroundColor), objNewBitmap As New Bitmap(objBackImage)
                        SaveImage(objNewBitmap, strPictFilename)
                    End Using
                Else
                    SaveImage(objBitmap, strPictFilename)
                End If
            End Using
        End If
    End Sub


    Private Sub SaveImage(objBitmap As Bitmap, strPictFilename As String)

        ' The extension is the project raster format, the same one the ImageUri links receive, so
        ' link and file agree.
        SaveImage(objBitmap, strPictFilename, ProjectFactory.GetProject.RasterFormat)
    End Sub

    ''' <summary>
    ''' Saves as gif, png or jpg according to the given extension, which is appended to the file
    ''' name; any other extension writes no file.
    ''' </summary>
    Private Sub SaveImage(objBitmap As Bitmap, strPictFilename As String, strExt As String)
        Select Case strExt.ToLower
            Case "gif"
                objBitmap.Save(strPictFilename & "." & strExt, ImageFormat.Gif)
            Case "png"
                objBitmap.Save(strPictFilename & "." & strExt, ImageFormat.Png)
            Case "jpg"
                objBitmap.Save(strPictFilename & "." & strExt, ImageFormat.Jpeg)
        End Select
    End Sub

#End Region

#Region "Characters and Fonts"

    ''' <summary>
    ''' Text symbols are drawn at two thirds of their size; e.g. size 12 gives height 8 and a width
    ''' of at least 8.
    ''' </summary>
    Private Sub AnalyseTextSymbol(objTextSymbol As ITextSymbol)
        _intSymbolStyle = SymbolStyleeEnum.SymbolStyleCharacter
        ShapeType = ShapeTypeEnum.ShapeTypeText

        _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolText
        _dblHeight = objTextSymbol.Size / 3 * 2
        _dblWidth = Math.Max(_dblWidth, _dblHeight)
        _dblAngle = objTextSymbol.Angle
        MakeFillColorSettings(objTextSymbol.Color)
    End Sub

    ''' <summary>
    ''' Adds one Character for this glyph. In multi-layer stacks the fill colour is left to the
    ''' caller, and the character ID is the entry ID plus a letter from the layer number, 0 giving
    ''' a.
    ''' </summary>
    Private Sub AnalyseCharacterMarkerSymbol(objCharakterMarkerSymbol As ICharacterMarkerSymbol, blnIsMulti As Boolean, intLayerNo As Integer)
        _intSymbolStyle = SymbolStyleeEnum.SymbolStyleCharacter
        ShapeType = ShapeTypeEnum.ShapeTypeTextMarker
        _intScaleSymbolType = ScaleSymbolTypeEnum.ScaleSymbolText
        _dblHeight = objCharakterMarkerSymbol.Size / 3 * 2
        _dblWidth = _dblHeight
        _dblAngle = objCharakterMarkerSymbol.Angle

        If blnIsMulti = False Then
            MakeFillColorSettings(objCharakterMarkerSymbol.Color)
        End If

        Dim MarkSym As New Character(objCharakterMarkerSymbol)
        'if parent entry not existing, then point direct to this (otherwise he is overwritten with the parent entry).
        If ID.Length > 0 Then
            ' With an empty entry ID the character keeps the ID it got from its constructor.
            MarkSym.ID = ID & Convert.ToChar(intLayerNo + 97)
        End If

        MarkSym.ChartPointerEventsOff = _blnChartPointerEventOff 'Fix: falls der Punkt eine 0.0-opacity hat, dann stoppt er die "Durchreichung" des Pointer-Events zu drunterliegenden Objekten.
        ' Fully transparent or null-coloured glyphs take on the entry's pointer-event need, so an
        ' invisible character can still react to the mouse when required.
        If ConvertHelpers.ConvertOpacityToPercent(objCharakterMarkerSymbol.Color.Transparency) = 0 Or objCharakterMarkerSymbol.Color.NullColor = True Then MarkSym.PointerEvents = _blnNeedsPointerEvent
        MarkerCharacters.Add(MarkSym)

    End Sub

    Private Function GetParameter4Font2Image(strPictFilename As String) As String
        Return GetParameter4Font2Image(strPictFilename, String.Empty)
    End Function
    ''' <summary>
    ''' Builds the argument string for ImageConvert.ConvertFontToImage: a 4000 by 4000 transparent
    ''' canvas, one centred draw per character with its font, size, colour, offset and rotation,
    ''' then trimming and the quoted output file. Sizes and offsets are multiplied by 5, so a 12
    ''' point character with x offset 2 gets pointsize 60 and x 10. A non-empty strHighlightColor
    ''' replaces every character's fill.
    ''' </summary>
    Private Function GetParameter4Font2Image(strPictFilename As String, strHighlightColor As String) As String
        Dim dblFontScale As Double = 5.0
        Dim sb As New StringBuilder
        '-font Symb_____ -pointsize 72 -fill blue -annotate +0+82 P -trim -shadow 0 test.gif
        sb.Append("-size 4000x4000 xc:transparent -gravity center ")
        Dim strFontFamily As String = String.Empty
        Dim intMaxFontSize As Integer = 0

        For Each m As Character In MarkerCharacters
            If m Is Nothing = False Then
                strFontFamily = CorrectFontNames(m.FontFamily)
                ' Spaces in the family name become hyphens.
                sb.Append(" -font " & Replace(strFontFamily, " ", "-"))
                sb.Append(" -pointsize " & CInt(m.FontSize * dblFontScale))
                intMaxFontSize = Math.Max(intMaxFontSize, CInt(m.FontSize * 100))
                sb.Append(" -density 150")
                If String.IsNullOrEmpty(strHighlightColor) Then
                    sb.Append(" -fill " & m.FillColor)
                Else
                    sb.Append(" -fill " & strHighlightColor)
                End If
                Dim intXOffset As Integer = CInt(m.XOffset * dblFontScale)
                ' Y offsets are inverted because image y grows downwards.
                Dim intYOffset As Integer = CInt(m.YOffset * -1.0 * dblFontScale)
                Dim strRotation As String = String.Empty
                If m.Angle <> 0 Then strRotation = "rotate " & CInt(m.Angle).ToString & " "
                'justification-center thingies:
                If strFontFamily.ToUpper.Contains("ESRI") = False Then intYOffset = intYOffset + CInt((m.FontSize / 10.0) * dblFontScale)
                Dim strCharIndex As String = Convert.ToChar(m.CharIndex)
                ' A double quote is escaped with a backslash because the whole draw argument is
                ' enclosed in double quotes; an apostrophe or backslash, because the text is
                ' enclosed in single quotes.
                If m.CharIndex = 34 OrElse m.CharIndex = 39 OrElse m.CharIndex = 92 Then strCharIndex = "\" & strCharIndex
                sb.Append(" -draw " & """" & strRotation & "gravity Center text " & intXOffset & "," & intYOffset & " '" & strCharIndex & "'""")
            End If
        Next
        ' Ends with border, trim and repage options and the output path in double quotes, so a
        ' path with spaces stays one argument.
        sb.Append(" -bordercolor none -border 1 -trim +repage " & """" & strPictFilename & """")
        Return sb.ToString
    End Function

    Private Shared Function SortDescendingCharSize(x As Character, y As Character) As Integer
        If x Is Nothing Then
            If y Is Nothing Then
                Return 0
            Else
                Return 1
            End If
        Else
            If y Is Nothing Then
                Return -1
            Else
                Dim xFontSize = x.FontSize
                Dim yFontSize = y.FontSize
                If xFontSize = yFontSize Then Return 0 Else If xFontSize > yFontSize Then Return -1 Else Return 1
            End If
        End If
    End Function

    ''' <summary>
    ''' Maps three font names, compared case-insensitively, to other family names before they reach
    ''' the font rendering; any other name is returned unchanged.
    ''' </summary>
    Private Function CorrectFontNames(strFontName As String) As String
        'http://support.esri.com/index.cfm?fa=knowledgebase.techarticles.articleshow&d=18350
        If UCase(strFontName) = UCase("Planz_s2") Then
            Return "Planzeichen Punkte 2"
        ElseIf UCase(strFontName) = UCase("Pl_pkt2") Then
            Return "Planzeichen Punkte 1"
        Else
            If UCase(strFontName) = UCase("Planz_L1a") Then
                Return "Planzeichen Linien 1"
            Else
                Return strFontName
            End If
        End If
    End Function

    ''' <summary>
    ''' Compares each non-null character's offset with the previous non-null one and reports true at
    ''' the first difference; e.g. offsets (0,0), (0,0), (1,0) give true, and a single character
    ''' gives false.
    ''' </summary>
    Private Function LegCharDiffOffset() As Boolean
        Dim blnFirst As Boolean = True
        Dim dblFirstX As Double = 0.0
        Dim dblFirstY As Double = 0.0
        For Each m As Character In MarkerCharacters
            If m Is Nothing = False Then
                If blnFirst = True Then
                    blnFirst = False
                    dblFirstX = m.XOffset
                    dblFirstY = m.YOffset
                Else
                    If dblFirstX <> m.XOffset Or dblFirstY <> m.YOffset Then Return True
                    dblFirstX = m.XOffset
                    dblFirstY = m.YOffset
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Draws a character marker either as one image or as one text element with a glyph per
    ''' character. Each glyph carries its character's LEG class and font family, and later
    ''' characters are nested tspans with absolute positions, so they overlay the first glyph.
    ''' </summary>
    Private Function GetSVGCodeForTextMarker(intBoxHeight As Integer) As List(Of XElement)
        Dim lstToReturn As New List(Of XElement)

        Dim xValue As String = String.Empty
        Dim yValue As String = String.Empty
        Dim tmpXElement As XElement = Nothing

        ' When no image exists yet, one is rendered. If that fails, the link becomes just the
        ' folder prefix, which the ImageUri getter discards because no file has that path, so the
        ' code falls through to text output.
        If CharacterAsPicture = True Then
            If String.IsNullOrEmpty(ImageUri) Then
                'use symbols folder to create images and save within mvi if one set as default
                Dim tmpGifImage As String = ConvertFont2PictureMarker()
                ImageUri = "../symbols/" & IO.Path.GetFileName(tmpGifImage)
            End If

            If String.IsNullOrEmpty(ImageUri) = False Then
                ' The image is centred like a picture marker, using the aspect-corrected width and
                ' height.
                xValue = (Left + (_objLegBoxSize.Width / 2) - (_dblWidth / 2)).ToXmlString
                yValue = (Top + (intBoxHeight - _dblHeight) / 2).ToXmlString

                Dim objRectElement As XElement = <image xlink:href=<%= ImageUri %>
                                                     x=<%= xValue %>
                                                     y=<%= yValue %>
                                                     width=<%= _dblWidth.ToXmlString %>
                                                     height=<%= _dblHeight.ToXmlString %>
                                                     preserveAspectRatio="xMidYMid"
                                                     xmlns:xlink="http://www.w3.org/1999/xlink"
                                                     xmlns="http://www.w3.org/2000/svg"/>
                tmpXElement = objRectElement
                lstToReturn.Add(tmpXElement.CleanUpNS)
                Return lstToReturn
            End If

        End If

        Dim intPrecision As Integer = ProjectFactory.GetProject.Precision

        'wenn es nur einen char gibt, oder die charoffsets alle gleich sich aufheben  <> 0.0, dann kann er zentriert kommen, sonst dann nicht,
        Dim dblXValue As Double = Left + (_objLegBoxSize.Width / 2)
        Dim dblYValue As Double = Top + intBoxHeight / 2
        Dim DiffXOffset As Boolean = False
        ' With differing offsets the centre moves by half the largest absolute offset on each
        ' axis, towards the side opposite that offset; on ties the first maximum counts. E.g. x
        ' offsets -4 and 2 move x by plus 2, so the glyphs land at the centre minus 2 and plus 4.
        If MarkerCharacters.Count > 1 And LegCharDiffOffset() = True Then
            Dim dblMaxXOffsetAbs As Double = 0.0 'größte Abweichungen von der Symbolmitte
            Dim dblMaxYOffsetAbs As Double = 0.0
            Dim blnMaxXOffsetPlus As Boolean = False
            Dim blnMaxYOffsetPlus As Boolean = False

            For Each m As Character In MarkerCharacters
                If Not (m.XOffset = 0.0 And m.YOffset = 0.0) Then 'es gibt doch Unterschiede
                    DiffXOffset = True
                    If dblMaxXOffsetAbs < Math.Abs(m.XOffset) Then
                        If m.XOffset < 0.0 Then blnMaxXOffsetPlus = True Else blnMaxXOffsetPlus = False
                        dblMaxXOffsetAbs = Math.Abs(m.XOffset)
                    End If
                    If dblMaxYOffsetAbs < Math.Abs(m.YOffset) Then
                        If m.YOffset < 0.0 Then blnMaxYOffsetPlus = True Else blnMaxYOffsetPlus = False
                        dblMaxYOffsetAbs = Math.Abs(m.YOffset)
                    End If
                End If
            Next

            If DiffXOffset = True Then
                If blnMaxXOffsetPlus = True Then
                    dblXValue += dblMaxXOffsetAbs / 2
                Else
                    dblXValue -= dblMaxXOffsetAbs / 2
                End If
                If blnMaxYOffsetPlus = True Then
                    dblYValue += dblMaxYOffsetAbs / 2
                Else
                    dblYValue -= dblMaxYOffsetAbs / 2
                End If
            End If
        End If

        Dim blnFirst As Boolean = True

        For Each m As Character In MarkerCharacters
            ' Characters without offsets stay on the possibly shifted centre; others add their x
            ' offset and subtract their y offset, since SVG y grows downwards.
            If (m.XOffset <> 0 Or m.YOffset <> 0) And DiffXOffset = True Then
                xValue = (dblXValue + m.XOffset).ToXmlString
                yValue = (dblYValue - m.YOffset).ToXmlString
            Else
                xValue = dblXValue.ToXmlString
                yValue = dblYValue.ToXmlString
            End If

            If blnFirst = True Then
                Dim objTextElement As XElement = <text x=<%= xValue %>
                                                     y=<%= yValue %>
                                                     class=<%= m.ID & "LEG" %>
                                                     font-family=<%= m.FontFamily %>
                                                     xmlns="http://www.w3.org/2000/svg"><%= Convert.ToChar(m.CharIndex) %></text>
                tmpXElement = objTextElement
                ' The character's own angle goes into the rotate attribute, which turns each glyph
                ' in place.
                If m.Angle <> 0.0 Then
                    tmpXElement.Add(New XAttribute("rotate", (m.Angle).ToXmlString))
                End If
                blnFirst = False
            Else
                Dim newXElement As XElement = <tspan x=<%= xValue %>
                                                  y=<%= yValue %>
                                                  class=<%= m.ID & "LEG" %>
                                                  font-family=<%= m.FontFamily %>
                                                  xmlns="http://www.w3.org/2000/svg"><%= Convert.ToChar(m.CharIndex) %></tspan>

                With newXElement
                    If m.Angle <> 0.0 Then
                        .Add(New XAttribute("rotate", (m.Angle).ToXmlString))
                    End If
                End With
                tmpXElement.Add(newXElement.CleanUpNS)
            End If
        Next
        lstToReturn.Add(tmpXElement.CleanUpNS)
        Return lstToReturn
    End Function
#End Region

#End Region
End Class
End Namespace

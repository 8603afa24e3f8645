' Builds and exports the legend of one map layer for a generated web map: it reads the layer's
' ArcGIS renderer and legend groups, keeps an ordered list of legend entries, and writes them out
' as HTML panels, SVG groups, JavaScript setup lines, CSS rules and a JSON symbol file. Initialize
' needs the entries to exist first, created by CreateHeading and CreateLegendEntry in the same
' legend group order that it walks. The entry list is the shared state: Initialize reads it by
' position, SearchLegendEntry and GetColorList match renderer symbols against it, and the SVG, CSS
' and JSON writers walk it in order. Group layers hand most of their HTML to the legends of their
' sublayers.
Imports System.Text
Imports System.IO
Imports System.Xml
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports albefen.Mappetizer4ArcGIS.Core.Coretools
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports albefen.Mappetizer4ArcGIS.Core.Tools

Namespace Legend
Public Class MVLegend

    ''' <summary>
    ''' Spacing values in pixels, made available to other classes through the two shared read-only
    ''' properties below; the layout loop in Initialize uses its own literal gap of 4 rather than
    ''' this constant.
    ''' </summary>
    Private Const YOffsetLegBox As Integer = 4
    Private Const LegLayerOffset As Integer = 30

    Public Shared ReadOnly Property YOffsetLegendEntry() As Integer
        Get
            Return YOffsetLegBox
        End Get
    End Property
    Public Shared ReadOnly Property YOffsetLegend() As Integer
        Get
            Return LegLayerOffset
        End Get
    End Property


    ''' <summary>
    ''' Ordering value, seeded in the constructor from the layer's IDNumber.
    ''' </summary>
    Public Property Position() As Integer
        Get
            Return _Position
        End Get
        Set(ByVal value As Integer)
            _Position = value
        End Set
    End Property
    Private _Position As Integer


    ''' <summary>
    ''' CSS color used in the hover rules built by GetCSSStyles; Initialize copies it from the main
    ''' template for every non-group layer.
    ''' </summary>
    Friend Property HighlightColor() As String
        Get
            Return _HighlightColor
        End Get
        Set(ByVal value As String)
            _HighlightColor = value
        End Set
    End Property
    Private _HighlightColor As String

    ''' <summary>
    ''' True only for feature layers that use at least one interactive feature (diagrams, identify,
    ''' table, zoom-to-object, gazetteer, parcel search or query); any other layer type returns
    ''' False without looking at these flags.
    ''' </summary>
    Friend ReadOnly Property NeedHighlightImages() As Boolean
        Get
            If Me._objMVLayer.LayerType = LayerTypeEnum.LayerTypeFeature Then
                Dim featLayer As MVFeatureLayer = CType(Me._objMVLayer, MVFeatureLayer)
                If featLayer.HasDiagrams Then
                    Return True
                End If

                If featLayer.HasIdentify Then
                    Return True
                End If

                If featLayer.HasTable Then
                    Return True
                End If

                If featLayer.DoZoomToObject Then
                    Return True
                End If

                If featLayer.UseGazetteer Then
                    Return True
                End If

                If featLayer.UseParcelSearch Then
                    Return True
                End If

                If featLayer.HasQuery Then
                    Return True
                End If
            End If

            Return False
        End Get
    End Property
    ''' <summary>
    ''' Comma-separated renderer field names collected by PreInitialize; empty until then, or when
    ''' the renderer exposes no lookup fields.
    ''' </summary>
    Friend ReadOnly Property RendererFields() As String
        Get
            Return Me._strRendererFields
        End Get
    End Property
    ''' <summary>
    ''' Extra entry built in PreInitialize for proportional, class-break and chart renderers. It is
    ''' not part of the entry list, is styled separately in GetCSSStyles and, for charts, makes
    ''' Initialize turn ColorInCode on.
    ''' </summary>
    Friend Property BackgroundLegendEntry() As MVLegendEntry
        Get
            Return _BackgroundLegendEntry
        End Get
        Set(ByVal value As MVLegendEntry)
            _BackgroundLegendEntry = value
        End Set
    End Property
    Private _BackgroundLegendEntry As MVLegendEntry

    Friend Property CanLegendTurnedOff() As Boolean
        Get
            Return _CanLegendTurnedOff
        End Get
        Set(ByVal value As Boolean)
            _CanLegendTurnedOff = value
        End Set
    End Property
    Private _CanLegendTurnedOff As Boolean


    ''' <summary>
    ''' Can be set but maybe it will change.
    ''' </summary>
    Public Property CanExpanded() As Boolean
        Get
            ' Layers hidden from the legend and annotation layers can never expand, whatever flag
            ' was stored.
            If Not Me._objMVLayer.IsLayerPartOfLegend Then Return False
            If Me._objMVLayer.LayerType = LayerTypeEnum.LayerTypeAnnotation Then Return False

            ' Group layers return the stored flag directly, before the entry check below, so for
            ' groups the getter never touches the entry list.
            If Me._objMVLayer.LayerType = LayerTypeEnum.LayerTypeGroup Then
                Return Me._blnCanExpanded
            End If

            ' A non-group layer with no entries and no remote legend URL reports False even when
            ' the stored flag is True.
            If Me.HasEntries = False And String.IsNullOrEmpty(Me._strLegendUrl) Then
                Return False
            End If

            Return Me._blnCanExpanded
        End Get
        Set(ByVal value As Boolean)
            ' For a group layer that currently cannot expand, the new value only takes effect if
            ' some sublayer is valid and has no "-Base" in its ID; otherwise the flag is forced to
            ' False and the passed value is discarded. When it does take effect, every sublayer
            ' legend is first switched to expandable.
            Dim grouplayer As MVGroupLayer = TryCast(Me._objMVLayer, MVGroupLayer)
            If grouplayer IsNot Nothing Then
                If Not Me.CanExpanded Then
                    If grouplayer.SubLayers.Count <> 0 AndAlso grouplayer.SubLayers.Any(Function(l) l.Valid And Not l.ID.Contains("-Base")) Then

                    Else
                        ' no symbols or images to see
                        Me._blnCanExpanded = False
                        Return
                    End If

                    For Each sl As MVLayer In grouplayer.SubLayers
                        If sl.Legend IsNot Nothing Then
                            sl.Legend.CanExpanded = True
                        End If
                    Next
                End If
            End If

            Me._blnCanExpanded = value
        End Set
    End Property
    Private _blnCanExpanded As Boolean

    Public Readonly Property GraphicShapeType() As GraphicShapeEnum
        Get
            Return Me._intGraphicShape
        End Get
    End Property

    Friend Property ExclusionSymbol() As ISymbol
        Get
            Return _ExclusionSymbol
        End Get
        Set(ByVal value As ISymbol)
            _ExclusionSymbol = value
        End Set
    End Property
    Private _ExclusionSymbol As ISymbol
    ''' <summary>
    ''' True once CreateHeading or CreateLegendEntry has added something to the list.
    ''' </summary>
    Friend ReadOnly Property HasEntries() As Boolean
        Get
            Return Me._lstLegendEntries.Count > 0
        End Get
    End Property
    ''' <summary>
    ''' WMS and WMTS sit in a separate case but give the same True as the ArcGIS layer types listed
    ''' above; every other layer type is not changeable.
    ''' </summary>
    Public ReadOnly Property IsChangeable() As Boolean
        Get
            Select Case Me._objMVLayer.LayerType
                Case LayerTypeEnum.LayerTypeAnnotation,
                     LayerTypeEnum.LayerTypeFeature,
                     LayerTypeEnum.LayerTypeGroup,
                    LayerTypeEnum.LayerTypeRasterCatalog,
                    LayerTypeEnum.LayerTypeRaster


                    Return True
                Case LayerTypeEnum.LayerTypeWMTS,
                    LayerTypeEnum.LayerTypeWMS
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Set by Initialize from the layer's interactive features; ColorInCode exposes it except for
    ''' graphics layers.
    ''' </summary>
    Private _blnColorInCode As Boolean = False
    ''' <summary>
    ''' The gradient, marker and pattern flags are raised by CreateLegendEntry and decide which
    ''' definition groups GetDefSymbols emits; the pattern flag also switches GetJSSettings to the
    ''' embedding loader.
    ''' </summary>
    Private _blnHasGradient As Boolean = False
    Private _blnHasMarker As Boolean = False
    Private _blnHasPattern As Boolean = False
    Private _blnIsTurnable As Boolean = True
    Private _blnIsTurnedOn As Boolean = True
    ''' <summary>
    ''' Drives the table button in GetButtonText; reset at the start of every Initialize.
    ''' </summary>
    Private _blnLayerTable As Boolean = False
    Private _blnIsRadio As Boolean = False
    ''' <summary>
    ''' Graphic shape chosen in Initialize from a proportional or chart renderer; it selects the
    ''' cloning branch in SearchLegendEntry.
    ''' </summary>
    Private _intGraphicShape As GraphicShapeEnum
    Private _intHeight As Integer = 0
    Private _intLabelXOffset As Integer = 0
    ''' <summary>
    ''' Widest symbol box across all legend groups, kept as a running maximum by Initialize.
    ''' </summary>
    Private _intLegBoxWidthMax As Integer = 0
    Private _intWidth As Integer = 0
    Private _intYLegTransform As Integer = 0
    Private _intRendererType As RendererTypeEnum
    Private _lstLegendEntries As List(Of MVLegendEntry)
    ''' <summary>
    ''' Used as a set of the scale symbol types met while laying out entries; see
    ''' AddScaleSymbolType.
    ''' </summary>
    Private _lstScaleSymbolTypes As Dictionary(Of ScaleSymbolTypeEnum, Integer)
    ''' <summary>
    ''' Default box of 24 by 12 pixels set in the constructor; Initialize treats it as the minimum
    ''' box width and the minimum row height.
    ''' </summary>
    Private _objLegBoxSize As MVSize
    Private _objMVLayer As MVLayer
    ''' <summary>
    ''' First chart or box entry, used by SearchLegendEntry as the template whose ID is copied onto
    ''' clones for proportional and chart renderers.
    ''' </summary>
    Private _objGraphicReferenceEntry As MVLegendEntry
    Private _strLegID As String
    Private _strRendererFields As String = String.Empty
    Private _strLegendUrl As String = String.Empty

    ''' <summary>
    ''' Auto handling ties expansion to the on/off state (see IsExpanded) and adds an mv_showLegend
    ''' call to the checkbox; group legends copy their Handling onto sublayer legends before writing
    ''' them.
    ''' </summary>
    Friend Property Handling As LegendHandlingEnum
        Get
            Return Me._Handling
        End Get
        Set(ByVal value As LegendHandlingEnum)
            Me._Handling = value
        End Set
    End Property
    Private _Handling As LegendHandlingEnum


    ''' <summary>
    ''' Keeps the layer reference and takes the legend ID and position from it, so the layer must
    ''' already carry its ID and IDNumber.
    ''' </summary>
    Public Sub New(layer As MVLayer)
        Me._objMVLayer = layer
        Me._strLegID = Me._objMVLayer.ID
        Me.Position = Me._objMVLayer.IDNumber
        Me._objLegBoxSize = New MVSize(24D, 12D)
        Me.IsTurnedOn = True
        Me.IsTurnable = True
        Me.CanLegendTurnedOff = True
        ' The entry list is only created further down; the CanExpanded setter reads the getter
        ' only for group layers, whose branch returns before the entry list is used.
        Me.CanExpanded = True
        Me._intGraphicShape = GraphicShapeEnum.GraphicShapeUnknown
        Me._intRendererType = RendererTypeEnum.RendererTypeOther
        Me._lstLegendEntries = New List(Of MVLegendEntry)
        Me._lstScaleSymbolTypes = New Dictionary(Of ScaleSymbolTypeEnum, Integer)

    End Sub


    ''' <summary>
    ''' Finds the legend entry that draws a renderer symbol. With isBackground False and a
    ''' proportional or chart graphic shape, a new entry is built from the searched symbol but given
    ''' the reference entry's ID, so many symbol sizes share one legend style ID; the unit-bound
    ''' proportional shapes return the reference entry itself. In every other case the first
    ''' matching box entry is returned, or Nothing.
    ''' </summary>
    Public Function SearchLegendEntry(ByRef searchSymbol As ISymbol, ByVal isBackground As Boolean) As MVLegendEntry
        If isBackground = False Then
            Select Case Me._intGraphicShape
                Case GraphicShapeEnum.GraphicShapePropSymbol
                    If searchSymbol Is Nothing Then Return Nothing
                    ' Cloning needs a non-empty list and a reference entry chosen by Initialize;
                    ' before Initialize the reference is Nothing and the search gives Nothing.
                    If Me._lstLegendEntries.Count > 0 And Not Me._objGraphicReferenceEntry Is Nothing Then
                        Dim clonedLegEntry As New MVLegendEntry(Me, LegendEntryTypeEnum.LegEntryTypeBox)
                        clonedLegEntry.Initialize(searchSymbol)
                        clonedLegEntry.ID = Me._objGraphicReferenceEntry.ID
                        Return clonedLegEntry

                    End If
                    Return Nothing
                Case GraphicShapeEnum.GraphicShapePropDistanceSymbol,
                    GraphicShapeEnum.GraphicShapePropWidthSymbol,
                    GraphicShapeEnum.GraphicShapePropAreaSymbol,
                    GraphicShapeEnum.GraphicShapePropRadiusSymbol
                    Return Me._objGraphicReferenceEntry

                ' For charts a missing symbol yields the reference entry itself, and a clone keeps
                ' the reference entry's type instead of being forced to a box.
                Case GraphicShapeEnum.GraphicShapeChartSymbol
                    If searchSymbol Is Nothing Then
                        Return Me._objGraphicReferenceEntry
                    End If

                    If Me._lstLegendEntries.Count > 0 And Not Me._objGraphicReferenceEntry Is Nothing Then
                        Dim refEntry As MVLegendEntry = Me._objGraphicReferenceEntry
                        Dim clonedLegEntry As New MVLegendEntry(Me, refEntry.EntryType)
                        clonedLegEntry.ID = refEntry.ID
                        clonedLegEntry.Initialize(searchSymbol)
                        Return clonedLegEntry
                    End If
                    Return Nothing
                Case Else
            End Select
        End If

        If searchSymbol Is Nothing Then
            Return Nothing
        End If

        ' Only box entries are compared, so headings, color ramps and chart entries never match,
        ' and the first identical symbol wins.
        For Each legendEntry In Me._lstLegendEntries
            If legendEntry.EntryType = LegendEntryTypeEnum.LegEntryTypeBox Then
                If legendEntry.IsSymbolIdentical(searchSymbol) Then
                    Return legendEntry
                End If
            End If

        Next

        Return Nothing

    End Function
    ''' <summary>
    ''' Polygon legends report one extra pixel, e.g. a stored height of 80 becomes 81; the kind of
    ''' symbol is judged from the first entry only.
    ''' </summary>
    Public ReadOnly Property Height() As Integer
        Get
            If Me.SymbolElement = SymbolElementEnum.SymbolElementPoly Then
                Return Me._intHeight + 1
            Else
                Return Me._intHeight

            End If
        End Get
    End Property
    Public ReadOnly Property HeightWithHeader() As Integer
        Get
            ' Adds a fixed 42 pixels (27 plus 15) for the header above the symbols, e.g. a height
            ' of 81 becomes 123.
            Return Me.Height + 27 + 15
        End Get

    End Property
    Public ReadOnly Property ID() As String
        Get
            Return Me._strLegID
        End Get
    End Property
    Public Property IsExpanded() As Boolean
        Get
            ' With auto handling the legend is expanded exactly when the layer is turned on, and
            ' the stored flag is ignored.
            If Me.Handling = LegendHandlingEnum.LegHandlingAuto Then
                Return Me.IsTurnedOn
            End If

            ' Layers without shared geometry or with unique-feature sharing also need CanExpanded;
            ' combobox groups use the stored flag alone, and every other shared geometry type
            ' always reports expanded.
            Select Case Me._objMVLayer.SharedGeometryType
                Case SharedGeometryEnum.SharedGeomNothing,
                    SharedGeometryEnum.SharedGeomUniqueFeatures
                    If Not Me.CanExpanded Then
                        Return False
                    End If

                    Return Me._blnLegendIsExpanded
                Case SharedGeometryEnum.SharedGeomGroupCombobox
                    Dim grouplayer As MVGroupLayer = Me._objMVLayer
                    Return Me._blnLegendIsExpanded
                Case Else
                    Return True
            End Select

        End Get
        Set(ByVal value As Boolean)
            Me._blnLegendIsExpanded = value
        End Set
    End Property
    Private _blnLegendIsExpanded As Boolean

    Friend ReadOnly Property LabelXOffset() As Integer
        Get
            Return Me._intLabelXOffset
        End Get
    End Property
    ''' <summary>
    ''' A radio legend needs the layer in the legend and a turnable switch; DeSerialize relies on
    ''' this getter to force radio legends turnable and on.
    ''' </summary>
    Public Property IsRadioLegend() As Boolean
        Get
            If Not Me._objMVLayer.IsLayerPartOfLegend Then Return False
            If Me.IsTurnable = False Then Return False
            Return Me._blnIsRadio
        End Get
        Set(ByVal value As Boolean)
            Me._blnIsRadio = value
        End Set
    End Property
    Public Property IsTurnedOn() As Boolean
        Get
            ' Layers outside the legend have no switch, so they always report turned on.
            If Not Me._objMVLayer.IsLayerPartOfLegend Then Return True
            Return Me._blnIsTurnedOn
        End Get
        Set(ByVal value As Boolean)
            Me._blnIsTurnedOn = value
        End Set
    End Property
    Public Property IsTurnable() As Boolean
        Get
            Return Me._blnIsTurnable
        End Get
        Set(ByVal value As Boolean)
            Me._blnIsTurnable = value
            ' A layer that can no longer be switched is forced on, so it cannot stay hidden
            ' without a checkbox to bring it back.
            If Not value Then Me.IsTurnedOn = True
        End Set
    End Property
    Public ReadOnly Property IsVisibleInMainLegend() As Boolean
        Get
            Return Me._objMVLayer.IsLayerPartOfLegend
        End Get
    End Property
    Public ReadOnly Property MaxHeight() As Integer
        Get
            Return 0
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return Me._objMVLayer.Name
        End Get
    End Property
    Public ReadOnly Property ScaleSymbol() As Boolean
        Get
            ' Only feature layers can scale symbols; every other type reports False.
            Dim feaLayer As MVFeatureLayer = TryCast(Me._objMVLayer, MVFeatureLayer)
            If Not feaLayer Is Nothing Then
                Return feaLayer.DoScaleSymbol
            End If
            Return False
        End Get
    End Property
    Friend ReadOnly Property ScaleSymbolTypes() As Dictionary(Of ScaleSymbolTypeEnum, Integer)
        Get
            Return Me._lstScaleSymbolTypes
        End Get
    End Property
    Friend ReadOnly Property ColorInCode() As Boolean
        Get
            ' Graphics layers never report colors in code, whatever Initialize recorded.
            If Me._objMVLayer.LayerType = LayerTypeEnum.LayerTypeGraphics Then
                Return False
            End If
            Return Me._blnColorInCode
        End Get
    End Property
    Friend ReadOnly Property ReferenceScaleRatio() As Double
        Get
            Return Me._objMVLayer.ReferenceScaleRatio

        End Get
    End Property
    ''' <summary>
    ''' Taken from the first entry, which may be a heading; with no entries the element is Unknown.
    ''' </summary>
    Friend ReadOnly Property SymbolElement() As SymbolElementEnum
        Get
            If Me._lstLegendEntries.Count > 0 Then
                Return Me._lstLegendEntries.Item(0).SymbolElement
            End If
            Return SymbolElementEnum.SymbolElementUnknown
        End Get
    End Property
    Friend ReadOnly Property RendererType() As RendererTypeEnum
        Get
            Return Me._intRendererType
        End Get
    End Property
    Public ReadOnly Property Width() As Integer
        Get
            Return Me._intWidth
        End Get
    End Property
    Public ReadOnly Property entries() As List(Of MVLegendEntry)
        Get
            Return Me._lstLegendEntries
        End Get
    End Property

    ''' <summary>
    ''' Reads the ArcGIS layer before entries are laid out: collects renderer field names,
    ''' classifies the renderer, builds a background entry for graduated symbols and sets the
    ''' initial expansion. GPX and mashup layers are left untouched, and group layers only copy
    ''' their own Expanded flag.
    ''' </summary>
    Friend Sub PreInitialize()
        If Me._objMVLayer.LayerType = LayerTypeEnum.LayerTypeGPX OrElse Me._objMVLayer.LayerType = LayerTypeEnum.LayerTypeMashup Then Return
        If Me._objMVLayer.LayerType = LayerTypeEnum.LayerTypeGroup Then
            Me.IsExpanded = CType(Me._objMVLayer, MVGroupLayer).Expanded
            Return
        End If

        Dim l_objLayer As ILayer = Me._objMVLayer.Layer
        If TypeOf l_objLayer Is ILegendInfo Then
            Dim objFLayer As IFeatureLayer2 = Nothing
            If Me._objMVLayer.LayerType = LayerTypeEnum.LayerTypeFeature Then
                objFLayer = CType(l_objLayer, IFeatureLayer2)

                Dim objRend As IFeatureRenderer = CType(objFLayer, IGeoFeatureLayer).Renderer
                If TypeOf objRend Is ILookupLegendClass Then
                    Dim objLookUp As ILookupLegendClass = CType(objRend, ILookupLegendClass)
                    ' Fields are joined with commas, e.g. two lookup fields TYPE and CLASS give
                    ' "TYPE,CLASS".
                    For jj As Integer = 0 To objLookUp.FieldCount - 1

                        If jj = 0 Then
                            Me._strRendererFields = objLookUp.Field(jj)
                        Else
                            Me._strRendererFields &= "," & objLookUp.Field(jj)
                        End If
                    Next
                Else
                    ' Renderers that don't implement ILookupLegendClass are wrapped in
                    ' LookUpLegendClassArcGIS9 to read their fields, but only when the running
                    ' ArcGIS major version is 9; on other versions the field list stays empty.
                    If AOHelpers.GetArcGISVersion().Major() = 9 Then
                        Dim objLookUp As ILookupLegendClass = New LookUpLegendClassArcGIS9(objRend)

                        For jj As Integer = 0 To objLookUp.FieldCount - 1

                            If jj = 0 Then
                                Me._strRendererFields = objLookUp.Field(jj)
                            Else
                                Me._strRendererFields &= "," & objLookUp.Field(jj)

                            End If


                        Next
                    End If
                End If


                ' The three checks run in turn, so a later match overrides an earlier one; a
                ' unique value renderer counts as UniqueValue only with exactly one field,
                ' otherwise the type stays as it was (Other by default).
                If TypeOf objRend Is IClassBreaksRenderer Then
                    Me._intRendererType = RendererTypeEnum.RendererTypeClassBreak
                End If
                If TypeOf objRend Is ISimpleRenderer Then
                    Me._intRendererType = RendererTypeEnum.RendererTypeSimple
                End If
                If TypeOf objRend Is IUniqueValueRenderer Then
                    If CType(objRend, IUniqueValueRenderer).FieldCount = 1 Then
                        Me._intRendererType = RendererTypeEnum.RendererTypeUniqueValue

                    End If
                End If

                ' The background entry gets the suffix "leg-1", e.g. "L3leg-1" for layer L3, which
                ' cannot clash with list entries numbered from leg0 upward; it is kept only if the
                ' entry reports itself valid.
                If TypeOf objRend Is IProportionalSymbolRenderer Or TypeOf objRend Is IClassBreaksRenderer Or TypeOf objRend Is IChartRenderer Then
                    Dim newLegEntry As New MVLegendEntry(Me, LegendEntryTypeEnum.LegEntryTypeBackground)
                    newLegEntry.Initialize(objRend)
                    If newLegEntry.IsValid Then
                        newLegEntry.ID = Me._objMVLayer.ID & "leg" & (-1).ToString
                        Me.BackgroundLegendEntry = newLegEntry
                    End If
                End If
            End If

            ' Without shared geometry the legend starts expanded if at least one ArcGIS legend
            ' group is visible; the loop stops at the first visible group, and a layer with no
            ' groups starts collapsed. Shared-geometry layers start expanded, and layers without
            ' legend info collapsed.
            If Me._objMVLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomNothing Then
                Dim isOneVisible As Boolean = False
                Dim legInfo As ILegendInfo = CType(Me._objMVLayer.Layer, ILegendInfo)
                For jj = 0 To legInfo.LegendGroupCount - 1
                    If legInfo.LegendGroup(jj).Visible Then
                        isOneVisible = True
                        Exit For
                    Else
                        isOneVisible = False
                    End If
                Next
                Me.IsExpanded = isOneVisible
            Else
                Me.IsExpanded = True
            End If
        Else
            Me.IsExpanded = False
        End If
    End Sub

    ''' <summary>
    ''' Writes one layer's interactive legend block: an outer div, a toggle checkbox unless the
    ''' layer is not turnable or is GPX, a checkbox-driven panel with the layer name, an optional
    ''' combobox, the symbol container and the info/table buttons. Layers outside the legend write
    ''' nothing; print output and combobox groups are handed off before any markup is written.
    ''' </summary>
    Friend Sub WriteHtmlLegend(ByVal writeStream As StreamWriter, ByVal exportProject As MVProject, ByVal forPrinting As Boolean)
        If Me._objMVLayer.IsLayerPartOfLegend = False Then Return

        If forPrinting Then
            WritePrintLegend(writeStream, exportProject)
            Return
        End If

        If Me._objMVLayer.LayerType = LayerTypeEnum.LayerTypeGroup And Me._objMVLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomGroupCombobox Then
            Dim grouplayer As MVGroupLayer = Me._objMVLayer
            exportProject.SharedLayers.WriteSharedLegendForGrouplayer(writeStream, exportProject, CType(Me._objMVLayer, MVGroupLayer))
            Return
        End If

        ' Group layers with sublayers that are neither scaled-legend nor combobox groups nest the
        ' sublayer legends inside their own panel instead of drawing symbols.
        Dim useScaleLegend As Boolean = False

        If Me._objMVLayer.LayerType = LayerTypeEnum.LayerTypeGroup Then
            If CType(Me._objMVLayer, MVGroupLayer).SubLayers.Count > 0 _
                           And Not Me._objMVLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomScaledLegend _
                           And Not Me._objMVLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomGroupCombobox Then
                useScaleLegend = True
            End If

        End If

        Dim defQueryList As New List(Of ComboDefQuery)
        ' A non-empty list of definition queries means this layer is shown with an automatic
        ' combobox; it changes the checkbox ID and handler, adds the select box and passes the
        ' combo flag to the buttons.
        If exportProject.SharedLayers.IsActivated AndAlso exportProject.SharedLayers.HasAutoCombobox And Not forPrinting Then
            defQueryList = exportProject.SharedLayers.GetDefQueryForLayer(Me._objMVLayer.ID)
        End If

        Dim strID As String = String.Empty

        With writeStream
            strID = "MV" & Me._strLegID & "Legend"
            .WriteLine("<div id=""" & strID & """ class=""" & "MVlegC" & """>")
            ' The checkbox ID is "{id}Check", or "MVsharedCheck{id}" with a combobox; its icon is
            ' the first template icon when the layer is on and the second when off.
            If Me.IsTurnable And Not Me._objMVLayer.LayerType = LayerTypeEnum.LayerTypeGPX Then
                strID = Me._strLegID & "Check"
                Dim onClickCode As String = "mv_changeLayerVis(this);"
                If defQueryList.Count > 0 Then
                    strID = "MVsharedCheck" & Me._strLegID
                    onClickCode = "mv_colorMapCheck(this);"
                End If
                If Me.Handling = LegendHandlingEnum.LegHandlingAuto Then
                    onClickCode = onClickCode & " mv_showLegend('" & Me._strLegID & "');"
                End If
                .WriteLine("<div id=""" & strID & """ class=""" & "MVcheckBut" & """ data-dojo-type=""dijit/form/ToggleButton"" data-dojo-props=""checked:" & Me.IsTurnedOn.ToString.ToLower & ", onClick:function(){ " & onClickCode & " },iconClass:'" & IIf(IsTurnedOn, exportProject.LegendTemplate.LayerActivatingIcons(0), exportProject.LegendTemplate.LayerActivatingIcons(1)).ToString & " fa-lg',showLabel:false"">" & "</div>")
            Else
                .WriteLine("<div class=""" & "MVcheckBut" & """></div>")
            End If
            Dim buttonCount As Integer = 0
            Dim buttonCode As String = Me.GetButtonText(exportProject, buttonCount, defQueryList.Count > 0)
            Dim strInlineStyle As String = String.Empty
            Dim strInputStyle = String.Empty
            ' The hidden input gets class noLeg when the panel can't open or auto handling is on;
            ' with a combobox it is also marked checked.
            If Not Me.CanExpanded Or Me.Handling = LegendHandlingEnum.LegHandlingAuto Then
                strInputStyle = "class=""noLeg"""
                If defQueryList.Count > 0 Then strInputStyle &= " checked"
            End If
            If Me.IsExpanded = True Then strInputStyle &= " checked"

            strID = Me._strLegID & "Panel"
            .WriteLine("<div class=""MVLegPanel"">")
            .WriteLine("<input id=""" & strID & """ type=""checkbox"" " & strInputStyle & " name=""tabs"">")
            ' Only AsArcMap handling with an expandable legend binds the label to the input, so a
            ' click on the name toggles the panel; otherwise the label is inert. Single quotes in
            ' the name are escaped with a backslash.
            If Me.Handling = LegendHandlingEnum.LegHandlingAsArcMap And Me.CanExpanded Then
                .WriteLine("<label for=""" & strID & """>" & Me._objMVLayer.Name.Replace("'", "\'") & "</label>")
            Else
                .WriteLine("<label>" & Me._objMVLayer.Name.Replace("'", "\'") & "</label>")
            End If

            ' A switched-off layer's content gets the extra class MVLegDisabled.
            If Not Me.IsTurnedOn Then
                .WriteLine("<div class=""" & "MVLegPanel-content MVLegDisabled" & """>")
            Else
                .WriteLine("<div class=""" & "MVLegPanel-content" & """>")
            End If
            If defQueryList.Count > 0 Then
                Me.WriteComboboxForLegend(writeStream, defQueryList, exportProject)
            End If

            ' The inner "{id}Legend" div is where the script from GetJSSettings appends the SVG
            ' legend; for remote services it holds the image from SetRemoteLegend instead. Nested
            ' sublayer legends inherit this legend's Handling before they are written.
            If Me.CanExpanded Then
                If useScaleLegend Then
                    strID = Me._strLegID & "Legend"
                    .WriteLine("<div id=""" & strID & """ " & strInlineStyle & ">")
                    For Each sublay As MVLayer In CType(Me._objMVLayer, MVGroupLayer).SubLayers
                        If sublay.IsActiveAndValid And Not sublay.Legend Is Nothing Then
                            sublay.Legend.Handling = Me.Handling
                            sublay.Legend.WriteHtmlLegend(writeStream, exportProject, forPrinting)
                        End If
                    Next
                    .WriteLine("</div>")
                Else
                    strID = Me._strLegID & "Legend"
                    .WriteLine("<div id=""" & strID & """ " & strInlineStyle & ">")
                    If Not String.IsNullOrEmpty(Me._strLegendUrl) Then
                        .WriteLine("<img src=""" & Me._strLegendUrl & """ alt=""Legend"">")
                    End If

                    .WriteLine("</div>")
                End If
            End If
            .WriteLine("</div>")
            .WriteLine("</div>")
            ' The button row is written only when GetButtonText produced at least one button.
            If Not String.IsNullOrEmpty(buttonCode) Then
                .WriteLine("<div class=""" & "MVdivBut" & """>")
                .WriteLine(buttonCode)
                .WriteLine("</div>")

            End If

            .WriteLine("</div>")


        End With
    End Sub
    ''' <summary>
    ''' Writes a dijit Select with one option per definition query, valued by its LayerId; a change
    ''' calls mv_colorMapChange with the layer ID, and also mv_swapDatagraph when the template keeps
    ''' datagraphs visible and the project has datagraphs. The select is disabled while the layer is
    ''' off.
    ''' </summary>
    Friend Sub WriteComboboxForLegend(ByVal objWriteStream As StreamWriter, ByVal lstDefQueries As List(Of ComboDefQuery), ByVal objMVProject As MVProject)
        Dim strOptions As String = String.Empty

        If Not Me.IsTurnedOn Then strOptions = "disabled:true,"

        With objWriteStream
            If objMVProject.MainTemplate.DatagraphsAlwaysVisible And objMVProject.HasDatagraphs Then
                .WriteLine("<select id=""" & "MVsharedSel" & Me._objMVLayer.ID & """ class=""" & "MVselect MVselLabel" & """ style=""margin-bottom:8px;"" data-dojo-type=""dijit/form/Select"" data-dojo-props=""" & strOptions & " onChange:function(){ mv_colorMapChange(this.value,'" & Me._objMVLayer.ID & "'); mv_swapDatagraph(this.value);}"" >")
            Else
                .WriteLine("<select id=""" & "MVsharedSel" & Me._objMVLayer.ID & """ class=""" & "MVselect MVselLabel" & """ style=""margin-bottom:8px;"" data-dojo-type=""dijit/form/Select"" data-dojo-props=""" & strOptions & " onChange:function(){ mv_colorMapChange(this.value,'" & Me._objMVLayer.ID & "'); }"" >")

            End If
            For Each refDef As ComboDefQuery In lstDefQueries
                .WriteLine("<option value=""" & refDef.LayerId & """>" & refDef.Name & "</option>")
            Next
            .WriteLine("</select>")

        End With

    End Sub
    ''' <summary>
    ''' Print version of the legend: no checkboxes, panels or buttons, only the name and symbol
    ''' container inside a "{id}LegDiv" wrapper, and only when the legend can expand. Group layers
    ''' recurse into their sublayers with forPrinting True, so nested legends take this path too.
    ''' </summary>
    Private Sub WritePrintLegend(ByVal writeStream As StreamWriter, ByVal exportProject As MVProject)
        If Me.CanExpanded Then
            Dim isGroupLayer As Boolean = False
            Dim leftMargin As Integer = 0
            Dim printGrouplayerName As Boolean = False
            ' A group counts as a group here when it has sublayers and isn't a scaled legend; a
            ' combobox group without header is printed like a single layer.
            If Me._objMVLayer.LayerType = LayerTypeEnum.LayerTypeGroup Then
                If CType(Me._objMVLayer, MVGroupLayer).SubLayers.Count > 0 Then
                    If Not Me._objMVLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomScaledLegend Then
                        isGroupLayer = True
                    End If

                    If Me._objMVLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomGroupCombobox Then
                        Dim grplayer As MVGroupLayer = Me._objMVLayer
                        If Not grplayer.WithHeader Then
                            isGroupLayer = False
                        End If
                    End If
                End If
            End If

            Dim strID As String = String.Empty

            strID = "MV" & Me._strLegID & "Legend"
            writeStream.WriteLine("<div id=""" & Me._strLegID & "LegDiv"">")
            If isGroupLayer Then

                ' The group name div is written in both branches; the hidden variant keeps it in
                ' the markup without showing it.
                If printGrouplayerName Then
                    writeStream.WriteLine("<div style=""margin:10px 0 10px 0;"">" & Me._objMVLayer.Name.Replace("'", "\'") & "</div>")
                Else
                    writeStream.WriteLine("<div style=""display:none;margin:10px 0 10px 0;"">" & Me._objMVLayer.Name.Replace("'", "\'") & "</div>")
                End If


                ' Combobox groups get an empty "MVlegend{id}" container here, and no sublayers are
                ' written into it.
                If Me._objMVLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomGroupCombobox Then
                    strID = "MVlegend" & Me._strLegID
                    writeStream.WriteLine("<div id=""" & strID & """ style=""margin-left:" & leftMargin & "px;"">")

                Else
                    strID = Me._strLegID & "Legend"
                    writeStream.WriteLine("<div id=""" & strID & """ style=""margin-left:" & leftMargin & "px;"">")
                    For Each sublay As MVLayer In CType(Me._objMVLayer, MVGroupLayer).SubLayers
                        If sublay.IsActiveAndValid And Not sublay.Legend Is Nothing Then
                            sublay.Legend.Handling = Me.Handling
                            sublay.Legend.WriteHtmlLegend(writeStream, exportProject, True)
                        End If
                    Next
                End If
                writeStream.WriteLine("</div>")
            Else
                strID = Me._strLegID & "Legend"
                ' Single layers print their name above the container; a headerless combobox group
                ' prints no name and uses the "MVlegend{id}" ID.
                If Me._objMVLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomGroupCombobox Then
                    strID = "MVlegend" & Me._strLegID
                Else
                    writeStream.WriteLine("<div style=""margin:10px 0 10px 0;"">" & Me._objMVLayer.Name.Replace("'", "\'") & "</div>")
                End If

                writeStream.WriteLine("<div id=""" & strID & """>")
                If Not String.IsNullOrEmpty(Me._strLegendUrl) Then
                    writeStream.WriteLine("<img src=""" & Me._strLegendUrl & """ alt=""Legend"">")
                End If

                writeStream.WriteLine("</div>")
            End If
            writeStream.WriteLine("</div>")
        End If
    End Sub
    ''' <summary>
    ''' Builds the HTML for the info button (when the layer has a description) and the table button
    ''' (when Initialize set the table flag), adding one to intButtonCount per button. With
    ''' blnUseAutoCombo, mv_layerInfo gets an extra true and mv_showTable gets null, null, true.
    ''' Returns an empty string when neither button applies.
    ''' </summary>
    Private Function GetButtonText(ByVal objExportProject As MVProject, ByRef intButtonCount As Integer, ByVal blnUseAutoCombo As Boolean) As String
        Dim sbButtons As New StringBuilder
        Dim sbButtonText As New StringBuilder

        ''''' Meta '''''
        Dim strOnClick As String = String.Empty
        If Not String.IsNullOrEmpty(Me._objMVLayer.Description) Then
            If blnUseAutoCombo Then
                strOnClick = "onClick=""mv_layerInfo(this,'" & Me._strLegID & "',true);"""

            Else
                strOnClick = "onClick=""mv_layerInfo(this,'" & Me._strLegID & "');"""

            End If
            sbButtons.AppendLine("<button class=""" & "MVlegendButton" & """ type=""button""" & strOnClick & "><span class=""faMV""><i class=""fa fa-info""></i></span></button>")
            intButtonCount += 1

        End If

        ''''' Table '''''
        If Me._blnLayerTable Then

            If blnUseAutoCombo Then
                strOnClick = "onClick=""mv_showTable('" & Me._strLegID & "',null,null,true);"""
            Else
                strOnClick = "onClick=""mv_showTable('" & Me._strLegID & "');"""
            End If
            sbButtons.AppendLine("<button class=""" & "MVlegendButton" & """ type=""button""" & strOnClick & "><span class=""faMV""><i class=""fa fa-th""></i></span></button>")
            intButtonCount += 1

        End If
        Return sbButtons.ToString
    End Function
    ''' <summary>
    ''' Returns an SVG group with ID "leg{id}" holding the drawings of every entry in list order, or
    ''' an empty group when the legend can't expand; layers outside the legend give Nothing. Only
    ''' the first color ramp entry is drawn with the True flag, later ramps with False.
    ''' </summary>
    Friend Function GetSVGCode() As XElement
        If Not Me._objMVLayer.IsLayerPartOfLegend Then Return Nothing
        Dim children As New List(Of XElement)
        Dim strID As String

        If Me.CanExpanded Then
            Dim colorRampAdded As Boolean = False
            For Each legEntry In Me._lstLegendEntries
                If Not colorRampAdded And (legEntry.EntryType = LegendEntryTypeEnum.LegEntryTypeColorRamp) Then
                    children.AddRange(legEntry.GetSVGCode(True))
                    colorRampAdded = True
                Else
                    children.AddRange(legEntry.GetSVGCode(False))
                End If
            Next
        End If

        strID = "leg" & Me._strLegID

        Return <g xmlns="http://www.w3.org/2000/svg" id=<%= strID %>>
                   <%= From ele In children
                       Select ele %>
               </g>.CleanUpNS
    End Function
    ''' <summary>
    ''' Produces the script lines that load "embfiles/legend{id}.svg" and append it to the
    ''' "{id}Legend" div written by WriteHtmlLegend. Non-expandable legends, WMS and WMTS layers,
    ''' and layers with shared geometry other than none or unique features get an empty string.
    ''' </summary>
    Friend Function GetJSSettings() As String
        If Not Me.CanExpanded Then
            Return String.Empty
        End If

        If Me._objMVLayer.LayerType = LayerTypeEnum.LayerTypeWMS Or Me._objMVLayer.LayerType = LayerTypeEnum.LayerTypeWMTS Then Return String.Empty
        If Not Me._objMVLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomNothing And Not Me._objMVLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomUniqueFeatures Then Return String.Empty
        Dim strDisabled As String = String.Empty
        Dim objMVFeatureLayer As MVFeatureLayer = TryCast(Me._objMVLayer, MVFeatureLayer)
        If Not objMVFeatureLayer Is Nothing Then
            ' When the layer takes its rendering from a database, both lines are prefixed with
            ' "//", so they stay in the output as JavaScript comments and do nothing.
            If objMVFeatureLayer.DatabaseAccess <> DatabaseAccessEnum.DBAccessNone And objMVFeatureLayer.DatabaseAccessUseLegendRendering Then
                strDisabled = "//"
            End If
        End If
        Dim sbJsSettings As New StringBuilder
        Dim strSettings As String = String.Empty
        Dim strDefId As String = "MVlegend" & Me._strLegID & "Doc"
        Dim strChange As String = String.Empty
        ' Image scale symbols or patterns need the embedding loader; everything else goes through
        ' mv_imgSVGNode. The size is Width by Height plus one, e.g. Width 120 and Height 50 give
        ' "120px" and "51px".
        If Me.ScaleSymbolTypes.Keys.Contains(ScaleSymbolTypeEnum.ScaleSymbolImage) Or Me._blnHasPattern Then
            strChange = "  " & strDisabled & "leg = mv_embedSVGNode(dojo.doc,""" & strDefId & """,""" & Me.Width.ToString & "px"",""" & (Me.Height + 1).ToString & "px"",""embfiles/legend" & Me._strLegID & ".svg"");"
        Else
            strChange = "  " & strDisabled & "leg = mv_imgSVGNode(dojo.doc,""" & strDefId & """,""" & Me.Width.ToString & "px"",""" & (Me.Height + 1).ToString & "px"",""embfiles/legend" & Me._strLegID & ".svg"");"

        End If
        sbJsSettings.AppendLine(strChange)
        strDefId = Me._strLegID & "Legend"
        sbJsSettings.AppendLine("  " & strDisabled & "dojo.byId(""" & strDefId & """).appendChild(leg);")
        Return sbJsSettings.ToString
    End Function
    '''''''''''''''''   Legend Entries   '''''''''''''''''''
    Friend Sub CreateHeading(ByVal legendGroup As ILegendGroup)
        If String.IsNullOrEmpty(legendGroup.Heading) Then
            Return
        End If

        Dim legEntry As New MVLegendEntry(Me, LegendEntryTypeEnum.LegEntryTypeHeading)
        legEntry.ID = Me._strLegID & "leg" & Me._lstLegendEntries.Count.ToString
        legEntry.Heading = legendGroup.Heading
        Me._lstLegendEntries.Add(legEntry)
    End Sub
    ''' <summary>
    ''' Adds a box entry for one legend class and raises the layer-wide pattern, gradient and marker
    ''' flags used by GetDefSymbols and GetJSSettings. Initialize reads entries by position, so per
    ''' group the heading must come first and then one entry per class in ArcGIS order.
    ''' </summary>
    Friend Sub CreateLegendEntry(ByVal legendClass As ILegendClass)
        Dim legEntry As New MVLegendEntry(Me, LegendEntryTypeEnum.LegEntryTypeBox)
        legEntry.ID = Me._strLegID & "leg" & Me._lstLegendEntries.Count.ToString
        legEntry.Initialize(legendClass)
        Me._lstLegendEntries.Add(legEntry)
        If legEntry.HasPatterns Then
            Me._blnHasPattern = True
        End If
        If legEntry.HasGradients Then
            Me._blnHasGradient = True
        End If
        If legEntry.HasMarkers Then
            Me._blnHasMarker = True
        End If
    End Sub
    ''' <summary>
    ''' Builds a box entry with a transparent fill and outline for polygon geometry; any other
    ''' geometry gives Nothing. The entry is not added to the list, yet its ID comes from the
    ''' current count, so it equals the ID the next added entry would get.
    ''' </summary>
    Friend Function GetEmptyLegendEntry(ByVal shapeType As esriGeometryType) As MVLegendEntry
        Dim legEntry As MVLegendEntry = Nothing
        Select Case shapeType

            Case esriGeometryType.esriGeometryPolygon
                legEntry = New MVLegendEntry(Me, LegendEntryTypeEnum.LegEntryTypeBox)
                legEntry.ID = Me._strLegID & "leg" & Me._lstLegendEntries.Count.ToString
                Dim noColor As IColor = New RgbColorClass
                noColor.NullColor = True
                Dim objFillSym As ISimpleFillSymbol = New SimpleFillSymbolClass
                objFillSym.Color = noColor
                objFillSym.Outline.Color = noColor
                legEntry.Initialize(CType(objFillSym, ISymbol))
        End Select
        Return legEntry
    End Function
    ''' <summary>
    ''' Builds the symbol list that WriteSymbolsAsJson writes: an optional header item from the
    ''' first heading entry, then a default symbol item, then one item per renderer value or class
    ''' that has a matching legend entry. A layer that isn't a geo feature layer gives an empty
    ''' list, and renderers other than simple, unique value and class breaks give at most the
    ''' header.
    ''' </summary>
    Friend Function GetColorList() As List(Of SymbolValue)
        Dim lstSymbolValues As New List(Of SymbolValue)
        Dim objFeatLayer As IGeoFeatureLayer = TryCast(Me._objMVLayer.Layer, IGeoFeatureLayer)
        If objFeatLayer Is Nothing Then
            Return lstSymbolValues
        End If

        Dim headingEntry As MVLegendEntry = Me._lstLegendEntries.Find(Function(l) l.EntryType = LegendEntryTypeEnum.LegEntryTypeHeading)
        If Not headingEntry Is Nothing Then
            Dim objColorValue As New SymbolValue
            objColorValue.Reset()
            objColorValue.Type = "header"
            objColorValue.Shape = "text"
            objColorValue.Fill = "black"
            objColorValue.Value = headingEntry.Heading
            lstSymbolValues.Add(objColorValue)
        End If

        Dim objRend As IFeatureRenderer = objFeatLayer.Renderer
        ' A simple renderer gives a single defSymbol item with an empty value, or nothing beyond
        ' the header when its symbol matches no entry.
        Dim objSymRend As ISimpleRenderer = TryCast(objRend, ISimpleRenderer)
        If Not objSymRend Is Nothing Then
            Dim objSym As ISymbol = objSymRend.Symbol
            Dim foundLegEntry As MVLegendEntry = Nothing
            Dim objColorValue As New SymbolValue
            objColorValue.Reset()
            foundLegEntry = SearchLegendEntry(objSym, False)
            If Not foundLegEntry Is Nothing Then
                objColorValue.Reset()
                objColorValue.Type = "defSymbol"
                FillSymbolValue(objColorValue, foundLegEntry)
                objColorValue.Value = String.Empty
                lstSymbolValues.Add(objColorValue)
            End If

            Return lstSymbolValues
        End If

        Dim objUniqueRend As IUniqueValueRenderer = TryCast(objRend, IUniqueValueRenderer)
        If Not objUniqueRend Is Nothing Then
            Dim foundLegEntry As MVLegendEntry = Nothing
            Dim objColorValue As New SymbolValue
            objColorValue.Reset()
            objColorValue.Type = "defSymbol"
            ' The default item is always added: labeled with the default symbol's entry when one
            ' is found, and "none" when the renderer has no default symbol. With no entry found,
            ' FillSymbolValue gives it the first entry's shape but no fill or stroke.
            If objUniqueRend.UseDefaultSymbol Then
                foundLegEntry = SearchLegendEntry(objUniqueRend.DefaultSymbol, False)
                If Not foundLegEntry Is Nothing Then
                    objColorValue.Value = foundLegEntry.Label

                End If
            Else
                objColorValue.Value = "none"
            End If
            FillSymbolValue(objColorValue, foundLegEntry)
            lstSymbolValues.Add(objColorValue)
            For ii As Integer = 0 To objUniqueRend.ValueCount - 1
                Dim strValue As String = objUniqueRend.Value(ii)
                Dim strRefValue As String = String.Empty
                ' A value may point to another value through ReferenceValue, whose symbol is then
                ' used; if that lookup throws or gives nothing, the value's own symbol is taken.
                ' Values whose symbol matches no entry are left out of the list.
                Try
                    strRefValue = objUniqueRend.ReferenceValue(strValue)
                Catch ex As Exception
                End Try

                Dim objSym As ISymbol = Nothing
                If String.IsNullOrEmpty(strRefValue) Then
                    objSym = objUniqueRend.Symbol(strValue)
                Else
                    objSym = objUniqueRend.Symbol(strRefValue)
                End If
                foundLegEntry = SearchLegendEntry(objSym, False)
                If Not foundLegEntry Is Nothing Then
                    objColorValue.Reset()
                    objColorValue.Type = "symbol"
                    FillSymbolValue(objColorValue, foundLegEntry)
                    objColorValue.Value = strValue
                    lstSymbolValues.Add(objColorValue)
                End If
            Next
            Return lstSymbolValues

        End If

        Dim objGradRend As IClassBreaksRenderer = TryCast(objRend, IClassBreaksRenderer)
        If Not objGradRend Is Nothing Then
            Dim foundLegEntry As MVLegendEntry = Nothing
            Dim objColorValue As New SymbolValue
            objColorValue.Reset()
            objColorValue.Type = "defSymbol"

            ' For class breaks the default item stands for the exclusion symbol, when one has been
            ' set.
            If Not Me.ExclusionSymbol Is Nothing Then
                foundLegEntry = SearchLegendEntry(Me.ExclusionSymbol, False)
                If Not foundLegEntry Is Nothing Then
                    objColorValue.Value = foundLegEntry.Label
                End If

            End If
            FillSymbolValue(objColorValue, foundLegEntry)
            lstSymbolValues.Add(objColorValue)

            ' Break values are formatted with the renderer's number format and parsed back, so min
            ' and max carry the rounded figures.
            Dim objByVal As IClassBreaksUIProperties = objRend
            Dim objNumFormat As INumberFormat = objByVal.NumberFormat
            Dim breakIndex As Integer = 0
            For ii As Integer = 0 To objGradRend.BreakCount - 1
                breakIndex = ii
                ' With descending classes the symbol comes from the mirrored index, e.g. with 3
                ' breaks ii = 0 reads symbol 2, while min and max below still come from break ii.
                If objGradRend.SortClassesAscending = False Then
                    breakIndex = objGradRend.BreakCount - 1 - ii
                End If

                foundLegEntry = SearchLegendEntry(objGradRend.Symbol(breakIndex), False)
                If Not foundLegEntry Is Nothing Then
                    objColorValue = Nothing
                    objColorValue.Reset()
                    objColorValue.Type = "symbol"
                    objColorValue.Value = foundLegEntry.Label
                    FillSymbolValue(objColorValue, foundLegEntry)
                    Dim strBreak As String = String.Empty
                    ' The first class starts at the low break; if rounding pushed it above the raw
                    ' value, the raw value is used, e.g. 0.456 with one decimal becomes 0.5, which
                    ' exceeds 0.456, so 0.456 is kept. Later classes start at the previous break.
                    If ii = 0 Then
                        strBreak = objNumFormat.ValueToString(objByVal.LowBreak(ii))
                        objColorValue.FromValue = objNumFormat.StringToValue(strBreak)
                        If objColorValue.FromValue > objByVal.LowBreak(ii) And ii = 0 Then
                            objColorValue.FromValue = objByVal.LowBreak(ii)
                        End If
                    Else
                        strBreak = objNumFormat.ValueToString(objGradRend.Break(ii - 1))
                        objColorValue.FromValue = objNumFormat.StringToValue(strBreak)
                        If objColorValue.FromValue > objGradRend.Break(ii - 1) And ii = 0 Then
                            objColorValue.FromValue = objGradRend.Break(ii - 1)
                        End If
                    End If
                    ' Each class ends at its own break; for the last class a value rounded below
                    ' the raw break is replaced by the raw break, so the largest data value stays
                    ' inside the range.
                    strBreak = objNumFormat.ValueToString(objGradRend.Break(ii))
                    objColorValue.ToValue = objNumFormat.StringToValue(strBreak)
                    If objColorValue.ToValue < objGradRend.Break(ii) And ii = objGradRend.BreakCount - 1 Then
                        objColorValue.ToValue = objGradRend.Break(ii)
                    End If

                    lstSymbolValues.Add(objColorValue)
                End If

            Next
            Return lstSymbolValues

        End If


        Return lstSymbolValues

    End Function
    ''' <summary>
    ''' Lays out the entries created earlier and gathers settings from the layer. A scaled-legend
    ''' group whose sublayers are all feature layers with tables gets the table button, and because
    ''' All is True for an empty sequence, a group without sublayers gets it too; other groups only
    ''' reset the table flag. Other layers reset their derived state, set ColorInCode, choose
    ''' graphic shape and reference entry, then compute positions, width and height.
    ''' </summary>
    Friend Sub Initialize(ByVal exportProject As MVProject, ByVal legendID As String)
        Me._blnLayerTable = False
        If Me._objMVLayer.LayerType = LayerTypeEnum.LayerTypeGroup Then
            If Me._objMVLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomScaledLegend Then
                Dim allHaveTable As Boolean = CType(Me._objMVLayer, MVGroupLayer).SubLayers.All(Function(l)
                                                                                                     Dim subFeatLayer As MVFeatureLayer = TryCast(l, MVFeatureLayer)
                                                                                                     If subFeatLayer IsNot Nothing AndAlso subFeatLayer.HasTable Then
                                                                                                         Return True
                                                                                                     End If
                                                                                                     Return False
                                                                                                 End Function)
                If allHaveTable Then
                    Me._blnLayerTable = True
                    Return
                End If
            End If
        Else
            Me.HighlightColor = exportProject.MainTemplate.HighlightColor
            Me._blnColorInCode = False
            Me._intGraphicShape = GraphicShapeEnum.GraphicShapeUnknown
            Me._objGraphicReferenceEntry = Nothing
            Me._intLegBoxWidthMax = 0
            Me._intLabelXOffset = 0

            ' Any feature that recolors or highlights features in the browser (table, query,
            ' shared geometry, identify, highlighting zoom, gazetteer, parcel search or a
            ' highlighting datagraph) turns ColorInCode on.
            If Me._objMVLayer.LayerType = LayerTypeEnum.LayerTypeFeature Then
                Dim featLayer As MVFeatureLayer = CType(Me._objMVLayer, MVFeatureLayer)
                If featLayer.HasTable Then
                    Me._blnLayerTable = True
                    Me._blnColorInCode = True
                End If
                If featLayer.HasQuery Then
                    Me._blnColorInCode = True
                End If
                If featLayer.SharedGeometryType <> SharedGeometryEnum.SharedGeomNothing Then
                    Me._blnColorInCode = True
                End If
                If featLayer.HasIdentify Then
                    Me._blnColorInCode = True
                End If
                If featLayer.DoZoomToObject And (featLayer.ZoomToType = ZoomToTypeEnum.ZoomToTypeHighlight Or featLayer.ZoomToType = ZoomToTypeEnum.ZoomToTypeZoomAndHighlight) Then
                    Me._blnColorInCode = True
                End If
                If featLayer.UseGazetteer Or featLayer.UseParcelSearch Then
                    Me._blnColorInCode = True
                End If
                If featLayer.Datagraphs.Count > 0 Then
                    For ii As Integer = 0 To featLayer.Datagraphs.Count - 1
                        If featLayer.Datagraphs(ii).IsActivated And featLayer.Datagraphs(ii).DoLayerHilight Then
                            Me._blnColorInCode = True
                            Exit For
                        End If
                    Next
                End If
            End If

            If Me._objMVLayer.LayerType <> LayerTypeEnum.LayerTypeGPX Then
                Dim maxWidth As Integer = 0
                Dim entryWidth As Integer = 0
                Dim l_objLayer As ILayer = Me._objMVLayer.Layer
                Dim maxHeight As Integer = 0
                ' Layout runs only for layers with ArcGIS legend info and at least one entry;
                ' otherwise width and height become 0 below, except for WMS and WMTS, which keep
                ' theirs.
                If TypeOf l_objLayer Is ILegendInfo And Me._lstLegendEntries.Count > 0 Then
                    Dim yPos As Integer = 0
                    Dim entryIndex As Integer = 0
                    Dim needsPointerEvent As Boolean = False
                    Dim chartPointerEventOff As Boolean = False
                    If Me._objMVLayer.LayerType = LayerTypeEnum.LayerTypeFeature Then
                        Dim mvFeatLayer As MVFeatureLayer = CType(Me._objMVLayer, MVFeatureLayer)
                        Dim objFLayer As IFeatureLayer2 = CType(l_objLayer, IFeatureLayer2)
                        Dim objRend As IFeatureRenderer = CType(objFLayer, IGeoFeatureLayer).Renderer
                        ' Maptips, identify and attribute hyperlinks need the entries' shapes to
                        ' react to the pointer; the flag is handed to every entry in the loop
                        ' below.
                        If mvFeatLayer.HasMaptips Then
                            needsPointerEvent = True
                        End If
                        If mvFeatLayer.HasIdentify Then
                            needsPointerEvent = True
                        End If
                        If mvFeatLayer.UseArcMapAttributeHyperlink Then
                            needsPointerEvent = True
                        End If
                        chartPointerEventOff = CheckChartPointEvent(objFLayer)
                        ' Proportional renderers use the first box entry as reference; unknown
                        ' value units give the plain proportional shape, otherwise the value
                        ' representation picks distance, width, area or radius. Chart renderers
                        ' use the first chart entry as reference, and a valid background entry
                        ' turns ColorInCode on.
                        If TypeOf objRend Is IProportionalSymbolRenderer Or TypeOf objRend Is IClassBreaksRenderer Or TypeOf objRend Is IChartRenderer Then
                            If TypeOf objRend Is IProportionalSymbolRenderer Then
                                Dim propRend As IProportionalSymbolRenderer = CType(objRend, IProportionalSymbolRenderer)
                                Me._objGraphicReferenceEntry = GetPropReferenceEntry()
                                If propRend.ValueUnit = esriUnits.esriUnknownUnits Then
                                    Me._intGraphicShape = GraphicShapeEnum.GraphicShapePropSymbol
                                Else
                                    Select Case propRend.ValueRepresentation
                                        Case esriValueRepresentations.esriValueRepDistance
                                            Me._intGraphicShape = GraphicShapeEnum.GraphicShapePropDistanceSymbol
                                        Case esriValueRepresentations.esriValueRepWidth
                                            Me._intGraphicShape = GraphicShapeEnum.GraphicShapePropWidthSymbol
                                        Case esriValueRepresentations.esriValueRepArea
                                            Me._intGraphicShape = GraphicShapeEnum.GraphicShapePropAreaSymbol
                                        Case esriValueRepresentations.esriValueRepRadius
                                            Me._intGraphicShape = GraphicShapeEnum.GraphicShapePropRadiusSymbol
                                    End Select
                                End If
                            ElseIf TypeOf objRend Is IChartRenderer Then
                                Me._objGraphicReferenceEntry = GetChartReferenceEntry()
                                Me._intGraphicShape = GraphicShapeEnum.GraphicShapeChartSymbol
                                If Me.BackgroundLegendEntry IsNot Nothing AndAlso Me.BackgroundLegendEntry.IsValid Then
                                    Me._blnColorInCode = True
                                End If
                            End If
                        End If
                    End If

                    Dim maxMarkerSize As Double = 0
                    Dim legInfo As ILegendInfo = CType(Me._objMVLayer.Layer, ILegendInfo)
                    ' Walks ArcGIS legend groups in order and advances entryIndex in step with the
                    ' list, one for a non-empty heading and one per class; this only lines up if
                    ' CreateHeading and CreateLegendEntry were called in the same order.
                    For jj As Integer = 0 To legInfo.LegendGroupCount - 1
                        Dim legGroup As ILegendGroup = legInfo.LegendGroup(jj)
                        If Not String.IsNullOrEmpty(legGroup.Heading) Then
                            Dim headingEntry As MVLegendEntry = Me._lstLegendEntries(entryIndex)
                            headingEntry.Left = 2
                            headingEntry.Top = yPos
                            If Me.IsVisibleInMainLegend Then
                                entryWidth = StringHelpers.GetTextLength(legGroup.Heading, exportProject.MainTemplate.FontNormal) + 2
                                maxWidth = Math.Max(entryWidth, maxWidth)
                            End If
                            ' A literal \n in the heading counts as a line break, and the text is
                            ' split at carriage returns. Split yields at least one part, so the
                            ' 0.3 gap applies to every heading: each line takes the box height
                            ' plus 0.3, plus 4 once, e.g. two lines with a 12-pixel box advance
                            ' yPos by CInt(12.3 * 2 + 4) = 29.
                            Dim lineCount As Integer = legGroup.Heading.Replace("\n", vbCrLf).Split(New Char() {ControlChars.Cr}).Count
                            Dim lineGap As Single = 0
                            If lineCount > 0 Then
                                lineGap = 0.3F
                            End If
                            yPos += CInt((Me._objLegBoxSize.Height + lineGap) * lineCount + 4D)
                            entryIndex += 1
                        End If
                        ' Box widths start at the default 24 and grow to the widest entry of this
                        ' group; labels are measured in the template's normal font, and only for
                        ' legends shown in the main legend.
                        Dim boxWidthMax As Integer = CInt(Me._objLegBoxSize.Width)
                        Dim labelWidthMax As Integer = 0
                        For kk As Integer = 0 To legGroup.ClassCount - 1
                            Dim legEntry As MVLegendEntry = Me._lstLegendEntries(entryIndex)
                            legEntry.SetChartPointerEventOff(chartPointerEventOff)
                            legEntry.SetNeedsPointerEvent(needsPointerEvent)
                            If kk < legGroup.ClassCount Then
                                boxWidthMax = Math.Max(legEntry.Width, boxWidthMax)
                                If Me.IsVisibleInMainLegend Then
                                    labelWidthMax = Math.Max(StringHelpers.GetTextLength(legEntry.Label, exportProject.MainTemplate.FontNormal), labelWidthMax)
                                End If
                                legEntry.Left = 2
                                legEntry.Top = yPos
                                ' Each row is at least the default box height; a taller entry
                                ' takes its height plus 2, and 4 pixels separate rows, e.g. an
                                ' entry 20 high moves yPos by 22 + 4 = 26. maxHeight follows yPos,
                                ' so the legend height is where the last row ends.
                                Dim boxHeight As Integer = CInt(Me._objLegBoxSize.Height)
                                If legEntry.Height > Me._objLegBoxSize.Height Then
                                    boxHeight = ConvertHelpers.ConvertToInteger(legEntry.Height + 2)
                                End If
                                yPos += boxHeight + 4
                                maxHeight = yPos
                                If Me._objMVLayer.LayerType = LayerTypeEnum.LayerTypeFeature Then
                                    Dim entryLayer As MVFeatureLayer = CType(Me._objMVLayer, MVFeatureLayer)
                                    legEntry.CharacterAsPicture = entryLayer.DoCharacterToPicture
                                    ' For gazetteer layers the address marker is sized from the
                                    ' largest symbol: three times its size when symbols scale,
                                    ' else twice, times the window-to-map ratio and the reference
                                    ' scale ratio, e.g. size 10, ratio 1.5, reference ratio 1 with
                                    ' scaling gives 45.
                                    If entryLayer.UseGazetteer Then
                                        If entryLayer.DoScaleSymbol Then
                                            maxMarkerSize = Math.Max(legEntry.SymbolSize * 3D * exportProject.GetWindowToMapSizeRatio() * Me.ReferenceScaleRatio, maxMarkerSize)
                                        Else
                                            maxMarkerSize = Math.Max(legEntry.SymbolSize * 2D * exportProject.GetWindowToMapSizeRatio() * Me.ReferenceScaleRatio, maxMarkerSize)
                                        End If
                                    End If
                                End If
                                Me.AddScaleSymbolType(legEntry.ScaleSymbolType)
                            End If
                            entryIndex += 1
                        Next
                        ' Group width is 2 of margin, the widest box, 10 of gap and the widest
                        ' label, e.g. 2 + 24 + 10 + 60 = 96; the legend width is the largest over
                        ' all groups and headings.
                        If Me.IsVisibleInMainLegend Then
                            entryWidth = 2 + boxWidthMax + 10 + labelWidthMax
                            maxWidth = Math.Max(maxWidth, entryWidth)
                        End If
                        Me._intLegBoxWidthMax = Math.Max(boxWidthMax, Me._intLegBoxWidthMax)
                        ' LabelXOffset is overwritten per group, so the last group's value is
                        ' kept, while the box width maximum spans all groups.
                        Me._intLabelXOffset = 2 + boxWidthMax + 10
                    Next
                    ' A marker size found here is pushed to the project as the address marker
                    ' radius, and a layer with scaled symbols also turns marker scaling on for the
                    ' project.
                    If maxMarkerSize > 0 Then
                        exportProject.AddressMarkerRadius = maxMarkerSize
                        If CType(Me._objMVLayer, MVFeatureLayer).DoScaleSymbol Then
                            exportProject.DoAddressMarkerScale = True
                        End If
                    End If
                End If
                If Not Me._objMVLayer.LayerType = LayerTypeEnum.LayerTypeWMS And Not Me._objMVLayer.LayerType = LayerTypeEnum.LayerTypeWMTS Then
                    Me._intWidth = maxWidth
                    Me._intHeight = maxHeight
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Copies shape, size, image source and colors of a legend entry into a symbol item for the
    ''' JSON output. Circle markers carry a radius and the other listed markers a width and height;
    ''' text markers are written as images. Without an entry the item borrows the shape of the first
    ''' box or color ramp entry but gets no fill, no stroke and a stroke width of 0, or the shape
    ''' "none" when no such entry exists.
    ''' </summary>
    Private Sub FillSymbolValue(ByRef objSymbolValue As SymbolValue, ByVal objLegendEntry As MVLegendEntry)
        If Not objLegendEntry Is Nothing Then
            Select Case objLegendEntry.ShapeType
                Case ShapeTypeEnum.ShapeTypeCircleMarker,
                    ShapeTypeEnum.ShapeTypeDiamondMarker,
                    ShapeTypeEnum.ShapeTypeImageMarker,
                    ShapeTypeEnum.ShapeTypeRectMarker,
                    ShapeTypeEnum.ShapeTypeTextMarker

                    If objLegendEntry.ShapeType = ShapeTypeEnum.ShapeTypeCircleMarker Then
                        objSymbolValue.Radius = objLegendEntry.MarkerRadius
                    Else
                        objSymbolValue.Width = objLegendEntry.Width
                        objSymbolValue.Height = objLegendEntry.Height

                    End If
                    ' Image and text markers get a Source here. The leading "../" is removed so the path is
                    ' relative to the JSON file's location.
                    If objLegendEntry.ShapeType = ShapeTypeEnum.ShapeTypeImageMarker Or objLegendEntry.ShapeType = ShapeTypeEnum.ShapeTypeTextMarker Then
                        objSymbolValue.Source = objLegendEntry.ImageUri.Replace("../", String.Empty)
                    End If

            End Select

            ' Use markers become circles here but received no radius above, since only true circle
            ' markers set one.
            Select Case objLegendEntry.ShapeType
                Case ShapeTypeEnum.ShapeTypeCircleMarker

                    objSymbolValue.Shape = "circle"
                Case ShapeTypeEnum.ShapeTypeDiamondMarker
                    objSymbolValue.Shape = "diamond"

                Case ShapeTypeEnum.ShapeTypeImageMarker
                    objSymbolValue.Shape = "img"

                Case ShapeTypeEnum.ShapeTypeRectMarker
                    objSymbolValue.Shape = "rect"

                Case ShapeTypeEnum.ShapeTypeTextMarker
                    objSymbolValue.Shape = "img"

                Case ShapeTypeEnum.ShapeTypeUseMarker
                    objSymbolValue.Shape = "circle"

                Case ShapeTypeEnum.ShapeTypeMultiLine,
                    ShapeTypeEnum.ShapeTypeSingleLine
                    objSymbolValue.Shape = "stroke"
                Case ShapeTypeEnum.ShapeTypePolygon
                    objSymbolValue.Shape = "path"
                Case Else
            End Select

            objSymbolValue.Fill = objLegendEntry.FillColor
            objSymbolValue.Stroke = objLegendEntry.StrokeColor
            objSymbolValue.StrokeWidth = objLegendEntry.StrokeWidth
        Else
            Dim firstLegEntry = Me._lstLegendEntries.Find(Function(l) l.EntryType = LegendEntryTypeEnum.LegEntryTypeBox Or l.EntryType = LegendEntryTypeEnum.LegEntryTypeColorRamp)
            If Not firstLegEntry Is Nothing Then
                Select Case firstLegEntry.ShapeType

                    Case ShapeTypeEnum.ShapeTypeCircleMarker
                        objSymbolValue.Shape = "circle"
                    Case ShapeTypeEnum.ShapeTypeDiamondMarker
                        objSymbolValue.Shape = "diamond"

                    Case ShapeTypeEnum.ShapeTypeImageMarker
                        objSymbolValue.Shape = "img"

                    Case ShapeTypeEnum.ShapeTypeRectMarker
                        objSymbolValue.Shape = "rect"

                    Case ShapeTypeEnum.ShapeTypeTextMarker
                        objSymbolValue.Shape = "img"

                    Case ShapeTypeEnum.ShapeTypeUseMarker
                        objSymbolValue.Shape = "circle"

                    Case ShapeTypeEnum.ShapeTypeMultiLine,
                        ShapeTypeEnum.ShapeTypeSingleLine
                        objSymbolValue.Shape = "stroke"
                    Case ShapeTypeEnum.ShapeTypePolygon
                        objSymbolValue.Shape = "path"
                    Case Else
                End Select
            Else
                objSymbolValue.Shape = "none"
            End If

            objSymbolValue.Fill = "none"
            objSymbolValue.Stroke = "none"
            objSymbolValue.StrokeWidth = 0

        End If

    End Sub

    ''' <summary>
    ''' Keys are the distinct types and the value repeats the key as an integer, so a second call
    ''' with the same type changes nothing.
    ''' </summary>
    Private Sub AddScaleSymbolType(ByVal intScaleSymbolType As ScaleSymbolTypeEnum)
        If Not Me._lstScaleSymbolTypes.ContainsKey(intScaleSymbolType) Then
            Me._lstScaleSymbolTypes.Add(intScaleSymbolType, intScaleSymbolType)
        End If
    End Sub
    ''' <summary>
    ''' Returns the LegendEntry which can be cloned in SearchLegendEntry().
    ''' </summary>
    Private Function GetChartReferenceEntry() As MVLegendEntry
        For Each legEntry As MVLegendEntry In Me._lstLegendEntries
            If legEntry.EntryType = LegendEntryTypeEnum.LegEntryTypeChart Then
                Return legEntry
            End If
        Next
        ' Nothing here makes SearchLegendEntry return Nothing for every non-null chart symbol.
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the LegendEntry which can be cloned in SearchLegendEntry().
    ''' </summary>
    Private Function GetPropReferenceEntry() As MVLegendEntry
        For Each legEntry As MVLegendEntry In Me._lstLegendEntries
            If legEntry.EntryType = LegendEntryTypeEnum.LegEntryTypeBox Then
                Return legEntry
            End If
        Next
        ' Without a box entry the proportional reference is Nothing, and SearchLegendEntry then
        ' returns Nothing for proportional symbols.
        Return Nothing
    End Function
    ''' <summary>
    ''' Gradient definitions from every entry; only the first color ramp is produced with the True
    ''' flag, and later color ramps are skipped entirely, unlike GetSVGCode, which draws them with
    ''' False.
    ''' </summary>
    Private Function GetGradientSymbols(ByVal blnForLegend As Boolean) As List(Of XElement)
        Dim lstXElems As New List(Of XElement)
        Dim blnColorAdded As Boolean = False
        For Each objLegEntry As MVLegendEntry In Me._lstLegendEntries
            If objLegEntry.EntryType = LegendEntryTypeEnum.LegEntryTypeColorRamp Then
                If blnColorAdded = False Then
                    lstXElems.Add(objLegEntry.GetSvgCodeForGradients(blnForLegend, True))
                    blnColorAdded = True
                End If
            Else
                lstXElems.Add(objLegEntry.GetSvgCodeForGradients(blnForLegend, False))
            End If
        Next
        Return lstXElems
    End Function
    ''' <summary>
    ''' Marker definitions from every entry, in list order.
    ''' </summary>
    Private Function GetMarkerSymbols() As List(Of XElement)
        Dim lstXElems As New List(Of XElement)
        For Each objLegEntry As MVLegendEntry In Me._lstLegendEntries
            lstXElems.AddRange(objLegEntry.GetSvgCodeForMarkers)
        Next
        Return lstXElems
    End Function
    ''' <summary>
    ''' One pattern definition per entry, in list order, whether or not that entry uses a pattern.
    ''' </summary>
    Private Function GetPatternSymbols(ByVal blnForLegend As Boolean) As List(Of XElement)

        Dim lstXElems As New List(Of XElement)
        For Each objLegEntry As MVLegendEntry In Me._lstLegendEntries
            lstXElems.Add(objLegEntry.GetSvgCodeForPatterns(blnForLegend))
        Next
        Return lstXElems

    End Function
    ''' <summary>
    ''' True for a bivariate renderer whose variation part is class breaks drawn with marker symbols
    ''' (judged from symbol 0) on point, multipoint, polyline or polygon layers; Initialize passes
    ''' the result to each entry as its chart pointer event switch.
    ''' </summary>
    Private Function CheckChartPointEvent(ByVal objFLayer As IFeatureLayer2) As Boolean
        Dim objRend As IFeatureRenderer = CType(objFLayer, IGeoFeatureLayer).Renderer
        If TypeOf objRend Is IBivariateRenderer Then
            Dim bivRend As IBivariateRenderer = CType(objRend, IBivariateRenderer)
            If TypeOf bivRend.VariationRenderer Is IClassBreaksRenderer Then
                If TypeOf CType(bivRend.VariationRenderer, IClassBreaksRenderer).Symbol(0) Is IMarkerSymbol Then
                    Select Case objFLayer.ShapeType
                        Case esriGeometryType.esriGeometryMultipoint, esriGeometryType.esriGeometryPoint,
                            esriGeometryType.esriGeometryPolyline, esriGeometryType.esriGeometryPolygon
                            Return True
                    End Select
                End If

            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Stores the legend image URL of a remote service; an empty URL disables expansion, while a
    ''' non-empty one leaves CanExpanded unchanged and lets its getter pass the entry check.
    ''' </summary>
    Friend Sub SetRemoteLegend(ByVal wmsLegendUrl As String)
        Me._strLegendUrl = wmsLegendUrl
        If String.IsNullOrEmpty(Me._strLegendUrl) Then Me.CanExpanded = False
    End Sub
    ''' <summary>
    ''' Collects SVG definitions the entries need: patterns and gradients when any entry has them,
    ''' and markers only for the map, not the legend.
    ''' </summary>
    Friend Function GetDefSymbols(ByVal forLegend As Boolean) As List(Of XElement)
        Dim lstXElements As New List(Of XElement)
        If Me._blnHasPattern Then
            lstXElements.AddRange(Me.GetPatternSymbols(forLegend))
        End If
        If Me._blnHasGradient Then
            lstXElements.AddRange(Me.GetGradientSymbols(forLegend))
        End If
        If Me._blnHasMarker And Not forLegend Then
            lstXElements.AddRange(Me.GetMarkerSymbols)
        End If
        Return lstXElements
    End Function
    ''' <summary>
    ''' Collects CSS rules for all entries, plus the background entry when styling the map. One
    ''' dictionary goes to every entry call, so what one call records is visible to later ones.
    ''' Feature layers with maptips also get a hover rule for the map.
    ''' </summary>
    Friend Function GetCSSStyles(ByVal forLegend As Boolean) As List(Of String)
        Dim lstStyles As New List(Of String)
        Dim dictDefined As New Dictionary(Of String, String)

        If Not Me.BackgroundLegendEntry Is Nothing And Not forLegend Then
            lstStyles.AddRange(Me.BackgroundLegendEntry.GetStylesAsCss(forLegend, dictDefined))
        End If
        Dim hasImageMarker As Boolean = False
        For Each objLegEntry As MVLegendEntry In Me._lstLegendEntries
            lstStyles.AddRange(objLegEntry.GetStylesAsCss(forLegend, dictDefined))
            If objLegEntry.ShapeType = ShapeTypeEnum.ShapeTypeImageMarker Or objLegEntry.ShapeType = ShapeTypeEnum.ShapeTypeTextMarker Then
                hasImageMarker = True
            End If
        Next
        ' With no entries no hover rule is written, though background styles may already be in the
        ' list.
        If Me._lstLegendEntries.Count = 0 Then
            Return lstStyles
        End If

        If Me._objMVLayer.LayerType = LayerTypeEnum.LayerTypeFeature Then
            Dim featLayer As MVFeatureLayer = CType(Me._objMVLayer, MVFeatureLayer)
            If featLayer.HasMaptips And Not forLegend Then
                Dim strTransitions As String = "-ms-transition: all 1s ease; -webkit-transition: all 1s ease; -moz-transition: all 1s ease;"
                ' Matches every element inside the layer whose ID starts with the layer ID plus
                ' "rec", e.g. "#L3 *[id^="L3rec"]:hover"; clustered points instead match anything
                ' inside "{id}CLLayer".
                Dim recHover As String = "#" & Me._objMVLayer.ID & " *[id^=""" & Me._objMVLayer.ID & "rec""]:hover"
                If featLayer.PointClusterSettings.IsActivated Then
                    recHover = "#" & Me._objMVLayer.ID & "CLLayer *:hover"
                End If
                Dim strHilightColor As String = Me.HighlightColor
                ' Points drawn with image or text markers get the imgHover filter instead of a
                ' fill color; lines change only their stroke; other shapes change fill and stroke.
                Select Case featLayer.ShapeType
                    Case esriGeometryType.esriGeometryPoint, esriGeometryType.esriGeometryMultipoint
                        If hasImageMarker Then
                            lstStyles.Add(recHover & "{ filter:url(#imgHover); " & strTransitions & "}")
                        Else
                            lstStyles.Add(recHover & "{ fill:" & strHilightColor & "; stroke:" & strHilightColor & "; " & strTransitions & "}")

                        End If
                    Case esriGeometryType.esriGeometryPolyline
                        lstStyles.Add(recHover & "{ stroke:" & strHilightColor & "; " & strTransitions & " }")
                    Case Else
                        lstStyles.Add(recHover & "{ fill:" & strHilightColor & "; stroke:" & strHilightColor & "; " & strTransitions & "}")

                End Select
            End If
        End If
        Return lstStyles

    End Function
    ''' <summary>
    ''' Writes to the default file path by passing an empty file name.
    ''' </summary>
    Friend Sub WriteSymbolsAsJson(ByVal fieldID As String, ByVal keepOpen As Boolean)
        WriteSymbolsAsJson(fieldID, keepOpen, String.Empty)
    End Sub
    ''' <summary>
    ''' Writes this layer's object into a JSON array of layers. With no file given,
    ''' "{id}col_json.js" in the embfiles folder is overwritten and the array opens with "[{"; an
    ''' existing given file is appended to with ",{". keepOpen leaves the closing "]" off, so
    ''' several calls on one file build one array and only the last should pass False. A layer with
    ''' an empty ID writes nothing.
    ''' </summary>
    Friend Sub WriteSymbolsAsJson(ByVal fieldID As String, ByVal keepOpen As Boolean, ByVal jsonFile As String)
        If Not String.IsNullOrEmpty(Me._objMVLayer.ID) Then
            Dim lstSymVals As List(Of SymbolValue) = Me.GetColorList
            Dim appendJson As Boolean = False
            If String.IsNullOrEmpty(jsonFile) Then
                jsonFile = IO.Path.Combine(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathEmbfiles), Me._objMVLayer.ID & "col_json.js")
            Else
                If File.Exists(jsonFile) Then
                    appendJson = True
                End If
            End If
            ' A legend that can't expand reports the string "null" instead of a pixel height.
            Dim strHeight As String = Me.Height & "px"
            If Not Me.CanExpanded Then
                strHeight = "null"
            End If

            Using strXmlWriter As TextWriter = New StreamWriter(jsonFile, appendJson, IOHelpers.GetEncoding(EncodingEnum.EncodingUTf8))

                With strXmlWriter

                    If Not appendJson Then
                        .Write("[{")
                    Else
                        .Write(",{")

                    End If

                    .Write("""name"": """ & MVRecord.JsStringContent(Me._objMVLayer.Name) & """,")
                    ' Without symbols or a field ID only the name and height are written.
                    If lstSymVals.Count = 0 Or String.IsNullOrEmpty(fieldID) Then
                        .Write("""legHeight"": """ & strHeight & """")
                        .Write("}")


                    Else
                        .Write("""desc"": """ & MVRecord.JsStringContent(Me._objMVLayer.Description.Replace(vbCrLf, "<br>")) & """,")
                        ' The field is left empty for Other renderers; class breaks give type
                        ' "graduated", Other gives "simple", and every remaining type, simple
                        ' renderers included, gives "unique".
                        If Not Me.RendererType = RendererTypeEnum.RendererTypeOther Then
                            .Write("""field"": """ & fieldID & """,")
                        Else
                            .Write("""field"": """",")

                        End If

                        .Write("""legHeight"": """ & strHeight & """,")
                        If Me.RendererType = RendererTypeEnum.RendererTypeClassBreak Then
                            .Write("""type"": ""graduated"",")
                            .Write("""showDefSymbol"": false,")
                        ElseIf Me.RendererType = RendererTypeEnum.RendererTypeOther Then
                            .Write("""type"": ""simple"",")
                        Else
                            .Write("""type"": ""unique"",")

                        End If
                        .Write("""symbols"" : [")
                        Dim count As Integer = 0
                        For Each symbolValue As SymbolValue In lstSymVals
                            count += 1
                            .Write("{")
                            .Write("""type"":""" & symbolValue.Type & """,")
                            .Write("""shape"":""" & symbolValue.Shape & """,")
                            ' Sizes and stroke width appear only when they are not NaN, and
                            ' strings only when not Nothing, so any of these keys may be missing
                            ' from a symbol object.
                            If Not Double.IsNaN(symbolValue.Radius) Then
                                .Write("""r"":""" & symbolValue.Radius.ToXmlString(False) & """,")
                            End If
                            If Not Double.IsNaN(symbolValue.Width) Then
                                .Write("""width"":""" & symbolValue.Width.ToXmlString(False) & """,")
                            End If
                            If Not Double.IsNaN(symbolValue.Height) Then
                                .Write("""height"":""" & symbolValue.Height.ToXmlString(False) & """,")
                            End If
                            If Not symbolValue.Source Is Nothing Then
                                .Write("""src"":""" & symbolValue.Source & """,")
                            End If
                            If Not symbolValue.Fill Is Nothing Then
                                .Write("""fill"":""" & symbolValue.Fill & """,")
                            End If
                            If Not symbolValue.Stroke Is Nothing Then
                                .Write("""stroke"":""" & symbolValue.Stroke & """,")
                            End If
                            If Not Double.IsNaN(symbolValue.StrokeWidth) Then
                                .Write("""stroke-width"":""" & symbolValue.StrokeWidth.ToXmlString(False) & """,")
                            End If
                            If Not symbolValue.Shape = "text" Then
                                ' Items with both a from and a to value, which only the class
                                ' break path sets, get unquoted numeric min and max; header items
                                ' (shape "text") keep their value with double quotes swapped for
                                ' single quotes instead of going through JsStringContent.
                                If Not Double.IsNaN(symbolValue.FromValue) And Not Double.IsNaN(symbolValue.ToValue) Then
                                    .Write("""value"":""" & MVRecord.JsStringContent(symbolValue.Value) & """,")
                                    .Write("""min"":" & symbolValue.FromValue.ToXmlString(False) & ",")
                                    .Write("""max"":" & symbolValue.ToValue.ToXmlString(False))
                                Else
                                    .Write("""value"":""" & MVRecord.JsStringContent(symbolValue.Value) & """")
                                End If
                            Else
                                .Write("""value"":""" & symbolValue.Value.Replace("""", "'") & """")
                            End If

                            ' The counter puts a comma after every symbol but the last.
                            If count = lstSymVals.Count Then
                                .Write("}")

                            Else
                                .Write("},")

                            End If


                        Next
                        .Write("]}")
                    End If
                    If Not keepOpen Then
                        .Write("]")
                    End If

                End With
                strXmlWriter.Close()
            End Using
        End If


    End Sub
    ''' <summary>
    ''' Restores the properties from the "Legend" child of the given element, when there is one,
    ''' then forces radio legends turnable and turned on.
    ''' </summary>
    Friend Sub DeSerialize(ByVal rootEle As XElement)
        Dim legendElem = rootEle.Element("Legend")
        If Not legendElem Is Nothing Then
            IOHelpers.DoDeSerialize(Me, legendElem)
        End If

        If Me.IsRadioLegend Then
            Me.IsTurnable = True
            Me.IsTurnedOn = True
        End If

    End Sub
    ''' <summary>
    ''' Wraps the serialized properties in a "Legend" element, the same element DeSerialize looks
    ''' for, and flushes the writer.
    ''' </summary>
    Friend Sub Serialize(ByVal xmlWriter As XmlWriter)
        xmlWriter.WriteStartElement("Legend")
        IOHelpers.DoSerialize(Me, xmlWriter)
        xmlWriter.WriteEndElement()
        xmlWriter.Flush()

    End Sub


End Class
End Namespace

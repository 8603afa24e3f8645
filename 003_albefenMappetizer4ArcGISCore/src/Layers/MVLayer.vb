' Wraps an ArcGIS layer as an exportable map layer. A shared factory picks the subclass from the
' layer's COM interfaces, and the instance then answers visibility, legend, tiling, opacity and
' scale-range questions for the exporter. Visibility combines the scale range, the legend switch,
' the shared-geometry mode, the active flag and a stored flag, and the same checks drive the SVG
' display attribute, the generated JavaScript settings and the tiling decision. In automatic mode
' DoTile only reports what CheckTiling or a direct set last stored, so CheckTiling has to run
' before tiling-dependent output. Attached graphics layers follow the owner's ID and tiling scheme
' and relay its progress events, and Serialize and DeSerialize persist settings through IOHelpers
' plus per-subclass hooks.
Imports System.Xml
Imports System.Xml.Linq
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports albefen.Mappetizer4ArcGIS.Core.Coretools
Imports albefen.Mappetizer4ArcGIS.Core.Tiling
Imports albefen.Mappetizer4ArcGIS.Core.Logging

Namespace Layers

    Partial Public Class MVLayer
#Region "Member"
        ''' <summary>
        ''' Graphics layers attached through AddGraphicsLayer; their IDs and tiling schemes are
        ''' rewritten whenever this layer's ID or scheme changes.
        ''' </summary>
        Protected _lstGraphicLayers As List(Of MVGraphicsLayer)
        Protected _objTilingScheme As BaseTilingScheme
        Protected _strCredits As String
        ''' <summary>
        ''' Unset means the layer cannot be driven by a slider; SetCanUseSlider gives it a value.
        ''' </summary>
        Protected _blnCanUseSlider As Boolean?
        ''' <summary>
        ''' Unset means combobox use is allowed only for group layers; SetCanUseInCombobox overrides
        ''' that for every type.
        ''' </summary>
        Protected _blnCanUseInCombobox As Boolean?
        ''' <summary>
        ''' Stored request only; SharedGeometryType may report SharedGeomNothing instead when the
        ''' matching slider or combobox capability is missing.
        ''' </summary>
        Protected _intSharedGeometryType As SharedGeometryEnum
        Private _blnCanLayerPartOfLegend As Boolean
        Private _blnCanTile As Boolean
        ''' <summary>
        ''' User visibility choice; IsLayerVisible returns it only after the scale, legend,
        ''' shared-geometry and active checks pass.
        ''' </summary>
        Private _blnDoLayerVisible As Boolean
        Private _blnDoLayerIsPartOfLeg As Boolean
        ''' <summary>
        ''' Tiling decision that matters only when TilingMode is automatic and CanTile is true.
        ''' </summary>
        Private _blnDoTile As Boolean
        Private _blnIsValid As Boolean
        Private _blnIsActive As Boolean
        ''' <summary>
        ''' Numeric part of the ID, or -9 when no numeric ID has been parsed; HasID tests for that
        ''' sentinel.
        ''' </summary>
        Private _intID As Integer
        Private _intLayerType As LayerTypeEnum
        Private _lstValidationMessages As List(Of ValidationMessage)
        ''' <summary>
        ''' ID without its "th" prefix; the ID property adds the prefix back.
        ''' </summary>
        Private _strID As String
        Private _objLayer As ESRI.ArcGIS.Carto.ILayer
        ''' <summary>
        ''' Holds the original ArcGIS layer while ChangeLayer(IFeatureClass) has swapped in a
        ''' substitute; ChangeLayer() restores it and clears this field.
        ''' </summary>
        Private _objSaveLayer As ESRI.ArcGIS.Carto.ILayer

#End Region

#Region "Public Events"
        ''' <summary>
        ''' Raised directly and also relayed from active, valid graphics layers added through
        ''' AddGraphicsLayer.
        ''' </summary>
        Public Event WorkTextEvent(ByVal message As String, ByVal isIndeterminate As Boolean)
        Public Event ProgressEvent(ByVal message As String, ByVal percentStep As Integer)
        ''' <summary>
        ''' Raised with True when the first graphics layer is added.
        ''' </summary>
        Public Event HasGraphicsChangedEvent(ByVal hasGraphics As Boolean)
#End Region

        ''' <summary>
        ''' The lists must exist before SetID, which walks the graphics list. Scales start at the
        ''' default range ends so that DefineMinAndMaxZoomScale, which only narrows them through
        ''' Math.Max and Math.Min, can apply the ArcGIS limits. A Nothing layer yields an invalid,
        ''' inactive layer with the default range and empty credits.
        ''' </summary>
        Public Sub New(ByVal layer As ESRI.ArcGIS.Carto.ILayer, ByVal layerType As LayerTypeEnum, ByVal ID As String)
            _objLayer = layer
            _intLayerType = layerType
            _lstGraphicLayers = New List(Of MVGraphicsLayer)
            _lstValidationMessages = New List(Of ValidationMessage)
            _intID = -9
            SetID(ID)
            _blnIsValid = layer IsNot Nothing AndAlso layer.Valid
            _blnIsActive = layer IsNot Nothing AndAlso layer.Visible
            _blnDoLayerVisible = True
            _blnCanTile = True
            _blnCanLayerPartOfLegend = True
            _blnDoLayerIsPartOfLeg = True
            ReferenceScaleRatio = Double.NaN
            TilingMode = TilingModeEnum.TilinModeAuto
            MaximumScale = Constants.LowerScalerangeValue
            MinimumScale = Constants.UpperScalerangeValue
            DefineMinAndMaxZoomScale()
            DefineCredits()
        End Sub

#Region "Shared Members"
        ''' <summary>
        ''' Branch order matters: basemap layers are matched before the general composite test. A
        ''' composite is a tile server if IsArcGISBasemap accepts it, a single annotation layer when
        ''' it is an annotation layer with no sublayers, and a group otherwise. A feature layer that
        ''' is also an FDO graphics layer, and any type matching no branch, becomes a plain MVLayer
        ''' of unknown type. Nothing is returned only for a Nothing layer.
        ''' </summary>
        Public Shared Function CreateLayer(ByVal layer As ESRI.ArcGIS.Carto.ILayer, ByVal ID As String) As MVLayer
            If layer Is Nothing Then
                Return Nothing
            ElseIf TypeOf layer Is ESRI.ArcGIS.Carto.IBasemapLayer Then
                Return New MVMapTileServer(layer, layer.Visible)
            ElseIf TypeOf layer Is ESRI.ArcGIS.Carto.ICompositeLayer Then
                If MVMapTileServer.IsArcGISBasemap(layer) Then
                    Return New MVMapTileServer(layer, layer.Visible)
                Else
                    If TypeOf layer Is ESRI.ArcGIS.Carto.IAnnotationLayer AndAlso CType(layer, ESRI.ArcGIS.Carto.ICompositeLayer).Count = 0 Then
                        Return New MVAnnotationLayer(layer, ID, False)
                    Else
                        Return New MVGroupLayer(layer, ID)
                    End If
                End If
            ElseIf TypeOf layer Is ESRI.ArcGIS.Carto.IBasemapSubLayer Then
                Return New MVMapTileServer(layer, layer.Visible)
            ElseIf TypeOf layer Is ESRI.ArcGIS.Carto.IAnnotationSublayer Then
                Return New MVAnnotationLayer(CType(layer, ESRI.ArcGIS.Carto.IAnnotationSublayer), ID)
            ElseIf TypeOf layer Is ESRI.ArcGIS.Carto.ICoverageAnnotationLayer Then
                Return New MVAnnotationLayer(layer, ID, False)
            ElseIf TypeOf layer Is ESRI.ArcGIS.Carto.IRasterLayer Then
                Return New MVRasterLayer(layer, ID)
            ElseIf TypeOf layer Is ESRI.ArcGIS.Carto.IRasterCatalogLayer Then
                Return New MVRasterCatalogLayer(layer, ID)
            ElseIf TypeOf layer Is ESRI.ArcGIS.Carto.IGdbRasterCatalogLayer Then
                Return New MVRasterCatalogLayer(layer, ID)
            ElseIf TypeOf layer Is ESRI.ArcGIS.Carto.IWMSLayer Then
                Return New MVWmsLayer(layer, ID)
            ElseIf TypeOf layer Is ESRI.ArcGIS.Carto.IWMTSLayer Then
                Return New MVWmtsLayer(layer, ID)
            ElseIf TypeOf layer Is ESRI.ArcGIS.Carto.IFeatureLayer And Not TypeOf layer Is ESRI.ArcGIS.Carto.IGdbRasterCatalogLayer _
                And Not TypeOf layer Is ESRI.ArcGIS.Carto.ICoverageAnnotationLayer And Not TypeOf layer Is ESRI.ArcGIS.Carto.IFDOGraphicsLayer Then
                Return New MVFeatureLayer(layer, ID)
            Else
                Return New MVLayer(layer, LayerTypeEnum.LayerTypeUnknown, ID)
            End If
        End Function

        ''' <summary>
        ''' Builds the subclass for an already known type; every other type, including groups and
        ''' tile servers, returns Nothing.
        ''' </summary>
        Public Shared Function CreateLayer(ByVal layer As ESRI.ArcGIS.Carto.ILayer, ByVal layerType As LayerTypeEnum, ByVal ID As String) As MVLayer
            Select Case layerType
                Case LayerTypeEnum.LayerTypeAnnotation
                    Return New MVAnnotationLayer(layer, ID, False)
                Case LayerTypeEnum.LayerTypeFeature
                    Return New MVFeatureLayer(layer, ID)
                Case LayerTypeEnum.LayerTypeRaster
                    Return New MVRasterLayer(layer, ID)
                Case LayerTypeEnum.LayerTypeRasterCatalog
                    Return New MVRasterCatalogLayer(layer, ID)
                Case Else
                    Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' Builds a raster layer from a file path instead of an ArcGIS layer object.
        ''' </summary>
        Public Shared Function CreateRasterLayer(ByVal layerPath As String, ByVal ID As String) As MVLayer
            Return New MVRasterLayer(layerPath, ID)
        End Function

        Public Shared Function CreateRasterLayer(ByVal layerPath As String, ByVal layerType As LayerTypeEnum, ByVal ID As String) As MVLayer
            Return New MVRasterLayer(layerPath, layerType, ID)
        End Function
#End Region

#Region "Friend Members"
        ''' <summary>
        ''' Setting the scheme gives each attached graphics layer a fresh GraphicTilingScheme built
        ''' from the current project and that graphics layer, not the assigned value. Because the
        ''' graphics layer's own setter runs the same code, the rebuild also reaches its graphics.
        ''' </summary>
        Friend Property Tilingscheme() As BaseTilingScheme
            Get
                Return _objTilingScheme
            End Get
            Set(ByVal value As BaseTilingScheme)
                _objTilingScheme = value
                If _lstGraphicLayers.Count > 0 Then
                    Dim project As MVProject = ProjectFactory.GetProject
                    For Each mvGraphic As MVLayer In _lstGraphicLayers
                        mvGraphic.Tilingscheme = New GraphicTilingScheme(project, mvGraphic)
                    Next
                End If
            End Set
        End Property

        ''' <summary>
        ''' When True, CheckTiling counts only the features that pass the project's spatial filter.
        ''' </summary>
        Friend Overridable Property NeedsClipping() As Boolean

        <Xml.Serialization.XmlIgnore()> _
        Public Overridable Property CanLayerPartOfLegend() As Boolean
            Get
                Return _blnCanLayerPartOfLegend
            End Get
            Friend Set(ByVal value As Boolean)
                _blnCanLayerPartOfLegend = value
            End Set
        End Property

        <Xml.Serialization.XmlIgnore()> _
        Public Overridable Property CanTile() As Boolean
            Get
                Return _blnCanTile
            End Get
            Friend Set(ByVal value As Boolean)
                _blnCanTile = value
                ' Removing the capability also forces TilingMode to None; restoring it leaves the
                ' mode at None until it is set again.
                If Not value Then Me.TilingMode = TilingModeEnum.TilingModeNone
            End Set
        End Property

        Public Overridable ReadOnly Property CanUseInCombobox() As Boolean
            Get
                ' Group layers default to True while the flag is unset and all other layers
                ' default to False. Once SetCanUseInCombobox has been called, the stored value
                ' wins for every type, so a group can be switched off.
                If Me.LayerType = LayerTypeEnum.LayerTypeGroup And Not _blnCanUseInCombobox.HasValue Then
                    Return True
                ElseIf Not _blnCanUseInCombobox.HasValue Then
                    Return False
                Else
                    Return Boolean.Parse(_blnCanUseInCombobox.ToString)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Precedence: no tiling capability gives False, then an explicit Always or None mode
        ''' decides, and only in automatic mode is the stored flag returned. The setter stores False
        ''' whenever CanTile is false, so a later mode change cannot reveal an old True.
        ''' </summary>
        Friend Overridable Property DoTile() As Boolean
            Get
                If Not Me.CanTile Then
                    Return False
                ElseIf Me.TilingMode = TilingModeEnum.TilingModeAlways Then
                    Return True
                ElseIf Me.TilingMode = TilingModeEnum.TilingModeNone Then
                    Return False
                Else
                    Return _blnDoTile
                End If
            End Get
            Set(ByVal value As Boolean)
                If Not CanTile Then
                    _blnDoTile = False
                Else
                    _blnDoTile = value
                End If
            End Set
        End Property

        Friend ReadOnly Property GraphicsLayerCount() As Integer
            Get
                Return _lstGraphicLayers.Count
            End Get
        End Property

        Public ReadOnly Property HasScaleRange() As Boolean
            Get
                ' True when either bound has moved from its default, e.g. after SetMinMaxZoomScale
                ' applied a nonzero ArcGIS limit.
                Return Me.MaximumScale <> Constants.LowerScalerangeValue Or Me.MinimumScale <> Constants.UpperScalerangeValue
            End Get
        End Property

        Friend Overridable ReadOnly Property HasGraphicsLayer() As Boolean
            Get
                Return _lstGraphicLayers.Count > 0
            End Get
        End Property

        Public Overridable Property DoLayerInOverview As Boolean

        Friend ReadOnly Property IDNumber() As Integer
            Get
                Return _intID
            End Get
        End Property

        ''' <summary>
        ''' NaN until GetSvgCode copies the project's ratio on its first call.
        ''' </summary>
        Friend Property ReferenceScaleRatio() As Double

#End Region

#Region "Public Members"
        Public Property DoSliderForLayerOpacity() As Boolean

        ''' <summary>
        ''' The constructor sets automatic mode; clearing CanTile forces None.
        ''' </summary>
        Public Property TilingMode() As TilingModeEnum

        Public Overridable ReadOnly Property Description() As String
            Get
                ' Layers without general properties report an empty description.
                Dim genProp As ESRI.ArcGIS.Carto.ILayerGeneralProperties = TryCast(Me.Layer, ESRI.ArcGIS.Carto.ILayerGeneralProperties)
                If genProp IsNot Nothing Then
                    Return genProp.LayerDescription
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property HasID() As Boolean
            Get
                Return _intID <> -9
            End Get
        End Property

        Public ReadOnly Property HasWarnings() As Boolean
            Get
                ' Only warnings count; validation messages of other types leave this False.
                Return _lstValidationMessages.FindAll(Function(l As ValidationMessage) l.ValidationType = ValidationTypeEnum.ValidationWarning).Count > 0
            End Get
        End Property

        <Xml.Serialization.XmlIgnore()> _
        Public Overridable Property Credits() As String
            Get
                Return _strCredits
            End Get
            Protected Set(ByVal value As String)
                _strCredits = value
            End Set
        End Property

        Public ReadOnly Property HasFieldlessHyperlinks() As Boolean
            Get
                ' True when hyperlinks are stored on the ArcGIS layer itself through
                ' IHyperlinkContainer, independent of any hyperlink field.
                Dim hyperlinks As ESRI.ArcGIS.Carto.IHyperlinkContainer = TryCast(Me.Layer, ESRI.ArcGIS.Carto.IHyperlinkContainer)
                If hyperlinks IsNot Nothing AndAlso hyperlinks.HyperlinkCount > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Public Overridable ReadOnly Property ID() As String
            Get
                If Not String.IsNullOrEmpty(_strID) Then
                    ' An empty stored ID yields an empty string rather than a bare prefix, and
                    ' GetJSSettings then emits nothing for this layer. SetID("th12") and
                    ' SetID("12") both give "th12" here.
                    Return "th" & _strID
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public Overridable ReadOnly Property IsActive() As Boolean
            Get
                Return _blnIsActive
            End Get
        End Property

        Public Overridable Property IsLayerPartOfLegend() As Boolean
            Get
                ' Inactive layers and layers that cannot be in the legend report False whatever
                ' was set; the setter only records the choice.
                If Me.IsActive And _blnCanLayerPartOfLegend Then
                    Return _blnDoLayerIsPartOfLeg
                Else
                    Return False
                End If
            End Get
            Set(ByVal value As Boolean)
                _blnDoLayerIsPartOfLeg = value
            End Set
        End Property

        <Xml.Serialization.XmlIgnore()> _
        Public Property IsLayerVisible() As Boolean
            Get
                ' The parameterless form has no scale, so only the legend, shared-geometry, active
                ' and stored-flag checks apply.
                Return Me.IsLayerVisible(Double.NaN, False)
            End Get
            Set(ByVal value As Boolean)
                _blnDoLayerVisible = value
            End Set
        End Property

        Public Overridable ReadOnly Property IsLayerVisible(ByVal mapScale As Double) As Boolean
            Get
                Return IsLayerVisible(mapScale, False)
            End Get
        End Property

        ''' <summary>
        ''' The checks run in order and the first one that fails returns False: scale range, legend
        ''' switch, shared-geometry mode (skipped when withoutSharedGeometryCheck is True), active
        ''' flag. Only after all of them is the stored visibility returned. With MaximumScale 1000
        ''' and MinimumScale 50000, a scale of 500 or 60000 returns False, while 20000 passes on to
        ''' the later checks.
        ''' </summary>
        Private ReadOnly Property IsLayerVisible(ByVal mapScale As Double, ByVal withoutSharedGeometryCheck As Boolean) As Boolean
            Get
                ' A real scale outside the layer's range reports the layer as not visible. NaN
                ' skips this test. The stored flag is left untouched.
                If Not Double.IsNaN(mapScale) Then
                    If mapScale < Me.MaximumScale Or mapScale > Me.MinimumScale Then Return False
                End If
                If Legend IsNot Nothing Then
                    If Not Legend.IsTurnedOn Then Return False
                End If

                ' Any effective shared-geometry mode reports the layer hidden unless the caller
                ' skips this test, as CheckTiling does for itself and, through CheckGraphicTiling,
                ' for its graphics layers.
                If Me.SharedGeometryType <> SharedGeometryEnum.SharedGeomNothing And withoutSharedGeometryCheck = False Then
                    Return False
                Else
                    If Me.IsActive Then
                        Return _blnDoLayerVisible
                    Else
                        Return False
                    End If
                End If
            End Get
        End Property

        Friend ReadOnly Property IsActiveAndValid() As Boolean
            Get
                ' Uses the overridable Valid property, so subclasses that override Valid change
                ' this result too.
                Return Me.Valid And Me.IsActive
            End Get
        End Property

        Friend ReadOnly Property Layer() As ESRI.ArcGIS.Carto.ILayer
            Get
                Return _objLayer
            End Get
        End Property

        Public Overridable Property LayerType() As LayerTypeEnum
            Get
                Return _intLayerType
            End Get
            Protected Set(ByVal value As LayerTypeEnum)
                _intLayerType = value
            End Set
        End Property

        <Xml.Serialization.XmlIgnore()> _
        Public Overridable Property Legend() As Legend.MVLegend

        ''' <summary>
        ''' Without an ArcGIS layer the name is the fixed text "UnknownLayer", which ToString and
        ''' the exported desc element also use.
        ''' </summary>
        Public Overridable ReadOnly Property Name() As String
            Get
                If _objLayer IsNot Nothing Then
                    Return _objLayer.Name
                Else
                    Return "UnknownLayer"
                End If
            End Get
        End Property

        Public ReadOnly Property Opacity() As Double
            Get
                ' Label and element-chart layers, and layers without transparency support, are
                ' fully opaque. Otherwise the ArcGIS transparency percentage is inverted and
                ' rounded to two decimals: Transparency 30 gives (100 - 30) / 100 = 0.7, and 33
                ' gives 0.67.
                If LayerType = LayerTypeEnum.LayerTypeLabel Then
                    Return 1
                ElseIf LayerType = LayerTypeEnum.LayerTypeElementChart Then
                    Return 1
                Else
                    Dim supportTrans As ESRI.ArcGIS.Carto.ILayerEffects = TryCast(_objLayer, ESRI.ArcGIS.Carto.ILayerEffects)
                    If supportTrans Is Nothing Then
                        Return 1
                    ElseIf supportTrans.SupportsTransparency = True Then
                        Return Math.Round((100 - supportTrans.Transparency) / 100, 2, MidpointRounding.AwayFromZero)
                    Else
                        Return 1
                    End If
                End If
            End Get
        End Property

        <Xml.Serialization.XmlIgnore()> _
        Public Overridable Property Valid() As Boolean
            Get
                Return _blnIsValid
            End Get
            Friend Set(ByVal value As Boolean)
                _blnIsValid = value
            End Set
        End Property

        Public Overridable ReadOnly Property ValidationMessages() As List(Of ValidationMessage)
            Get
                Return _lstValidationMessages
            End Get
        End Property

        Public Overridable Property SharedGeometryType() As SharedGeometryEnum
            Get
                ' A stored combobox mode is reported as SharedGeomNothing while CanUseInCombobox
                ' is False, and the slider mode is treated the same way while CanUseSlider is
                ' False. The stored value is kept, so granting the capability later brings the
                ' mode back.
                If Not Me.CanUseInCombobox() And (_intSharedGeometryType = SharedGeometryEnum.SharedGeomAsCombobox Or _
                                _intSharedGeometryType = SharedGeometryEnum.SharedGeomGroupCombobox) Then
                    Return SharedGeometryEnum.SharedGeomNothing

                ElseIf Not Me.CanUseSlider() And _intSharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider Then
                    Return SharedGeometryEnum.SharedGeomNothing
                Else
                    Return _intSharedGeometryType
                End If
            End Get
            Set(ByVal value As SharedGeometryEnum)
                _intSharedGeometryType = value
            End Set
        End Property

        Public Overridable ReadOnly Property CanUseSlider() As Boolean
            Get
                If Not _blnCanUseSlider.HasValue Then
                    Return False
                Else
                    ' HasValue was checked first, so parsing the nullable's text returns its
                    ' value.
                    Return Boolean.Parse(_blnCanUseSlider.ToString)
                End If
            End Get
        End Property

        ''' <summary>
        ''' The base class has no features to count and returns -1. CheckTiling treats that like any
        ''' count below 150, so the layer is not tiled on count grounds.
        ''' </summary>
        Default Friend Overridable ReadOnly Property FeatureCount(ByVal queryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter) As Integer
            Get
                Return -1
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Name
        End Function
#End Region

#Region "Protected Members"
        Protected Sub DoWorkingText(ByVal message As String, ByVal isIndeterminate As Boolean)
            RaiseEvent WorkTextEvent(message, isIndeterminate)
        End Sub

        Protected Sub DoProgressStep(ByVal message As String, ByVal percentStep As Integer)
            RaiseEvent ProgressEvent(message, percentStep)
        End Sub

        Protected Sub DoHasGraphicsChanged(ByVal hasGraphics As Boolean)
            RaiseEvent HasGraphicsChangedEvent(hasGraphics)
        End Sub

        <Xml.Serialization.XmlIgnore()> _
        Friend Property MaximumScale() As Long

        <Xml.Serialization.XmlIgnore()> _
        Friend Property MinimumScale() As Long

        Protected Sub SetIsActive(ByVal value As Boolean)
            _blnIsActive = value
        End Sub

        ''' <summary>
        ''' Has no effect without an ArcGIS layer. The limits only narrow the current range, so
        ''' calling it again after DeSerialize cannot widen it.
        ''' </summary>
        Protected Sub DefineMinAndMaxZoomScale()
            If _objLayer IsNot Nothing Then
                SetMinMaxZoomScale(_objLayer.MinimumScale, _objLayer.MaximumScale)
            End If
        End Sub

#End Region

#Region "Internal Members"
        ''' <summary>
        ''' Applies ArcGIS scale limits only when the project's map units are valid, and skips zero
        ''' or negative values as no limit. Each bound can only tighten: MaximumScale takes the
        ''' larger and MinimumScale the smaller of the old and new values. With MaximumScale at
        ''' 1000, a call passing 2000 raises it to 2000 and a later 500 leaves it at 2000. A value
        ''' beyond the Long range makes CLng throw; the error is traced and any bound not yet
        ''' assigned stays as it was.
        ''' </summary>
        Friend Sub SetMinMaxZoomScale(ByVal dblMinScale As Double, ByVal dblMaxScale As Double)
            Dim project As MVProject = ProjectFactory.GetProject()
            If project.HasValidMapUnits Then
                Try
                    If dblMaxScale > 0 Then Me.MaximumScale = Math.Max(Me.MaximumScale, CLng(dblMaxScale))
                    If dblMinScale > 0 Then Me.MinimumScale = Math.Min(Me.MinimumScale, CLng(dblMinScale))
                Catch ex As Exception
                    TraceFunctions.TraceInformation("MVLayer.SetMinAndMaxZoomScale: " & ex.Message)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Strips a leading "th" so the ID property can add it back, and stores the number in
        ''' IDNumber when the rest parses as an integer; a non-numeric ID keeps the previous number.
        ''' Nothing or an empty string changes nothing. Attached graphics layers keep the part of
        ''' their ID from "txt" onward: a graphics ID "th12txt0" becomes "th15txt0" after
        ''' SetID("th15").
        ''' </summary>
        Friend Sub SetID(ByVal newId As String)
            If Not String.IsNullOrEmpty(newId) Then
                If newId.StartsWith("th") Then
                    _strID = newId.Substring(2)
                Else
                    _strID = newId
                End If
                Dim intId As Integer
                If Integer.TryParse(_strID, intId) Then _intID = intId
                If _lstGraphicLayers.Count > 0 Then
                    Dim project As MVProject = ProjectFactory.GetProject()
                    For Each mvLayer As MVGraphicsLayer In _lstGraphicLayers
                        Dim strLayerId As String = mvLayer.ID
                        Dim strLayerNumber As String = strLayerId.Substring(strLayerId.IndexOf("txt"))
                        mvLayer.SetID(newId & strLayerNumber)
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Every layer is stored, but only active, valid graphics layers have their progress and
        ''' work-text events relayed through this layer. HasGraphicsChangedEvent fires only when the
        ''' list goes from empty to one entry.
        ''' </summary>
        Friend Sub AddGraphicsLayer(ByVal graphicsLayer As MVGraphicsLayer)
            If graphicsLayer.IsActiveAndValid Then
                AddHandler graphicsLayer.WorkTextEvent, AddressOf DoWorkingText
                AddHandler graphicsLayer.ProgressEvent, AddressOf DoProgressStep
            End If
            _lstGraphicLayers.Add(graphicsLayer)
            If _lstGraphicLayers.Count = 1 Then DoHasGraphicsChanged(True)
        End Sub

        ''' <summary>
        ''' Restores the ArcGIS layer saved by ChangeLayer(IFeatureClass); without a saved layer,
        ''' extra calls change nothing.
        ''' </summary>
        Protected Friend Sub ChangeLayer()
            If _objSaveLayer IsNot Nothing Then
                _objLayer = _objSaveLayer
                _objSaveLayer = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Decides the tiling flag for automatic mode. The checks run in order: capability,
        ''' explicit mode, shared geometry, database-backed feature access, a switched-off legend
        ''' (tile), fewer than 150 features (no tile), graphics hidden at the initial scale (tile),
        ''' the layer itself hidden there (tile), and an area of interest larger than the project
        ''' extent (tile). Any exception leaves DoTile False.
        ''' </summary>
        Friend Overridable Function CheckTiling(ByVal objMVProject As MVProject) As Boolean
            Try
                If Not Me.CanTile Then
                    Me.DoTile = False
                    Return False
                ElseIf Me.TilingMode = TilingModeEnum.TilingModeAlways Then
                    Return True
                ElseIf Me.TilingMode = TilingModeEnum.TilingModeNone Then
                    Return False
                ElseIf Me.SharedGeometryType <> SharedGeometryEnum.SharedGeomNothing Then
                    Return False
                End If

                Dim mvFeature As MVFeatureLayer = TryCast(Me, MVFeatureLayer)
                If mvFeature IsNot Nothing AndAlso (mvFeature.DatabaseAccess = DatabaseAccessEnum.DBAccessMapRendering Or _
                                                    mvFeature.DatabaseAccess = DatabaseAccessEnum.DBAccessGeometry) Then
                    Return False
                End If

                If Legend IsNot Nothing AndAlso Not Legend.IsTurnedOn Then
                    Me.DoTile = True
                    Return True
                End If

                Dim intFeatureCount As Integer = 0
                ' With 149 counted features the layer is not tiled; with 150 the remaining checks
                ' decide.
                If Me.NeedsClipping Then
                    intFeatureCount = Me.FeatureCount(objMVProject.SpatialFilter)
                Else
                    intFeatureCount = Me.FeatureCount(Nothing)
                End If
                If intFeatureCount < 150 Then
                    Me.DoTile = False
                    Return False
                End If

                Dim dblMapScale As Double = objMVProject.GetInitialMapScale()
                ' Passing True skips the graphics layers' shared-geometry test; any graphics layer
                ' hidden at the initial scale makes the owner tile.
                If CheckGraphicTiling(dblMapScale, True) Then
                    Me.DoTile = True
                    Return True
                End If

                If Not Me.IsLayerVisible(dblMapScale, True) Then
                    Me.DoTile = True
                    Return True
                End If

                ' Width and height are compared separately: an area of interest 2000 wide in a
                ' 1500-wide extent tiles even when its height fits.
                If Me.Layer.AreaOfInterest.Width > objMVProject.Extent.Width Or Me.Layer.AreaOfInterest.Height > objMVProject.Extent.Height Then
                    Me.DoTile = True
                    Return True
                End If

                Me.DoTile = False
                Return False
            Catch ex As Exception
                TraceFunctions.TraceInformation("MVLayer.CheckTiling: " & ex.Message)
                Me.DoTile = False
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns an empty SVG group with the given id that declares the SVG, XLink and mvns
        ''' namespaces used by exported fragments.
        ''' </summary>
        Friend Overridable Function GetFragmentRoot(ByVal ID As String) As XElement
            Return <g id=<%= ID %> xmlns="http://www.w3.org/2000/svg" xmlns:mvns="http://www.mapns.example" xmlns:xlink="http://www.w3.org/1999/xlink"/>
        End Function

        Friend Overridable Function GetGeometriesAsSvg(ByVal mvProject As MVProject) As List(Of XElement)
            Return New List(Of XElement)
        End Function

        ''' <summary>
        ''' Uses the layer's own prefixed ID, which may be empty; an empty ID produces a group
        ''' without an id attribute.
        ''' </summary>
        Public Overridable Function GetSvgCode(ByVal mvProject As MVProject) As List(Of XElement)
            Return GetSvgCode(mvProject, Me.ID)
        End Function

        ''' <summary>
        ''' Returns two elements: a desc holding the layer name passed through
        ''' StringHelpers.CheckForInvalidCharacters, and an empty group carrying the scale range,
        ''' display and opacity attributes. The first call with a NaN ReferenceScaleRatio copies the
        ''' project's ratio, and later calls keep it.
        ''' </summary>
        Friend Overridable Function GetSvgCode(ByVal mvProject As MVProject, ByVal ID As String) As List(Of XElement)
            DoWorkingText(Me.Name & ": exporting", False)
            If Double.IsNaN(Me.ReferenceScaleRatio) Then
                Me.ReferenceScaleRatio = mvProject.ReferenceScaleRatio
            End If

            Dim lstSvg As New List(Of XElement)
            lstSvg.Add(MVRuntimeExtensions.CleanUpNS(<desc xmlns="http://www.w3.org/2000/svg"><%= StringHelpers.CheckForInvalidCharacters(Me.Name) %></desc>))

            ' mvns:minscale receives MaximumScale and mvns:maxscale receives MinimumScale, which
            ' are the smaller and the larger scale denominator of the visible range.
            Dim lngMaxScale As Long = Me.MaximumScale
            Dim lngMinScale As Long = Me.MinimumScale
            ' On decimal-degree maps each non-default bound is divided by 1.11195 and rounded by
            ' CLng, so 100000 becomes 89932. Default bounds pass through unchanged.
            If mvProject.MapUnits = ESRI.ArcGIS.esriSystem.esriUnits.esriDecimalDegrees Then
                If lngMaxScale <> Constants.LowerScalerangeValue Then
                    lngMaxScale = CLng(lngMaxScale / 1.11195)
                End If
                If lngMinScale <> Constants.UpperScalerangeValue Then
                    lngMinScale = CLng(lngMinScale / 1.11195)
                End If
            End If

            Dim xGroup As XElement = Nothing
            If String.IsNullOrEmpty(ID) Then
                xGroup = <g mvns:minscale=<%= lngMaxScale %> mvns:maxscale=<%= lngMinScale %> xmlns:mvns="http://www.mapns.example" xmlns="http://www.w3.org/2000/svg"/>
            Else
                xGroup = <g id=<%= ID %> mvns:minscale=<%= lngMaxScale %> mvns:maxscale=<%= lngMinScale %> xmlns:mvns="http://www.mapns.example" xmlns="http://www.w3.org/2000/svg"/>
            End If

            ' The value is "inline" or "none", decided by GetDisplayParameter from the initial map
            ' scale.
            xGroup.Add(New XAttribute("display", GetDisplayParameter(mvProject)))
            Dim dblOpacity As Double = Me.Opacity
            ' Fully opaque layers get no attribute. Raster layers and picture-symbol legends use a
            ' group opacity, while everything else sets fill and stroke opacity separately in a
            ' style, both with the same value, e.g. 0.7.
            If dblOpacity < 1 Then
                If Me.LayerType = LayerTypeEnum.LayerTypeRaster Or Me.LayerType = LayerTypeEnum.LayerTypeRasterCatalog Then
                    xGroup.Add(New XAttribute("opacity", MVRuntimeExtensions.ToXmlString(dblOpacity, False)))
                ElseIf Legend IsNot Nothing AndAlso Legend.SymbolElement = SymbolElementEnum.SymbolElementPicture Then
                    xGroup.Add(New XAttribute("opacity", MVRuntimeExtensions.ToXmlString(dblOpacity, False)))
                Else
                    xGroup.Add(New XAttribute("style", "fill-opacity:" & MVRuntimeExtensions.ToXmlString(dblOpacity, False) & ";stroke-opacity:" & MVRuntimeExtensions.ToXmlString(dblOpacity, False)))
                End If
            End If
            lstSvg.Add(MVRuntimeExtensions.CleanUpNS(xGroup))
            Return lstSvg
        End Function

        ''' <summary>
        ''' Concatenates each attached graphics layer's SVG in the order the layers were added.
        ''' </summary>
        Friend Overridable Function GetSvgCodeForGraphics(ByVal mvProject As MVProject) As List(Of XElement)
            Dim lstSvg As New List(Of XElement)
            For Each mvGraphic As MVGraphicsLayer In _lstGraphicLayers
                lstSvg.AddRange(mvGraphic.GetSvgCode(mvProject))
            Next
            Return lstSvg
        End Function

        Friend Overridable Function GetJSSettings() As String
            Return GetJSSettings(String.Empty)
        End Function

        ''' <summary>
        ''' Returns an empty string for inactive, invalid or ID-less layers. Otherwise it writes a
        ''' name comment and a constructor call into the variable named by returnVariable ("l" by
        ''' default), e.g. var l = new MV.Layer("th12",{Visible:false,Layertype:"TileLayer"});.
        ''' Database, tiling and mashup extras follow by type.
        ''' </summary>
        Friend Function GetJSSettings(ByVal returnVariable As String) As String
            If Not Me.IsActiveAndValid Then
                Return String.Empty
            ElseIf String.IsNullOrEmpty(Me.ID) Then
                Return String.Empty
            Else
                If String.IsNullOrEmpty(returnVariable) Then returnVariable = "l"
                Dim sb As New System.Text.StringBuilder
                sb.AppendLine("  //" & Me.Name)
                sb.Append("  var " & returnVariable & " = new MV.Layer(")
                sb.Append("""" & Me.ID & """")
                ' GetJSSettingsAsList runs twice, once to test and once to append, so an override
                ' must return the same text on both calls.
                If Not String.IsNullOrEmpty(GetJSSettingsAsList()) Then
                    sb.Append(",{")
                    sb.Append(GetJSSettingsAsList())
                    sb.Append("}")
                End If
                sb.AppendLine(");")
                If Me.LayerType = LayerTypeEnum.LayerTypeFeature Then
                    Dim mvFeature As MVFeatureLayer = CType(Me, MVFeatureLayer)
                    If mvFeature.IdentifySettings.IsActivated And mvFeature.IdentifySettings.HideFieldNameColumn Then
                        sb.AppendLine(returnVariable & ".IdentifyObj.ShowHeadings = false;")
                    End If
                    ' For database-backed access this emits db settings. The render field is the
                    ' last dot-separated part of the legend's renderer fields with double quotes
                    ' turned into single ones, so "Parcels.LandUse" gives "LandUse"; without a
                    ' legend the field is empty. WriteGeom is true only for geometry access.
                    If mvFeature.DatabaseAccess = DatabaseAccessEnum.DBAccessGeometry Or mvFeature.DatabaseAccess = DatabaseAccessEnum.DBAccessMapRendering Then
                        sb.AppendLine("  var db = " & returnVariable & ".DB;")
                        Dim strRenderField As String = String.Empty
                        If Legend IsNot Nothing Then
                            strRenderField = Legend.RendererFields
                            strRenderField = strRenderField.Substring(strRenderField.LastIndexOf(".") + 1)
                            strRenderField = strRenderField.Replace("""", "'")
                        End If
                        sb.AppendLine("  db.RenderField = """ & strRenderField & """;")
                        sb.AppendLine("  db.WriteGeom = " & (mvFeature.DatabaseAccess = DatabaseAccessEnum.DBAccessGeometry).ToString.ToLower & ";")
                        sb.AppendLine("  db.WriteLeg = " & mvFeature.DatabaseAccessUseLegendRendering.ToString.ToLower & ";")
                        ' For identify-enabled layers these lines are written as JavaScript
                        ' comments, leaving the zoom query and relate settings as templates in the
                        ' output.
                        If mvFeature.HasIdentify Then
                            If mvFeature.DatabaseAccess = DatabaseAccessEnum.DBAccessGeometry Then
                                sb.AppendLine("  //db.ZoomSQL = ""SELECT x,x,y,y FROM geometry"";")
                            End If
                            sb.AppendLine("  //db.RelateField = """";")
                            sb.AppendLine("  //db.RelateTable = """";")
                        End If
                    End If
                End If
                ' Expects Tilingscheme to be assigned whenever DoTile is True; raster catalogs
                ' skip the scheme settings here.
                If Me.DoTile And Not Me.LayerType = LayerTypeEnum.LayerTypeRasterCatalog Then
                    sb.AppendLine(_objTilingScheme.GetJSSettings())
                End If
                If Me.LayerType = LayerTypeEnum.LayerTypeMashup Then
                    ' The cast relies on the mashup layer type belonging only to MVMashupLayer
                    ' instances.
                    sb.AppendLine(CType(Me, MVMashupLayer).GetAdditionalJSSettings())
                End If
                Return sb.ToString
            End If
        End Function

        ''' <summary>
        ''' Base layers write no tiles and report False.
        ''' </summary>
        Friend Overridable Function SaveTiles(ByVal mvProject As MVProject, ByVal blnGraphics As Boolean) As Boolean
            Return False
        End Function

        Friend Sub SetCanUseSlider(ByVal value As Boolean)
            _blnCanUseSlider = value
        End Sub

        Friend Sub SetCanUseInCombobox(ByVal value As Boolean)
            _blnCanUseInCombobox = value
        End Sub
#End Region

#Region "Protected"
        ''' <summary>
        ''' Swaps in a new feature layer on the given feature class that copies the name, scale
        ''' limits, spatial reference and renderer of the current layer, and saves the current one
        ''' for ChangeLayer(). Does nothing for a Nothing class or a non-feature layer. A second
        ''' swap before restoring saves the first substitute rather than the original, so swaps have
        ''' to be paired with ChangeLayer().
        ''' </summary>
        Protected Sub ChangeLayer(ByVal newFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass)
            If newFeatureClass Is Nothing OrElse LayerType <> LayerTypeEnum.LayerTypeFeature Then Return
            Dim newFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer = New ESRI.ArcGIS.Carto.FeatureLayer()
            newFeatureLayer.Name = _objLayer.Name
            newFeatureLayer.MinimumScale = _objLayer.MinimumScale
            newFeatureLayer.MaximumScale = _objLayer.MaximumScale
            newFeatureLayer.SpatialReference = CType(_objLayer, ESRI.ArcGIS.Geodatabase.IGeoDataset).SpatialReference
            CType(newFeatureLayer, ESRI.ArcGIS.Carto.IGeoFeatureLayer).Renderer = CType(_objLayer, ESRI.ArcGIS.Carto.IGeoFeatureLayer).Renderer
            newFeatureLayer.FeatureClass = newFeatureClass
            _objSaveLayer = _objLayer
            _objLayer = newFeatureLayer
        End Sub

        ''' <summary>
        ''' Walks the graphics layers in order. The first one with an explicit None or Always mode
        ''' ends the walk with False or True, even if earlier graphics were already marked for
        ''' tiling. In automatic mode a graphics layer hidden at mapScale is marked to tile and also
        ''' marks this layer, while a visible one is marked not to tile. forceMapScale is passed on
        ''' as the flag that skips the graphics layer's shared-geometry test.
        ''' </summary>
        Protected Overridable Function CheckGraphicTiling(ByVal mapScale As Double, ByVal forceMapScale As Boolean) As Boolean
            Dim blnNeedsTiling As Boolean = False
            For Each mvGraphic As MVGraphicsLayer In Me._lstGraphicLayers
                If mvGraphic.TilingMode = TilingModeEnum.TilingModeNone Then
                    Return False
                ElseIf mvGraphic.TilingMode = TilingModeEnum.TilingModeAlways Then
                    Return True
                End If
                If Not mvGraphic.IsLayerVisible(mapScale, forceMapScale) Then
                    mvGraphic.DoTile = True
                    blnNeedsTiling = True
                    Me.DoTile = True
                Else
                    mvGraphic.DoTile = False
                End If
            Next
            Return blnNeedsTiling
        End Function

        ''' <summary>
        ''' Each entry is written with a leading comma and the first comma is cut off at the end, so
        ''' "InLegend:false" comes out without a leading separator.
        ''' </summary>
        Protected Overridable Function GetJSSettingsAsList() As String
            Dim sb As New System.Text.StringBuilder
            If Not Me.IsLayerPartOfLegend Then
                sb.Append(",InLegend:false")
            End If
            If Legend IsNot Nothing AndAlso Not Legend.IsTurnedOn Then
                sb.Append(",TurnedOn:false")
            End If
            If Not Me.IsLayerVisible Then
                sb.Append(",Visible:false")
            End If
            ' Untiled non-feature layers report their own type text. Feature layers always report
            ' TileLayer, as do tiled layers other than raster catalogs; tiled raster catalogs
            ' report GroupLayer.
            If Not Me.DoTile And Not Me.LayerType = LayerTypeEnum.LayerTypeFeature Then
                sb.Append(",Layertype:""" & StringHelpers.GetLayerTypeAsText(Me.LayerType) & """")
            ElseIf Me.LayerType = LayerTypeEnum.LayerTypeRasterCatalog Then
                sb.Append(",Layertype:""GroupLayer""")
            Else
                sb.Append(",Layertype:""TileLayer""")
            End If
            If Me.LayerType = LayerTypeEnum.LayerTypeGroup And Me.HasGraphicsLayer Then
                ' Group layers that have graphics name txt0 as the graphics ID suffix for the
                ' client.
                sb.Append(",TxtIds:""txt0""")
            End If
            If sb.Length > 0 Then
                Return sb.ToString.Substring(1)
            Else
                Return String.Empty
            End If
        End Function

        Protected Sub CorrectGeometry(ByVal objElement As ESRI.ArcGIS.Carto.IElement, ByVal objClipGeometry As ESRI.ArcGIS.Geometry.IGeometry)
            ' Clips an element's geometry to objClipGeometry and writes it back, leaving locked
            ' elements and a Nothing clip alone. Any failure is swallowed and the write-back is
            ' skipped.
            If objClipGeometry IsNot Nothing And Not objElement.Locked Then
                Try
                    Dim objGeometry As ESRI.ArcGIS.Geometry.IGeometry = objElement.Geometry
                    CorrectGeometry(objGeometry, objClipGeometry)
                    objElement.Geometry = objGeometry
                Catch ex As Exception
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Simplifies the geometry in place, then replaces it with its intersection with the clip,
        ''' using the output dimension of its type: 0 for points and multipoints, 2 for polygons,
        ''' envelopes and rings, 3 for multipatches, none for geometry bags, and 1 for everything
        ''' else such as polylines. A failed intersection keeps the simplified input. A Nothing or
        ''' empty geometry, or no clip, leaves the reference unchanged.
        ''' </summary>
        Protected Sub CorrectGeometry(ByRef objGeometry As ESRI.ArcGIS.Geometry.IGeometry, ByVal objClipGeometry As ESRI.ArcGIS.Geometry.IGeometry)
            If objClipGeometry IsNot Nothing AndAlso objGeometry IsNot Nothing AndAlso Not objGeometry.IsEmpty Then
                Dim topoOperator As ESRI.ArcGIS.Geometry.ITopologicalOperator = CType(objGeometry, ESRI.ArcGIS.Geometry.ITopologicalOperator)
                topoOperator.Simplify()
                Try
                    Select Case objGeometry.GeometryType
                        Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryMultipoint
                            objGeometry = topoOperator.Intersect(objClipGeometry, ESRI.ArcGIS.Geometry.esriGeometryDimension.esriGeometry0Dimension)
                        Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryEnvelope, _
                             ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryRing
                            objGeometry = topoOperator.Intersect(objClipGeometry, ESRI.ArcGIS.Geometry.esriGeometryDimension.esriGeometry2Dimension)
                        Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryMultiPatch
                            objGeometry = topoOperator.Intersect(objClipGeometry, ESRI.ArcGIS.Geometry.esriGeometryDimension.esriGeometry3Dimension)
                        Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryBag
                            objGeometry = topoOperator.Intersect(objClipGeometry, ESRI.ArcGIS.Geometry.esriGeometryDimension.esriGeometryNoDimension)
                        Case Else
                            objGeometry = topoOperator.Intersect(objClipGeometry, ESRI.ArcGIS.Geometry.esriGeometryDimension.esriGeometry1Dimension)
                    End Select
                Catch ex As Exception
                End Try
            End If
        End Sub

#End Region

#Region "Private"
        Private Sub DefineCredits()
            _strCredits = String.Empty
            If Me.Layer IsNot Nothing Then
                Dim layerExtensions As ESRI.ArcGIS.Carto.ILayerExtensions = TryCast(Me.Layer, ESRI.ArcGIS.Carto.ILayerExtensions)
                If layerExtensions IsNot Nothing Then
                    For i As Integer = 0 To layerExtensions.ExtensionCount - 1
                        If TypeOf layerExtensions.Extension(i) Is ESRI.ArcGIS.Carto.IServerLayerExtension Then
                            Dim serverProps As ESRI.ArcGIS.esriSystem.IPropertySet = CType(layerExtensions.Extension(i), ESRI.ArcGIS.Carto.IServerLayerExtension).ServerProperties
                            Dim objNames As Object = Nothing
                            Dim objValues As Object = Nothing
                            serverProps.GetAllProperties(objNames, objValues)
                            If objNames Is Nothing Or objValues Is Nothing Then Exit For
                            Dim strNames() As String = CType(objNames, String())
                            Dim arrValues() As Object = CType(objValues, Object())
                            For j As Integer = 0 To UBound(strNames)
                                If UCase(strNames(j)) = UCase("CopyrightText") Then
                                    _strCredits = arrValues(j).ToString
                                    Exit Sub
                                End If
                            Next
                        End If
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Feature layers report labels when ArcGIS annotation display is on; label layers always
        ''' do.
        ''' </summary>
        Private Function HasLabels() As Boolean
            Select Case Me.LayerType
                Case LayerTypeEnum.LayerTypeFeature
                    Return CType(CType(Me, MVFeatureLayer).Layer, ESRI.ArcGIS.Carto.IGeoFeatureLayer).DisplayAnnotation
                Case LayerTypeEnum.LayerTypeLabel
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        ''' <summary>
        ''' Unlike IsLayerVisible, this clears the stored visibility flag for a scale outside the
        ''' range, so the layer stays hidden for later scale-free checks. NaN leaves the flag alone.
        ''' </summary>
        Private Sub UpdateVisibility(ByVal dblMapScale As Double)
            If Not Double.IsNaN(dblMapScale) Then
                If dblMapScale < Me.MaximumScale Then _blnDoLayerVisible = False
                If dblMapScale > Me.MinimumScale Then _blnDoLayerVisible = False
            End If
        End Sub

        ''' <summary>
        ''' Without valid map units the scale stays NaN, so only the legend, shared-geometry, active
        ''' and stored-flag checks choose between "inline" and "none".
        ''' </summary>
        Private Function GetDisplayParameter(ByVal objMvProject As MVProject) As String
            Dim dblMapScale As Double = Double.NaN
            If objMvProject.HasValidMapUnits Then
                ' The initial map scale only decides the display value and does not change the
                ' stored visibility.
                dblMapScale = objMvProject.GetInitialMapScale()
            End If
            Dim strDisplay As String = "inline"
            If Not Me.IsLayerVisible(dblMapScale, False) Then
                strDisplay = "none"
            End If
            Return strDisplay
        End Function
#End Region

#Region "Enums"
        Public Enum SymbolStyles
            SymbolStyleColor
            SymbolStyleSize
        End Enum

        Public Enum CanTypes
            CanNot = 0
            Can = 1
            Must = 2
        End Enum

#End Region

#Region "Captions, Messages and Codeparts"
        ''' <summary>
        ''' Invalid layers read nothing. For every valid layer IOHelpers first fills properties from
        ''' the element. Only active layers then read subclass data through DoDeSerialize and their
        ''' legend settings, and reapply the ArcGIS scale limits, which can only narrow the range.
        ''' </summary>
        Friend Overridable Sub DeSerialize(ByVal rootEle As XElement)
            If Not Me.Valid Then Return
            IOHelpers.DoDeSerialize(Me, rootEle)
            If Me.IsActiveAndValid Then
                DoDeSerialize(rootEle)
                If Legend IsNot Nothing Then Legend.DeSerialize(rootEle)
                DefineMinAndMaxZoomScale()
            End If
        End Sub

        ''' <summary>
        ''' Hook for subclasses; the base class reads nothing extra.
        ''' </summary>
        Friend Overridable Sub DoDeSerialize(ByVal rootEle As XElement)
        End Sub

        ''' <summary>
        ''' Invalid layers write nothing. The element id joins the prefixed ID and the lowercase
        ''' name, e.g. "th12_roads". Inactive layers write only DoLayerInOverview, plus their full
        ''' properties when they are tiled servers. Active layers write their properties, subclass
        ''' data and legend.
        ''' </summary>
        Friend Overridable Sub Serialize(ByVal xmlWriter As XmlWriter)
            If Not Me.Valid Then Return
            xmlWriter.WriteStartElement("Layer")
            xmlWriter.WriteAttributeString("id", Me.ID & "_" & Me.Name.ToLower)
            xmlWriter.WriteAttributeString("type", Me.LayerType.ToString)
            If Not Me.IsActiveAndValid Then
                'Remark: This is need because Groupdata that will be changed by OL
                If Me.LayerType = LayerTypeEnum.LayerTypeTiledServer Then
                    IOHelpers.DoSerialize(Me, xmlWriter)
                    DoSerialize(xmlWriter)
                End If
                xmlWriter.WriteElementString("DoLayerInOverview", Me.DoLayerInOverview.ToString)
            Else
                IOHelpers.DoSerialize(Me, xmlWriter)
                DoSerialize(xmlWriter)
                If Legend IsNot Nothing Then Legend.Serialize(xmlWriter)
            End If
            ' Group layers leave the Layer element open; its end tag has to be written by other
            ' code after this returns for the document to be well formed.
            If Me.LayerType <> LayerTypeEnum.LayerTypeGroup Then xmlWriter.WriteEndElement()
            xmlWriter.Flush()
        End Sub

        ''' <summary>
        ''' Hook for subclasses; the base class writes nothing extra.
        ''' </summary>
        Friend Overridable Sub DoSerialize(ByVal xmlWriter As XmlWriter)
        End Sub

#End Region
    End Class
End Namespace

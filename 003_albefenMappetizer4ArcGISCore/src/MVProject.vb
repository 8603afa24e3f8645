' Holds one web-map export project built from an ArcMap document. It tracks the focus map, a list
' of exportable layers, a separate list of tile-server background layers, data graphs, page
' templates and tool settings. The constructor wires everything to the document's focus map, and
' AddLayer, AddBaseLayer, AddGraph and AddToFullextent fill the project. Update must then run
' before output to recompute window proportions, extents, per-layer flags, shared-layer wrappers
' and mashup layers. Several Has* flags only move from False to True through their setters, and
' ResetLayerSettings at the start of Update is what clears them. Serialize and DeSerialize write
' and read the settings as XML, and reading applies saved values only to layers and graphs that
' already exist.
Imports System.Globalization
Imports System.Reflection
Imports System.Xml
Imports System.IO
Imports System.Collections.ObjectModel
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ArcMapUI
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Templates
Imports albefen.Mappetizer4ArcGIS.Core.Tools
Imports albefen.Mappetizer4ArcGIS.Core.Datagraphs
Imports albefen.Mappetizer4ArcGIS.Core.Symbols
Imports albefen.Mappetizer4ArcGIS.Core.Coretools

''' <summary>
''' Constructed only from inside the assembly, around one open ArcMap document; most members read
''' the map or lists set up by the constructor, so they assume a non-null document was passed.
''' </summary>
Public Class MVProject
#Region "Class Data"
	''' <summary>
	''' Divisor for the margin added around the full extent: GetMapSurround returns FullExtent.Width
	''' / 40, so a 4000-unit-wide extent gets a 100-unit surround.
	''' </summary>
	Private Const MapSurround As Integer = 40
	''' <summary>
	''' Returned by ScreenScaleFactor and used as a factor in GetInitialMapScale.
	''' </summary>
	Private Const ScreenScaleConstant As Double = 33.93
	Private _blnHasChartShadow As Boolean = False
	Private _blnHasDescriptions As Boolean = False
	Private _blnHasGpxLayer As Boolean = False
	Private _blnHasClusterSymbolic As Boolean = False
	Private _blnHasHyperlinks As Boolean = False
	''' <summary>
	''' Starts True; only assembly code can change it, through the Friend setter of IsInDemoMode.
	''' </summary>
	Private _blnIsInDemoMode As Boolean = True
	Private _blnHasIdentifies As Boolean = False
	Private _blnHasIdentifiesAsChart As Boolean = False
	Private _blnHasOpacitySlider As Boolean = False
	Private _blnHasTiledLayers As Boolean = False
	Private _blnHasTooltips As Boolean = False
	Private _blnHasTable As Boolean = False
	Private _blnHasTableRelates As Boolean = False
	Private _blnHasOptimizedRasters As Boolean = False
	Private _blnUseWikipediaService As Boolean = False
	Private _intRasterFormat As RasterFormatEnum
	''' <summary>
	''' _lngMinZoom and _lngMaxZoom are the stored scale bounds; the MaximumScale and MinimumScale
	''' getters hand them out swapped or not depending on HasValidMapUnits, and DeSerialize keeps
	''' _lngMinZoom no larger than _lngMaxZoom.
	''' </summary>
	Private _lngMinZoom As Long
	Private _lngMaxZoom As Long
	Private _lstValidationMessages As List(Of ValidationMessage)
	''' <summary>
	''' Exported layers in output order; Update inserts mashup layers at index 0, and the auto-combo
	''' steps replace feature layers in place with def-query wrappers.
	''' </summary>
	Private _lstLayers As List(Of MVLayer)
	Private _lstDataGraphs As List(Of MVGraph)
	''' <summary>
	''' Background tile-server layers, kept apart from _lstLayers; entries are added only by
	''' AddBaseLayer and DeSerialize, and both add MVMapTileServer objects.
	''' </summary>
	Private _lstBackLayers As List(Of MVLayer)
	''' <summary>
	''' For each inactive or invalid layer passed to AddLayer, receives the index that layer takes
	''' in _lstLayers.
	''' </summary>
	Private _lstInActiveLayerIds As Stack(Of Integer)

	Private _lstSvgFolders As Dictionary(Of ExportPathEnum, String)
	Private _objBookmarks As BookmarkTool
	Private _objCssStyles As CSSStyles
	''' <summary>
	''' Union of the envelopes passed to AddToFullextent; while it is Nothing, Extent and FullExtent
	''' fall back to the map's current view.
	''' </summary>
	Private _objFExtent As IEnvelope = Nothing
	Private _objGazetteer As GazetteerTool
	Private _objParcelSearch As ParcelSearchTool
	Private _objMap As IMap
	Private _objMxDocument As IMxDocument
	Private _objOverview As OverviewTool
	''' <summary>
	''' _objOutExtent and _objViewboxExtent are computed by CreateExtents during Update and stay
	''' Nothing until the first Update.
	''' </summary>
	Private _objOutExtent As MVRectangle
	Private _objQuery As QueryTool
	Private _objSiteinfo As SiteInfoTool
	Private _objScalingTool As ScalingTool
	''' <summary>
	''' Intersects filter on the map's clip geometry, built only in the constructor; SpatialFilter
	''' hands out clones of it.
	''' </summary>
	Private _objSpatialQuery As ISpatialFilter
	Private _objTemplateDojo As TemplateDojo
	Private _objTemplateLegend As TemplateLegend
	Private _objTemplateMain As TemplateMain
	Private _objTemplateMap As TemplateMap
	Private _objTemplateToolbar As TemplateToolbar
	Private _objViewboxExtent As MVRectangle
	''' <summary>
	''' Created only for Web Mercator maps, so WebServices can be Nothing and callers check for it.
	''' </summary>
	Private _objWebServiceTool As WebServiceTool
	Private _objZoomToTool As ZoomToTool
	Private _objSharedLayersTool As SharedLayersTool
	Private _objDatabaseSettings As DatabaseTool = Nothing
	Private _objRasterSettings As RasterSettings = Nothing
	''' <summary>
	''' Extent read from a project file; the Extent property returns it only while StoreExtent is
	''' True.
	''' </summary>
	Private _objStoredExtent As IEnvelope = Nothing
	Private _strBingMapKey As String = String.Empty
#End Region 'Class Data
#Region "Events"
	Public Event WorkTextEvent(ByVal message As String, ByVal isIndeterminate As Boolean)
	Public Event ProgressEvent(ByVal message As String, ByVal percentStep As Integer)
#End Region 'Events
#Region "Constructor"
	''' <summary>
	''' All initialization sits inside the null check, so with no document every field keeps its
	''' declared default.
	''' </summary>
	Friend Sub New(ByVal iniDocument As IMxDocument)
		If Not iniDocument Is Nothing Then
			'initialize project flags
			_objMxDocument = iniDocument
			' The focus map is captured once here and every later map query goes through it.
			_objMap = _objMxDocument.FocusMap
			Me.Language = Constants.CurrentLanguage(False)
			Me.ServerScripting = "php"
			Me.Precision = 3
			Me.NormalizeFactor = 1.0
			Me.BackgroundGroupID = "thBl"
			_intRasterFormat = RasterFormatEnum.Png
			' The default output folder is a Mappetizer subfolder of the user's Documents folder;
			' DeSerialize may replace it.
			Me.ExportPath = Path.Combine(My.Computer.FileSystem.SpecialDirectories.MyDocuments, "Mappetizer")
			_lstValidationMessages = New List(Of ValidationMessage)
			_objStoredExtent = Nothing
			Me.StoreExtent = False
			'initialize layer objects
			_lstLayers = New List(Of MVLayer)
			_lstBackLayers = New List(Of MVLayer)
			_lstInActiveLayerIds = New Stack(Of Integer)
			_lstDataGraphs = New List(Of MVGraph)

			'whichever object that needs a map object
			'etc. will be initialized using a point to the map object
			'that way changes to the map object are transfered to the 
			'sub objects
			_objCssStyles = New CSSStyles()
			_objTemplateMain = New TemplateMain()
			_objTemplateMap = New TemplateMap()
			_objTemplateDojo = New TemplateDojo()
			_objTemplateLegend = New TemplateLegend()
			' The toolbar template here and the raster settings below are handed this project
			' instance.
			_objTemplateToolbar = New TemplateToolbar(Me)
			'TOOLS
			_objGazetteer = New GazetteerTool()
			_objParcelSearch = New ParcelSearchTool()
			_objSiteinfo = New SiteInfoTool()
			_objOverview = New OverviewTool()
			_objQuery = New QueryTool()
			_objZoomToTool = New ZoomToTool()
			_objDatabaseSettings = New DatabaseTool()
			_objRasterSettings = New RasterSettings(Me)
			_objSharedLayersTool = New SharedLayersTool()
			' Only a map with a non-empty clip geometry gets a spatial filter; otherwise
			' SpatialFilter returns Nothing.
			If Not _objMap.ClipGeometry Is Nothing Then
				If Not _objMap.ClipGeometry.IsEmpty Then
					If Not _objMap.ClipGeometry Is Nothing Then
						_objSpatialQuery = New SpatialFilterClass()
						_objSpatialQuery.Geometry = _objMap.ClipGeometry
						_objSpatialQuery.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
					End If
				End If
			End If
			'set zoomlevel maximum
			ResetScaleRange()
			'The following set the default values for TitleText for title content
			'When connecting the actual properties use the doc title for the TitleText.Text
			_objTemplateMain.TitleText = Me.Name
			_objTemplateMain.TitleSubText = String.Empty
			_objTemplateMain.TitleImagePath = String.Empty
			'Now set the Scaling tool's initial appearance
			'Switch between scales and ratio based on MapUnits
			Dim boolIsWebMercator As Boolean = True
			' The flag stays True for every map except a Web Mercator map zoomed out beyond
			' 1:5,000,000. For example, a Web Mercator map at scale 8,000,000 passes False to the
			' scaling tool, and a map in any other projection passes True.
			If AOHelpers.IsWebMercator(Me) AndAlso _objMap.MapScale > 5000000 Then
				boolIsWebMercator = False
			End If
			Dim boolHasValidMapUnits As Boolean = True
			' Decimal-degree distance units count as unusable even when the map units are valid,
			' so the scaling tool is told the units cannot serve for distances.
			If Not Me.HasValidMapUnits = True Or Me.DistanceUnits = esriUnits.esriDecimalDegrees Then
				boolHasValidMapUnits = False
			End If
			_objScalingTool = New ScalingTool(boolHasValidMapUnits, boolIsWebMercator)
			' Scale bar width is 30 percent of the map window width, e.g. 300 for a 1000-wide
			' window; Update recomputes it after the window size is corrected.
			_objScalingTool.Width = CInt(Me.MapTemplate.MapWindowSize.Width * 0.3)
			' The map's spatial bookmarks and its spatial reference are passed to the bookmark
			' tool together.
			Dim objEnumSpatialBookmark As IEnumSpatialBookmark = DirectCast(_objMap, IMapBookmarks).Bookmarks
			_objBookmarks = New BookmarkTool(objEnumSpatialBookmark, SpatialReference)
			' Under the same condition as the scaling tool flag, measuring and coordinate display
			' are switched off.
			If Not Me.HasValidMapUnits = True Or Me.DistanceUnits = esriUnits.esriDecimalDegrees Then
				Me.ToolbarTemplate.ShowMeasurement = False
				Me.ToolbarTemplate.ShowCoordinates = False
			End If
			If AOHelpers.IsWebMercator(Me) Then _objWebServiceTool = New WebServiceTool()
			' Decimal-degree maps are excluded even though HasValidMapUnits() reports them
			' invalid, so only unknown or point map units produce this warning.
			If Not Me.HasValidMapUnits = True And Not Me.MapUnits = esriUnits.esriDecimalDegrees Then
				Dim objValidationMessage As New ValidationMessage
				objValidationMessage.ValidationType = ValidationTypeEnum.ValidationWarning
				objValidationMessage.Message = String.Format("{0}", My.Resources.Strings.MVProject_NoValidMapUnits)
				Me.ValidationMessages.Add(objValidationMessage)
			End If
		End If
	End Sub
#End Region 'Constructor
#Region "Properties"
	Friend ReadOnly Property BingMapKey() As String
		Get
			Return _strBingMapKey
		End Get
	End Property
	Public Property StoreExtent() As Boolean
	Public Property Precision() As Integer
	Friend Property AddressMarkerRadius() As Double
	Public ReadOnly Property DatabaseSettings() As DatabaseTool
		Get
			Return _objDatabaseSettings
		End Get
	End Property
	Public ReadOnly Property RasterSettings() As RasterSettings
		Get
			Return _objRasterSettings
		End Get
	End Property
	Friend ReadOnly Property ArcGisHook() As IMxDocument
		Get
			Return _objMxDocument
		End Get
	End Property
	''' <summary>
	''' Wraps the live list read-only, so background layers added later show through an earlier
	''' returned collection.
	''' </summary>
	Public ReadOnly Property BackgroundLayers() As ReadOnlyCollection(Of MVLayer)
		Get
			Return New ReadOnlyCollection(Of MVLayer)(_lstBackLayers)
		End Get
	End Property
	Friend Property BackgroundGroupID() As String
	Public ReadOnly Property Bookmarks() As BookmarkTool
		Get
			Return _objBookmarks
		End Get
	End Property
	''' <summary>
	''' Empty when the document does not expose IDocumentInfo2.
	''' </summary>
	Public ReadOnly Property Credits() As String
		Get
			Dim sCredits As String
			Dim DocumentInfo As IDocumentInfo2 = TryCast(_objMxDocument, IDocumentInfo2)
			If Not DocumentInfo Is Nothing Then
				sCredits = DocumentInfo.Credits
			Else
				sCredits = String.Empty
			End If
			Return sCredits
		End Get
	End Property

	Friend ReadOnly Property CSSStyles() As CSSStyles
		Get
			Return _objCssStyles
		End Get
	End Property
	''' <summary>
	''' Default indexed property. True returns the project's own list, so changes made through it
	''' change the project. False returns a new list holding only graphs that are both activated and
	''' valid.
	''' </summary>
	Default Public ReadOnly Property DataGraphs(ByVal allGraphs As Boolean) As List(Of MVGraph)
		Get
			Dim lstDataGraphs As List(Of MVGraph)
			If allGraphs Then
				lstDataGraphs = _lstDataGraphs
			Else
				lstDataGraphs = _lstDataGraphs.FindAll(Function(l As MVGraph) l.IsActivated And l.Valid)
			End If
			Return lstDataGraphs
		End Get
	End Property
	Friend Property DoAddressMarkerScale() As Boolean
	<System.Xml.Serialization.XmlIgnore()> Public Property DocumentPath() As String
	Public ReadOnly Property DojoTemplate() As TemplateDojo
		Get
			Return _objTemplateDojo
		End Get
	End Property
	<System.Xml.Serialization.XmlIgnore()> Public Property ExportPath() As String
	''' <summary>
	''' A stored extent wins while StoreExtent is on. Otherwise the current view is used, unless no
	''' tile server is active and the accumulated full extent is both narrower and shorter than the
	''' view. For example, a 500 by 300 full extent inside a 1000 by 800 view returns the full
	''' extent.
	''' </summary>
	Friend ReadOnly Property Extent() As IEnvelope
		Get
			If StoreExtent And Not _objStoredExtent Is Nothing Then
				Return _objStoredExtent
			Else
				Dim objCurrentExtent As IEnvelope = CType(_objMap, IActiveView).Extent
				If HasMapTileServers(True) Or _objFExtent Is Nothing Then
					Return objCurrentExtent
				Else
					If _objFExtent.Width < objCurrentExtent.Width And _objFExtent.Height < objCurrentExtent.Height Then
						Return _objFExtent
					Else
						Return objCurrentExtent
					End If
				End If
			End If
		End Get
	End Property
	'Full extent of all the layers in project document
	Friend ReadOnly Property FullExtent() As IEnvelope
		Get
			' With active tile servers, the view replaces the accumulated extent whenever the view
			' is wider or taller, so the result covers at least the visible area; with no
			' accumulated extent this falls back to Extent.
			If Not _objFExtent Is Nothing Then
				If HasMapTileServers(True) Then
					Dim objCurrentExtent As IEnvelope = Extent
					If _objFExtent.Width < objCurrentExtent.Width Or _objFExtent.Height < objCurrentExtent.Height Then
						Return objCurrentExtent
					Else
						Return _objFExtent
					End If
				Else
					Return _objFExtent
				End If
			Else
				Return Extent
			End If
		End Get
	End Property
	''' <summary>
	''' Outer envelope from the last CreateExtents run, surround included; Nothing before Update.
	''' </summary>
	Friend ReadOnly Property FullExtentWithBoundary() As MVRectangle
		Get
			Return _objOutExtent
		End Get
	End Property

	Public ReadOnly Property Gazetteer() As GazetteerTool
		Get
			Return _objGazetteer
		End Get
	End Property

	Public ReadOnly Property ParcelSearch() As ParcelSearchTool
		Get
			Return _objParcelSearch
		End Get
	End Property
	Friend Property GpxDataName() As String
	Friend ReadOnly Property HasChartShadow() As Boolean
		Get
			Return _blnHasChartShadow
		End Get
	End Property
	Friend ReadOnly Property HasOpacitySlider() As Boolean
		Get
			Return _blnHasOpacitySlider
		End Get
	End Property
	''' <summary>
	''' This setter, like the other one-way setters below, only moves the flag from False to True.
	''' Passing False later has no effect, which is why ResetLayerSettings clears the backing field
	''' directly.
	''' </summary>
	Friend Property HasClusterSymbolic() As Boolean
		Get
			Return _blnHasClusterSymbolic
		End Get
		Set(value As Boolean)
			If Not _blnHasClusterSymbolic Then _blnHasClusterSymbolic = value
		End Set
	End Property
	''' <summary>
	''' Counts only graphs that are activated and valid.
	''' </summary>
	Friend ReadOnly Property HasDatagraphs() As Boolean
		Get
			Return Me.DataGraphs(False).Count > 0
		End Get
	End Property
	Friend Property HasOptimizedRasters() As Boolean
		Get
			Return _blnHasOptimizedRasters
		End Get
		Set(value As Boolean)
			If Not _blnHasOptimizedRasters Then _blnHasOptimizedRasters = value
		End Set
	End Property
	Friend Property HasDescriptions() As Boolean
		Get
			Return _blnHasDescriptions
		End Get
		Set(value As Boolean)
			If Not _blnHasDescriptions Then _blnHasDescriptions = value
		End Set
	End Property
	''' <summary>
	''' Unlike the one-way flags, this setter applies both True and False. It rebuilds the GPX layer
	''' in the list and forces the tooltip flag to the same value, bypassing the HasTooltips setter.
	''' </summary>
	Friend Property HasGpxLayers() As Boolean
		Get
			Return _blnHasGpxLayer
		End Get
		Set(value As Boolean)
			ManageGpxLayer(value)
			_blnHasGpxLayer = value
			_blnHasTooltips = value
		End Set
	End Property
	Friend Property HasArcMapAttributeHyperlinks() As Boolean
		Get
			Return _blnHasHyperlinks
		End Get
		Set(value As Boolean)
			If Not _blnHasHyperlinks Then _blnHasHyperlinks = value
		End Set
	End Property
	''' <summary>
	''' With withRouting True, an active routing web service alone makes this True; the
	''' parameterless overload passes True.
	''' </summary>
	Friend Overloads ReadOnly Property HasIdentifies(ByVal withRouting As Boolean) As Boolean
		Get
			If withRouting Then
				If Not WebServices Is Nothing AndAlso WebServices.Contains(WebServiceTypeEnum.WebServiceTypeRouting) Then
					Return True
				End If
			End If
			Return _blnHasIdentifies
		End Get
	End Property
	Friend Overloads ReadOnly Property HasIdentifies() As Boolean
		Get
			Return Me.HasIdentifies(True)
		End Get
	End Property
	Friend ReadOnly Property HasIdentifiesAsChart() As Boolean
		Get
			Return _blnHasIdentifiesAsChart
		End Get
	End Property
	Friend ReadOnly Property HasLogo() As Boolean
		Get
			If Not String.IsNullOrEmpty(Me.SiteInfo.LogoPath) Then Return True
			Return False
		End Get
	End Property
	''' <summary>
	''' Only active and valid raster or raster catalog layers count.
	''' </summary>
	Public ReadOnly Property HasRasterLayers() As Boolean
		Get
			Return _lstLayers.Exists(Function(l As MVLayer) If(l.IsActiveAndValid = False, False, If(l.LayerType = LayerTypeEnum.LayerTypeRaster Or l.LayerType = LayerTypeEnum.LayerTypeRasterCatalog, True, False)))
		End Get
	End Property
	''' <summary>
	''' With onlyActive False, background layers marked for the overview count even when they are
	''' inactive.
	''' </summary>
	Friend Overloads ReadOnly Property HasMapTileServers(ByVal onlyActive As Boolean) As Boolean
		Get
			If onlyActive Then
				Return _lstBackLayers.Exists(Function(l As MVLayer) If(l.IsActiveAndValid = True, True, False))
			Else
				Return _lstBackLayers.Exists(Function(l As MVLayer) If(l.IsActiveAndValid = True Or l.DoLayerInOverview = True, True, False))
			End If
		End Get
	End Property
	Friend ReadOnly Property HasBingMaps() As Boolean
		Get
			Return _lstBackLayers.Exists(Function(l As MVLayer) If(l.LayerType = LayerTypeEnum.LayerTypeBingMap And l.IsActiveAndValid = True, True, False))
		End Get
	End Property
	Friend ReadOnly Property HasEsriMaps() As Boolean
		Get
			Return _lstBackLayers.Exists(Function(l As MVLayer) If(l.LayerType = LayerTypeEnum.LayerTypeArcGISOnline And l.IsActiveAndValid = True, True, False))
		End Get
	End Property
	''' <summary>
	''' Any non-zero reference scale on the map counts.
	''' </summary>
	Public ReadOnly Property HasReferenceScale() As Boolean
		Get
			Return Not (_objMap.ReferenceScale = 0)
		End Get
	End Property
	Friend Property HasTables() As Boolean
		Get
			Return _blnHasTable
		End Get
		Set(value As Boolean)
			If Not _blnHasTable Then _blnHasTable = value
		End Set
	End Property
	Friend Property HasTableRelates() As Boolean
		Get
			Return _blnHasTableRelates
		End Get
		Set(value As Boolean)
			If Not _blnHasTableRelates Then _blnHasTableRelates = value
		End Set
	End Property
	Friend Property HasTooltips() As Boolean
		Get
			Return _blnHasTooltips
		End Get
		Set(value As Boolean)
			If Not _blnHasTooltips Then _blnHasTooltips = value
		End Set
	End Property
	Public Overloads ReadOnly Property HasWebService() As Boolean
		Get
			If Not WebServices Is Nothing AndAlso WebServices.IsActivated Then
				Return True
			Else
				Return False
			End If
		End Get
	End Property
	Public Overloads ReadOnly Property HasWebService(ByVal webServiceType As WebServiceTypeEnum) As Boolean
		Get
			If Me.HasWebService Then
				Return Me.WebServices.Contains(webServiceType)
			Else
				Return False
			End If
		End Get
	End Property
	''' <summary>
	''' The parameterless form treats decimal degrees as invalid, while passing True accepts them;
	''' unknown units, points and a missing map are invalid either way.
	''' </summary>
	Public Overloads ReadOnly Property HasValidMapUnits() As Boolean
		Get
			Return Me.HasValidMapUnits(False)
		End Get
	End Property
	Public Overloads ReadOnly Property HasValidMapUnits(ByVal withDecimalDegrees As Boolean) As Boolean
		Get
			If Not _objMap Is Nothing Then
				If Not withDecimalDegrees And _objMap.MapUnits = esriUnits.esriDecimalDegrees Then
					Return False
				Else
					If _objMap.MapUnits = esriUnits.esriUnknownUnits Or _objMap.MapUnits = esriUnits.esriPoints Then
						Return False
					Else
						Return True
					End If
				End If
			Else
				Return False
			End If
		End Get
	End Property
	Friend Property HasWmsLayers() As Boolean
	<System.Xml.Serialization.XmlIgnore()> Public Property HasWmtsLayers() As Boolean
	Friend ReadOnly Property HyperlinkBase() As String
		Get
			' DirectCast requires the document to implement IDocumentInfo; otherwise the cast
			' throws.
			Return DirectCast(_objMxDocument, IDocumentInfo).HyperlinkBase
		End Get
	End Property
	Public Property IsInDemoMode() As Boolean
		Get
			Return _blnIsInDemoMode
		End Get
		Friend Set(value As Boolean)
			_blnIsInDemoMode = value
		End Set
	End Property
	''' <summary>
	''' Valid when an active tile-server background exists, or failing that, when at least one layer
	''' is active and valid.
	''' </summary>
	Public ReadOnly Property IsValid() As Boolean
		Get
			Dim boolIsValid As Boolean = False
			If Me.BackgroundLayers.Count > 0 Then boolIsValid = Me.HasMapTileServers(True)
			If boolIsValid = False Then Return _lstLayers.FindAll(Function(l As MVLayer) l.IsActiveAndValid = True).Count > 0
			Return boolIsValid
		End Get
	End Property
	Public Overloads Property Language() As String
	''' <summary>
	''' With full True, the two-letter Language code is matched against the specific cultures and
	''' the first matching culture name is returned. With no match, or with full False, the stored
	''' code comes back unchanged.
	''' </summary>
	Public Overloads ReadOnly Property Language(ByVal full As Boolean) As String
		Get
			If full Then
				For Each objCultureInfo As CultureInfo In System.Globalization.CultureInfo.GetCultures(CultureTypes.SpecificCultures)
					If objCultureInfo.TwoLetterISOLanguageName = Me.Language Then
						Return objCultureInfo.Name
					End If
				Next
				Return Me.Language
			Else
				Return Me.Language
			End If
		End Get
	End Property

	''' <summary>
	''' Graphics layers are left out; Serialize writes this list, so graphics layers never reach the
	''' project file.
	''' </summary>
	Public Overloads ReadOnly Property Layers() As ReadOnlyCollection(Of MVLayer)
		Get
			Return Me.Layers(False)
		End Get
	End Property
	Public Overloads ReadOnly Property Layers(ByVal withGraphicLayers As Boolean) As ReadOnlyCollection(Of MVLayer)
		Get
			If withGraphicLayers Then
				Return New ReadOnlyCollection(Of MVLayer)(_lstLayers)
			Else
				Return New ReadOnlyCollection(Of MVLayer)(_lstLayers.FindAll(Function(l As MVLayer) l.LayerType <> LayerTypeEnum.LayerTypeGraphics))
			End If
		End Get
	End Property
	''' <summary>
	''' Filters on IsActive only, not on validity; LayerTypeAllTypes skips the type test.
	''' </summary>
	Public Overloads ReadOnly Property Layers(ByVal layerType As LayerTypeEnum, ByVal onlyActive As Boolean) As ReadOnlyCollection(Of MVLayer)
		Get
			If onlyActive Then
				If layerType = LayerTypeEnum.LayerTypeAllTypes Then
					Return New ReadOnlyCollection(Of MVLayer)(_lstLayers.FindAll(Function(l As MVLayer) l.IsActive = True))
				Else
					Return New ReadOnlyCollection(Of MVLayer)(_lstLayers.FindAll(Function(l As MVLayer) l.LayerType = layerType And l.IsActive = True))
				End If
			Else
				If layerType = LayerTypeEnum.LayerTypeAllTypes Then
					Return New ReadOnlyCollection(Of MVLayer)(_lstLayers)
				Else
					Return New ReadOnlyCollection(Of MVLayer)(_lstLayers.FindAll(Function(l As MVLayer) l.LayerType = layerType))
				End If
			End If
		End Get
	End Property
	''' <summary>
	''' With recursive True, the search walks into group layers through AddToRecursiveLayerList
	''' instead of returning only top-level entries.
	''' </summary>
	Public Overloads ReadOnly Property Layers(ByVal layerType As LayerTypeEnum, ByVal onlyActive As Boolean, ByVal recursive As Boolean) As ReadOnlyCollection(Of MVLayer)
		Get
			If Not recursive Then
				Return Layers(layerType, onlyActive)
			Else
				Dim lstLayers As New List(Of MVLayer)
				For Each objMVLayer As MVLayer In Me._lstLayers
					AddToRecursiveLayerList(lstLayers, objMVLayer, layerType, onlyActive)
				Next
				Return New ReadOnlyCollection(Of MVLayer)(lstLayers)
			End If
		End Get
	End Property
	Public ReadOnly Property LegendTemplate() As TemplateLegend
		Get
			Return _objTemplateLegend
		End Get
	End Property
	Public ReadOnly Property MainTemplate() As TemplateMain
		Get
			Return _objTemplateMain
		End Get
	End Property
	Public ReadOnly Property MapTemplate() As TemplateMap
		Get
			Return _objTemplateMap
		End Get
	End Property
	''' <summary>
	''' The getter returns _lngMinZoom for maps with valid units and _lngMaxZoom otherwise, while
	''' the setter always writes _lngMinZoom. XmlIgnore keeps Serialize's reflection loop from
	''' writing it, since the scale elements are written by hand.
	''' </summary>
	<System.Xml.Serialization.XmlIgnore()> Public Property MaximumScale() As Long
		'the maximum zoom level for projects
		'min and max zoom are the scale values 
		'that are set for config properties
		'min and max are reversed for zoom levels
		Get
			If Me.HasValidMapUnits Then
				Return _lngMinZoom
			Else
				Return _lngMaxZoom
			End If
		End Get
		Set(value As Long)
			_lngMinZoom = value
		End Set
	End Property

	''' <summary>
	''' Mirror of MaximumScale: the getter switches on HasValidMapUnits and the setter always writes
	''' _lngMaxZoom.
	''' </summary>
	<System.Xml.Serialization.XmlIgnore()> Public Property MinimumScale() As Long
		'the minimum zoom level for projects
		'min and max zoom are the scale values 
		'that are set for config properties
		'min and max are reversed for zoom levels
		Get
			If Me.HasValidMapUnits Then
				Return _lngMaxZoom
			Else
				Return _lngMinZoom
			End If

		End Get
		Set(value As Long)
			_lngMaxZoom = value
		End Set
	End Property
	Public ReadOnly Property Name() As String
		Get
			Return _objMap.Name
		End Get
	End Property
	''' <summary>
	''' Left and top of the outer envelope scaled by NormalizeFactor; needs a prior Update, since
	''' FullExtentWithBoundary is Nothing before it.
	''' </summary>
	Friend ReadOnly Property MapOffset() As MVSize
		Get
			Return New MVSize(Me.FullExtentWithBoundary.Left * Me.NormalizeFactor, Me.FullExtentWithBoundary.Top * Me.NormalizeFactor)
		End Get
	End Property
	Public ReadOnly Property Overview() As OverviewTool
		Get
			Return _objOverview
		End Get
	End Property
	Public Property PictureResizeOnMouseOver() As Boolean
	Friend ReadOnly Property Query() As QueryTool
		Get
			Return _objQuery
		End Get
	End Property
	''' <summary>
	''' Lower-case enum name, e.g. "png" for the constructor's default.
	''' </summary>
	Friend ReadOnly Property RasterFormat() As String
		Get
			Return _intRasterFormat.ToString.ToLower()
		End Get
	End Property
	''' <summary>
	''' Ratio of reference scale to current scale, e.g. reference 1:50,000 at current 1:25,000 gives
	''' 2; unknown units or a zero reference scale give 1.
	''' </summary>
	Friend ReadOnly Property ReferenceScaleRatio() As Double
		Get
			If Not _objMap.MapUnits = esriUnits.esriUnknownUnits And Not _objMap.ReferenceScale = 0 Then
				Return _objMap.ReferenceScale / _objMap.MapScale
			End If
			Return 1.0
		End Get
	End Property
	Public ReadOnly Property ScalingTool() As ScalingTool
		Get
			Return _objScalingTool
		End Get
	End Property
	Friend ReadOnly Property ScreenScaleFactor() As Double
		Get
			Return ScreenScaleConstant
		End Get
	End Property
	Public ReadOnly Property SiteInfo() As SiteInfoTool
		Get
			Return _objSiteinfo
		End Get
	End Property
	''' <summary>
	''' Returns a fresh clone on each call, so callers can change geometry or relation without
	''' touching the stored filter.
	''' </summary>
	Friend ReadOnly Property SpatialFilter() As ISpatialFilter
		Get
			If Not _objSpatialQuery Is Nothing Then
				Return DirectCast(DirectCast(_objSpatialQuery, IClone).Clone, ISpatialFilter)
			Else
				Return Nothing
			End If
		End Get
	End Property
	Friend ReadOnly Property SpatialReference() As ISpatialReference
		Get
			Return _objMap.SpatialReference
		End Get
	End Property
	Public ReadOnly Property ToolbarTemplate() As TemplateToolbar
		Get
			Return _objTemplateToolbar
		End Get
	End Property
	Public Property ServerScripting() As String
	Friend Property NormalizeFactor() As Double
	Public ReadOnly Property DistanceUnits() As esriUnits
		Get
			Return _objMap.DistanceUnits
		End Get
	End Property
	Public ReadOnly Property Description() As String
		Get
			Return _objMap.Description
		End Get
	End Property
	''' <summary>
	''' True when any hover or click interaction with map features is switched on; HasIdentifies
	''' here includes the routing check.
	''' </summary>
	Friend ReadOnly Property NeedsIdentifyButton() As Boolean
		Get
			'here identify (and zoomto) is investigated
			If HasIdentifies Or HasTooltips Or HasArcMapAttributeHyperlinks Or HasClusterSymbolic Or PictureResizeOnMouseOver Or Gazetteer.IsActivated Then
				Return True
			End If
			Return False
		End Get
	End Property
	Public ReadOnly Property ValidationMessages() As List(Of ValidationMessage)
		Get
			Return _lstValidationMessages
		End Get
	End Property
	Friend ReadOnly Property ViewboxExtent() As MVRectangle
		Get
			Return _objViewboxExtent
		End Get
	End Property
	Public ReadOnly Property WebServices() As WebServiceTool
		Get
			Return _objWebServiceTool
		End Get
	End Property
	Friend ReadOnly Property ZoomTo() As ZoomToTool
		Get
			Return _objZoomToTool
		End Get
	End Property
	Public ReadOnly Property SharedLayers() As SharedLayersTool
		Get
			Return _objSharedLayersTool
		End Get
	End Property
	Public ReadOnly Property MapUnits() As esriUnits
		Get
			Return _objMap.MapUnits
		End Get
	End Property
	Friend ReadOnly Property MapUnitsAsText() As String
		Get
			Return AOHelpers.GetUnitAsText(Me.MapUnits)
		End Get
	End Property
#End Region 'Properties
#Region "Methods"
	''' <summary>
	''' Also attached as the handler for active layers' WorkTextEvent in AddLayer, so their messages
	''' surface as the project's event.
	''' </summary>
	Private Sub OnMessaging(ByVal message As String, ByVal isIndeterminate As Boolean)
		RaiseEvent WorkTextEvent(message, isIndeterminate)
	End Sub
	''' <summary>
	''' Attached in AddLayer to active layers' ProgressEvent.
	''' </summary>
	Private Sub OnChangeProgressbar(ByVal message As String, ByVal percentStep As Integer)
		RaiseEvent ProgressEvent(message, percentStep)
	End Sub
	''' <summary>
	''' These two Friend methods let other classes in the assembly raise the project's events.
	''' </summary>
	Friend Sub DoMessaging(ByVal message As String, ByVal isIndeterminate As Boolean)
		OnMessaging(message, isIndeterminate)
	End Sub
	Friend Sub DoChangeProgressbar(ByVal message As String, ByVal percentStep As Integer)
		OnChangeProgressbar(message, percentStep)
	End Sub
	''' <summary>Switches the drawing behavior of replacing raster layers with it's corresponding preview layers in design mode
	'''  This method is used if the desing map has more layers than you wish to be displayed before setting the raster settings until their values are set
	'''  Otherwise the whole designmap would be clutterred up with layers
	''' </summary>
	Public Sub SetMapToDiagram(ByVal enableMapToDiagram As Boolean)
		' Writes an application setting and leaves this project's state untouched.
		My.Settings.MapToDiagram = enableMapToDiagram
	End Sub
	''' <summary>
	''' Returns the first standalone table whose dataset browse name equals strBrowseName. Returns
	''' Nothing when none matches or when the map does not expose standalone tables.
	''' </summary>
	Friend Function FindStandaloneTable(ByVal strBrowseName As String) As ITable
		Dim lstMasterTable As New List(Of ITable)
		Dim pStTabColl As IStandaloneTableCollection
		'try to use standalone tablecollection as it is more robust and might contain all tables
		pStTabColl = TryCast(_objMap, IStandaloneTableCollection)

		If pStTabColl Is Nothing Then Return Nothing

		Dim pStTab As ITable = Nothing
		For i As Integer = 0 To pStTabColl.StandaloneTableCount - 1
			pStTab = CType(pStTabColl.StandaloneTable(i), ITable)

			If CType(pStTab, IDataset).BrowseName = strBrowseName Then
				Return pStTab
			End If
		Next
		Return Nothing
	End Function
	''' <summary>
	''' Graphs must be added before DeSerialize runs, since it only updates graphs already in this
	''' list, matched by name.
	''' </summary>
	Friend Sub AddGraph(ByVal newGraph As MVGraph)
		_lstDataGraphs.Add(newGraph)
	End Sub
	''' <summary>
	''' Tile servers go to the background list and never enter _lstLayers.
	''' </summary>
	Friend Sub AddLayer(ByVal newLayer As MVLayer)
		'base layer
		If TypeOf newLayer Is MVMapTileServer Then
			AddBaseLayer(CType(newLayer, MVMapTileServer))
			Exit Sub
		End If
		' Inactive layers are stored but not listened to. The pushed value is the index the layer
		' is about to get, because Count is read before Add.
		If Not newLayer.IsActiveAndValid Then
			_lstInActiveLayerIds.Push(_lstLayers.Count)
		Else
			'lister to messaging events thrown by layer
			AddHandler newLayer.WorkTextEvent, AddressOf Me.OnMessaging
			AddHandler newLayer.ProgressEvent, AddressOf Me.OnChangeProgressbar
		End If
		_lstLayers.Add(newLayer)
	End Sub
	''' <summary>
	''' Expects four values in the order XMin, YMax, XMax, YMin; arrays of another length, or with
	''' any NaN, are ignored. The first call takes the box as is and later calls grow it to the
	''' union, e.g. (0,10,5,0) then (3,12,8,-2) gives XMin 0, YMax 12, XMax 8, YMin -2.
	''' </summary>
	Friend Sub AddToFullextent(ByVal dblEnvelope As Double())
		If dblEnvelope.Length = 4 Then
			If Not (Double.IsNaN(dblEnvelope(0)) Or Double.IsNaN(dblEnvelope(1)) Or Double.IsNaN(dblEnvelope(2)) Or Double.IsNaN(dblEnvelope(3))) Then
				If _objFExtent Is Nothing Then 'First time
					'instantiate an empty
					_objFExtent = New EnvelopeClass
					_objFExtent.XMin = dblEnvelope(0)
					_objFExtent.YMax = dblEnvelope(1)
					_objFExtent.XMax = dblEnvelope(2)
					_objFExtent.YMin = dblEnvelope(3)
				Else
					_objFExtent.XMin = Math.Min(_objFExtent.XMin, dblEnvelope(0))
					_objFExtent.YMax = Math.Max(_objFExtent.YMax, dblEnvelope(1))
					_objFExtent.XMax = Math.Max(_objFExtent.XMax, dblEnvelope(2))
					_objFExtent.YMin = Math.Min(_objFExtent.YMin, dblEnvelope(3))
				End If
				' If the map's own full extent is both narrower and shorter than the union, the
				' map's full extent replaces it.
				Dim objFullExtent As IEnvelope = CType(_objMap, IActiveView).FullExtent
				If objFullExtent.Width < _objFExtent.Width And objFullExtent.Height < _objFExtent.Height Then
					_objFExtent = objFullExtent
				End If
			End If
		End If
	End Sub
	''' <summary>
	''' Draws the layer on the screen display in the geography phase; if the renderer cannot prepare
	''' its filter, nothing is drawn and no error is raised.
	''' </summary>
	Friend Sub DrawLayer(ByVal fLayer As IFeatureLayer)
		Dim f As IGeoFeatureLayer = CType(fLayer, IGeoFeatureLayer)
		Dim featClass As IFeatureClass = f.DisplayFeatureClass
		Dim objFilter As IQueryFilter = New QueryFilterClass
		Dim fRenderer As IFeatureRenderer = f.Renderer
		Try
			fRenderer.PrepareFilter(featClass, objFilter)
		Catch ex As Exception
			Exit Sub
		End Try
		Dim objPCancelTracker As ITrackCancel = New CancelTrackerClass
		Dim objDisplay As IDisplay = CType(_objMap, IActiveView).ScreenDisplay
		' Maps with unknown units draw the layer regardless of its scale limits.
		If _objMap.MapUnits = esriUnits.esriUnknownUnits Then
			f.Draw(esriDrawPhase.esriDPGeography, objDisplay, objPCancelTracker)
			Exit Sub
		End If
		If f.MaximumScale = 0.0 And f.MinimumScale = 0.0 Then
			'no min and max scales set
			f.Draw(esriDrawPhase.esriDPGeography, objDisplay, objPCancelTracker)
		Else
			' Either bound alone is enough: with only MaximumScale 1000 set, a map scale of 800
			' draws and 1200 does not.
			If (f.MaximumScale > 0 And _objMap.MapScale <= f.MaximumScale) Or (f.MinimumScale > 0 And _objMap.MapScale >= f.MinimumScale) Then
				f.Draw(esriDrawPhase.esriDPGeography, objDisplay, objPCancelTracker)
			End If
		End If
	End Sub
	''' <summary>
	''' Each group is searched through its own GetLayer before its own ID is compared. A matching
	''' child of an earlier group therefore wins over a later top-level layer, and Nothing comes
	''' back when no ID matches.
	''' </summary>
	Public Function GetLayerById(ByVal layerIndex As String) As MVLayer
		For Each objCurrentLayer As MVLayer In _lstLayers
			If objCurrentLayer.LayerType = LayerTypeEnum.LayerTypeGroup Then
				Dim objFoundLayer As MVLayer = DirectCast(objCurrentLayer, MVGroupLayer).GetLayer(layerIndex)
				If objFoundLayer IsNot Nothing Then
					Return objFoundLayer
				End If
			End If
			If objCurrentLayer.ID = layerIndex Then
				Return objCurrentLayer
			End If
		Next
		Return Nothing
	End Function
	Public Function GetLayerByName(ByVal layerName As String) As MVLayer
		Return Me.GetLayerByName(layerName, LayerTypeEnum.LayerTypeAllTypes)
	End Function
	''' <summary>
	''' Compares each lower-cased layer name with layerName as given, so callers pass a lower-case
	''' name, as DeSerialize does; the first match in list order is returned.
	''' </summary>
	Public Function GetLayerByName(ByVal layerName As String, ByVal layerType As LayerTypeEnum) As MVLayer
		Dim objLayer As MVLayer = Nothing
		If Not layerType = LayerTypeEnum.LayerTypeAllTypes Then
			objLayer = _lstLayers.Find(Function(l As MVLayer) l.Name.ToLower = layerName And l.LayerType = layerType)
		Else
			objLayer = _lstLayers.Find(Function(l As MVLayer) l.Name.ToLower = layerName)
		End If
		Return objLayer
	End Function

	''' <summary>
	''' Map units per window unit: viewbox width times NormalizeFactor over the window width plus
	''' both border thicknesses, e.g. 2000 / (796 + 2 * 2) = 2.5. Requires CreateExtents to have
	''' run.
	''' </summary>
	Friend Function GetWindowToMapSizeRatio() As Double
		Return (Me._objViewboxExtent.Width * Me.NormalizeFactor) / (Me.MapTemplate.MapWindowSize.Width + (Me.MapTemplate.BoundingBoxThickness * 2))
	End Function
	''' <summary>
	''' Picks a step from the digit count of the full-extent width's integer part. A width of
	''' 12,345.6 has 5 digits and gives 100; a width of 0.4 truncates to 0, one digit, and gives
	''' 0.001.
	''' </summary>
	Friend Function GetDefaultGeoSimplificationValue() As Double
		Dim iDefaultValue As Double = 0
		Select Case Math.Abs(CLng(Math.Truncate(_objMxDocument.ActiveView.FullExtent.Envelope.Width))).ToString.Length
			Case 1
				iDefaultValue = 0.001
			Case 2
				iDefaultValue = 0.1
			Case 3
				iDefaultValue = 1
			Case 4
				iDefaultValue = 10
			Case 5
				iDefaultValue = 100
			Case Is > 5
				iDefaultValue = 1000
		End Select
		Return iDefaultValue
	End Function
	''' <summary>
	''' NaN for maps without valid units. Otherwise the AOHelpers.ConvertToCm factor for the map
	''' units times viewbox width times ScreenScaleConstant, divided by the window width and passed
	''' through ConvertHelpers.ConvertToLong.
	''' </summary>
	Friend Function GetInitialMapScale() As Double
		If Me.HasValidMapUnits = False Then Return Double.NaN
		Return ConvertHelpers.ConvertToLong((AOHelpers.ConvertToCm(Me._objMap.MapUnits) * Me.ViewboxExtent.Width * ScreenScaleConstant) / (Me._objTemplateMap.MapWindowSize.Width))
	End Function
	''' <summary>
	''' Restores the default bounds from Constants; the constructor calls it before any project file
	''' is read.
	''' </summary>
	Public Sub ResetScaleRange()
		'Reset max zoom levels for projects
		'min and max zoom are the scale values 
		'that are set for config properties
		'min and max are reversed for zoom levels
		_lngMaxZoom = Constants.UpperScalerangeValue
		_lngMinZoom = Constants.LowerScalerangeValue
	End Sub
	Public Sub SetBingMapKey(ByVal key As String)
		_strBingMapKey = key
	End Sub
	''' <summary>
	''' Replaces the list instance itself; the incoming layers are not sorted into background or
	''' inactive lists and get no event handlers.
	''' </summary>
	Friend Sub SetLayers(ByVal lstLayers As List(Of MVLayer))
		_lstLayers = lstLayers
	End Sub
	Public Sub SetDiagnosticMode(ByVal diagnosticMode As Boolean)
		My.Settings.Diagnostic = diagnosticMode
	End Sub
	''' <summary>
	''' Removes the first background layer whose name equals name; returns False when none matches
	''' or removal throws.
	''' </summary>
	Public Function DeleteBaseLayer(ByVal name As String) As Boolean
		Try
			Dim objBaseLayer As MVLayer = _lstBackLayers.Find(Function(l As MVLayer) l.Name = name)
			If objBaseLayer Is Nothing Then Return False
			_lstBackLayers.Remove(objBaseLayer)
			Return True
		Catch ex As Exception
			Return False
		End Try
	End Function
	''' <summary>
	''' The new layer is marked custom and routed through AddBaseLayer, which keeps a custom entry
	''' even when its ServerURL is empty.
	''' </summary>
	Public Function CreateBaseLayer() As MVMapTileServer
		Dim objBaseLayer As New MVMapTileServer("unknown", True)
		If objBaseLayer Is Nothing Then Return Nothing
		objBaseLayer.IsCustom = True
		Me.AddBaseLayer(objBaseLayer)
		Return objBaseLayer
	End Function
	''' <summary>
	''' Recompute step before output, where order matters. The window size is corrected from the
	''' extent ratio first, because CreateExtents and the scale bar width read it. Flags are reset
	''' before the layer pass raises them again, and mashup layers are removed and re-added so
	''' repeated calls do not duplicate them.
	''' </summary>
	Friend Sub Update()

		Me._objTemplateMap.CorrectWidthAndHeight(Me.GetWindowWidthToHeightRatio)
		_objScalingTool.Width = CInt(Me.MapTemplate.MapWindowSize.Width * 0.3)
		CreateExtents()
		Me.MainTemplate.UpdateSchemeColors()
		'bounding box color set to white or theme specific color based on theme
		If Not Me.MainTemplate.ColorScheme = "white" Then
			Me.MapTemplate.BoundingBoxColor = Me.MainTemplate.BorderColor
		Else
			Me.MapTemplate.BoundingBoxColor = Me.MainTemplate.BackgroundColorElements
		End If

		Me.LegendTemplate.Width = 0
		Me.LegendTemplate.Height = 0
		' Without a visible tab container, the scale bar is made non-editable.
		If Me.MainTemplate.TabContainerIsVisible = False Then
			Me.ScalingTool.MapscaleChangeable = False
		End If

		' A parcel-search layer with more than one zoom-to field is dropped as search layer.
		If Me.ParcelSearch.IsActivated Then
			Dim objFeatureLayer As MVFeatureLayer = TryCast(GetLayerById(Me.ParcelSearch.SearchLayerID), MVFeatureLayer)
			If Not objFeatureLayer Is Nothing Then
				If objFeatureLayer.ZoomtoFieldIndex.Count > 1 Then
					Me.ParcelSearch.SetSearchLayer(Nothing)
				End If
			End If
		End If

		' Without a data source name, the SQLite source and table relationships are cleared;
		' UpdateLayerThings also sets DBAccessNone on every feature layer in that case.
		If String.IsNullOrEmpty(Me.DatabaseSettings.DataSourceName) Then
			Me.DatabaseSettings.SQLiteSource = String.Empty
			Me.DatabaseSettings.ResetTableRelationship()
		End If

		' Clears the one-way flags so the layer loop below sets them from the current layers only.
		ResetLayerSettings()
		Me.SharedLayers.Reset()
		Me.SharedLayers.LegendHandling = Me.LegendTemplate.Handling

		Dim boolFirstRadioLayer As Boolean = True
		Dim intAutoComboLayerCount As Integer = 0
		Dim boolFoundMoreThanOneLayerInCombobox As Boolean = False
		' Walks active and valid group, feature, raster and annotation layers. boolFirstRadioLayer
		' is passed by reference into UpdateLayerThings, so across top-level layers and their
		' sublayers only the first radio legend keeps its on state and each later one is switched
		' off.
		For Each objMVLayer As MVLayer In _lstLayers.FindAll(Function(l As MVLayer) If(l.IsActiveAndValid = False, False, If(l.LayerType = LayerTypeEnum.LayerTypeGroup OrElse l.LayerType = LayerTypeEnum.LayerTypeFeature OrElse l.LayerType = LayerTypeEnum.LayerTypeRaster OrElse l.LayerType = LayerTypeEnum.LayerTypeAnnotation, True, False)))
			'only check radio legend if there are not two or more layers checked to be turned on
			If Not objMVLayer.Legend Is Nothing AndAlso objMVLayer.Legend.IsRadioLegend Then
				If boolFirstRadioLayer = False Then
					objMVLayer.Legend.IsTurnedOn = False
				End If
				boolFirstRadioLayer = False
			End If
			UpdateLayerThings(objMVLayer, True, boolFirstRadioLayer)

			' The combobox flag turns True at the second combobox layer, or at once for a group
			' combobox that can be used in a combobox.
			If objMVLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomAsCombobox Then
				intAutoComboLayerCount += 1
				If intAutoComboLayerCount > 1 Then boolFoundMoreThanOneLayerInCombobox = True
			End If
			If objMVLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomGroupCombobox AndAlso objMVLayer.LayerType = LayerTypeEnum.LayerTypeGroup AndAlso objMVLayer.CanUseInCombobox = True Then boolFoundMoreThanOneLayerInCombobox = True
		Next

		'Check detect legend layers
		If Me.LegendTemplate.IsActivated = False Then
			For Each objMVLayer As MVLayer In _lstLayers
				If objMVLayer.IsLayerPartOfLegend Then Me.LegendTemplate.IsActivated = True : Exit For
			Next
		End If
		'Now update shared Layer Setting
		UpdateSharedLayerSettings(boolFoundMoreThanOneLayerInCombobox)

		' Each mashup service is removed and then re-added at index 0 when active. With all three
		' active, routing ends up before Panoramio, which comes before Wikipedia.
		ManageWikipediaService(False)
		'Insert a mashuplayer at position one so that it will be put on top
		If Me.HasWebService(WebServiceTypeEnum.WebServiceTypeWikipedia) Then
			ManageWikipediaService(True)
			_blnHasTooltips = True
			_blnHasIdentifies = True
		End If

		ManagePanoramioService(False)
		'Insert a mashuplayer at position one so that it will be put on top
		If Me.HasWebService(WebServiceTypeEnum.WebServiceTypePanoramio) Then
			ManagePanoramioService(True)
			_blnHasTooltips = True
			_blnHasIdentifies = True
		End If

		' Routing turns on tooltips but not the identify field; HasIdentifies still reports True
		' for it through its routing check.
		ManageRoutingService(False)
		'Insert a mashuplayer at position one so that it will be put on top
		If Me.HasWebService(WebServiceTypeEnum.WebServiceTypeRouting) Then
			ManageRoutingService(True)
			_blnHasTooltips = True
		End If


		'Only add Identify mht file when the searchlayer just lets show attributes in Identify tool
		If Me.Gazetteer.IsActivated And Me.Gazetteer.ShowAttributes Then _blnHasIdentifies = True

		'Check whether parcel feature has values in parcel number field
		If Me.ParcelSearch.IsActivated Then
			Me.ParcelSearch.CheckParcelNumberField(Me)
			If Me.ParcelSearch.ShowAttributes Then _blnHasIdentifies = True   'in this case Identify.mht will be written

		End If

		' Uses the routing-aware HasIdentifies, so an active routing service alone places the
		' identify tab on the main page.
		If Me.HasIdentifies = False Then
			Me.MainTemplate.IdentifyDockState = ContainerEntryShowEnum.EntryShowNone
		Else
			'Only place the tab when there is something in Identify (not when there are only bookmarks and/or webservicestuff accessed in the tool section of the Template.)
			Me.MainTemplate.IdentifyDockState = ContainerEntryShowEnum.EntryShowMainPage
		End If

		' These widths follow the tab container's inner width; WebServices is Nothing on
		' non-Web-Mercator maps, hence the check.
		If Not Bookmarks Is Nothing Then Me.Bookmarks.Width = Me.MainTemplate.TabContainerInnerWidth
		If Not WebServices Is Nothing Then Me.WebServices.Width = Me.MainTemplate.TabContainerInnerWidth
		If ZoomTo.IsActivated Then Me.ZoomTo.Width = Me.MainTemplate.TabContainerInnerWidth
	End Sub
	''' <summary>
	''' Undoes HandleLayersWithAutoCombo. Each active def-query wrapper in _lstLayers is removed,
	''' and its root feature layer goes back at its IDNumber position, or is appended when that
	''' index is past the end.
	''' </summary>
	Friend Sub ResetLayersWithAutoCombo()
		'take all layers which are in groups and where there is a SLB_ layer resulting from the auto-combo process
		'and move these layers to the position in layer order as they resulted from the slb- layers
		'we do this so that the groups can be turned off since the children of the groups have absolute priority in order over the groups

		'first reset groups
		For Each objGroupLayer As MVGroupLayer In Layers(LayerTypeEnum.LayerTypeGroup, True)
			objGroupLayer.ResetLayersWithAutoCombo()
		Next

		Dim lstGroupedLayers As New List(Of MVFeatureLayer)
		For Each objMVDefQueriesLayer As MVDefQueriesLayer In Me._lstLayers.FindAll(Function(l As MVLayer) If(l.IsActiveAndValid = False, False, If(l.LayerType = LayerTypeEnum.LayerTypeDefQueries, True, False)))
			lstGroupedLayers.Add(objMVDefQueriesLayer.RootLayer)
		Next

		' A non-zero Count converts to True.
		If lstGroupedLayers.Count Then
			_lstLayers.RemoveAll(Function(l As MVLayer) If(l.IsActiveAndValid = False, False, If(l.LayerType = LayerTypeEnum.LayerTypeDefQueries, True, False)))
			For Each objRootLayer As MVFeatureLayer In lstGroupedLayers
				If objRootLayer.IDNumber < Me._lstLayers.Count Then
					_lstLayers.Insert(objRootLayer.IDNumber, objRootLayer)
				Else
					_lstLayers.Add(objRootLayer)
				End If
			Next
		End If
	End Sub
	''' <summary>
	''' Replaces each active feature layer that has shared-layer def queries with an
	''' MVDefQueriesLayer wrapper. Keys count positions among active feature layers only. For
	''' example, with active feature layers A, B and C where B and C have queries, keys 1 and 2 are
	''' recorded and both layers are removed. The wrappers then go to indexes 1 and 2, or to the end
	''' once an index is past the list's length.
	''' </summary>
	Private Sub HandleLayersWithAutoCombo()
		For Each objGroupLayer As MVGroupLayer In Layers(LayerTypeEnum.LayerTypeGroup, True)
			objGroupLayer.HandleLayersWithComboForUniqueFeatures(Me.SharedLayers)
		Next

		Dim lstFeatureLayers As New Dictionary(Of Integer, MVLayer)
		Dim intIndex As Integer = 0
		For Each objFeatureLayer As MVLayer In Layers(LayerTypeEnum.LayerTypeFeature, True)
			If SharedLayers.GetDefQueryForLayer(objFeatureLayer.ID).Count > 0 Then
				lstFeatureLayers.Add(intIndex, objFeatureLayer)
			End If
			intIndex += 1
		Next
		'Remove layers from layerlist
		For Each objFeature As MVLayer In lstFeatureLayers.Values
			_lstLayers.Remove(objFeature)
		Next

		'Put Layers into correct order. Layers are inserted directly into the position than need to be but this works
		'in an oposite order
		'so first insert the first one causes everything to get one index higher..
		For Each intKey As Integer In lstFeatureLayers.Keys
			Dim objFeatureLayer As MVFeatureLayer = DirectCast(lstFeatureLayers(intKey), MVFeatureLayer)
			Dim objDefQueriesLayer As New MVDefQueriesLayer(objFeatureLayer, objFeatureLayer.ID, Me.SharedLayers.GetDefQueryForLayer(objFeatureLayer.ID))
			If intKey < _lstLayers.Count Then
				_lstLayers.Insert(intKey, objDefQueriesLayer)
			Else
				_lstLayers.Add(objDefQueriesLayer)
			End If
		Next

	End Sub
	''' <summary>
	''' Nothing is ignored. Custom layers without a URL and grouped basemaps are kept as they are.
	''' Other layers without a URL are treated as a group, and their sublayers are added one by one
	''' through recursion. Layers with a URL are added only when no background layer with the same
	''' URL is present yet.
	''' </summary>
	Private Sub AddBaseLayer(ByVal newLayer As MVMapTileServer)
		If Not newLayer Is Nothing Then
			If String.IsNullOrEmpty(newLayer.ServerURL) And newLayer.IsCustom Then
				'this can be the case for the basic layer which has no URL and it would not be possible to check in another way
				'since a bingmap layer always has an URL
				_lstBackLayers.Add(newLayer)
			Else
				If newLayer.LayerType = LayerTypeEnum.LayerTypeGroupedBasemaps Then
					_lstBackLayers.Add(newLayer)
				Else
					If String.IsNullOrEmpty(newLayer.ServerURL) Then
						'GroupBaseLayer
						'it happened that the a basemapgroup could no be read in even if parameter to differentiate between group or single layer underlying the basemaps is given
						'so in that case we don't want the falsely orginizing group layer but just look through the subbaselayers
						For Each objSubLayer As MVLayer In newLayer.SubLayers
							' Sublayers that are not MVMapTileServer arrive here as Nothing and
							' are skipped by the null check.
							AddBaseLayer(TryCast(objSubLayer, MVMapTileServer))
						Next
					Else
						'it might be possible that there were a group baselayer which was falsely handled beofre as not a group
						'thus check if it is aready there or not
						If Not _lstBackLayers.Exists(Function(l As MVLayer) If(DirectCast(l, MVMapTileServer).ServerURL = newLayer.ServerURL, True, False)) Then
							_lstBackLayers.Add(newLayer)
						End If
					End If
				End If
			End If
		End If
	End Sub
	''' <summary>
	''' Non-group layers are added when they pass the type and active filters. A group is added
	''' itself only for LayerTypeAllTypes, and its children are visited unless onlyActive is set and
	''' the group is inactive. For example, an inactive group with active children yields nothing
	''' when onlyActive is True.
	''' </summary>
	Private Sub AddToRecursiveLayerList(ByVal lstLayers As List(Of MVLayer), ByVal objMVLayer As MVLayer, ByVal intLayerType As LayerTypeEnum, ByVal blnOnlyActive As Boolean)
		If Not objMVLayer.LayerType = LayerTypeEnum.LayerTypeGroup Then
			If blnOnlyActive Then
				If objMVLayer.IsActive Then
					If intLayerType = LayerTypeEnum.LayerTypeAllTypes Then
						lstLayers.Add(objMVLayer)
					Else
						If objMVLayer.LayerType = intLayerType Then
							lstLayers.Add(objMVLayer)
						End If
					End If
				End If
			Else
				If intLayerType = LayerTypeEnum.LayerTypeAllTypes Then
					lstLayers.Add(objMVLayer)
				Else
					If objMVLayer.LayerType = intLayerType Then
						lstLayers.Add(objMVLayer)
					End If
				End If
			End If
		Else
			If intLayerType = LayerTypeEnum.LayerTypeAllTypes Then
				If blnOnlyActive Then
					If objMVLayer.IsActive Then lstLayers.Add(objMVLayer)
				Else
					lstLayers.Add(objMVLayer)
				End If
			End If
			If Not (blnOnlyActive = True And Not objMVLayer.IsActive) Then
				For Each objMVSubLayer As MVLayer In DirectCast(objMVLayer, MVGroupLayer).SubLayers
					AddToRecursiveLayerList(lstLayers, objMVSubLayer, intLayerType, blnOnlyActive)
				Next
			End If
		End If
	End Sub
	''' <summary>
	''' Computes the outer envelope and the viewbox inside it from FullExtent, Extent and the map
	''' window's proportions; the envelope's Y reference is the top edge (YMax).
	''' </summary>
	Private Sub CreateExtents()
		'MAKE AN ENVELOPE OUT OF MAP EXTENTS TO CREATE THE scale ECT.
		Dim dblEnvelopeX As Double = Me.FullExtent.XMin
		Dim dblEnvelopeY As Double = Me.FullExtent.YMax
		Dim dblEnvelopeH As Double = Me.FullExtent.Height
		Dim dblEnvelopeW As Double = Me.FullExtent.Width
		' With a fixed window, the envelope is stretched to the window's height-to-width ratio.
		' For a taller window the height grows: a 1000 by 500 full extent in an 800 by 600 window
		' gives ratio 0.75 and height 750.
		If Not Me.MapTemplate.UseProportionalWindowSize Then
			Dim dblWinHeightToWidth As Double = CDbl(Me.MapTemplate.MapWindowSize.Height / Me.MapTemplate.MapWindowSize.Width)
			If dblWinHeightToWidth > (Me.FullExtent.Height / Me.FullExtent.Width) Then
				dblEnvelopeH = dblEnvelopeW * dblWinHeightToWidth
			Else
				' For a wider window, a surround is divided by the ratio and spread evenly around
				' the full extent. For 1000 by 500 in an 800 by 300 window: surround 25, then 25 /
				' 0.375 = 66.7, height 566.7, width 566.7 / 0.375 = 1511.1, and the corner moves
				' 33.3 left and up.
				Dim dblMapSurround As Double = GetMapSurround()
				If dblMapSurround > 0 Then
					dblEnvelopeY = dblEnvelopeY + (dblMapSurround / 2)
					dblEnvelopeX = dblEnvelopeX - (dblMapSurround / 2)
					dblEnvelopeH = dblEnvelopeH + dblMapSurround
					dblEnvelopeW = dblEnvelopeW + dblMapSurround
				End If
				If dblMapSurround > 0 Then dblMapSurround = dblMapSurround / dblWinHeightToWidth
				dblEnvelopeH = Me.FullExtent.Height + (dblMapSurround)
				dblEnvelopeW = dblEnvelopeH / dblWinHeightToWidth
				dblEnvelopeY = Me.FullExtent.YMax + (dblMapSurround / 2)
				dblEnvelopeX = Me.FullExtent.XMin - (dblMapSurround / 2)
			End If
		End If
		'GET EXTENT
		_objOutExtent = New MVRectangle(dblEnvelopeX, dblEnvelopeY, dblEnvelopeW, dblEnvelopeH)
		'CALCULATE VIEWBOX AND ENVELOPE IN AGREEMENT WITH WINDOW SIZE
		Dim dblCoordX As Double = 0
		Dim dblCoordY As Double = 0
		Dim dblViewboxWidth As Double = Me.Extent.Width
		Dim dblViewboxheight As Double = Me.Extent.Height
		' When the view covers the whole full extent in both directions, the viewbox is the whole
		' envelope at offset 0,0.
		If dblViewboxWidth >= Me.FullExtent.Width And dblViewboxheight >= Me.FullExtent.Height Then
			dblViewboxWidth = dblEnvelopeW
			dblViewboxheight = dblEnvelopeH
		Else
			' If the view is shorter than the full extent, its height is kept and the width
			' follows the envelope's proportions; if it is only narrower, the width is kept
			' instead. The viewbox is centred on the view, with offsets measured from the
			' envelope's top-left corner and Y negated so it grows downward.
			If dblViewboxheight < Me.FullExtent.Height Then
				dblViewboxWidth = dblEnvelopeW / (dblEnvelopeH / dblViewboxheight)
			ElseIf dblViewboxWidth < Me.FullExtent.Width Then
				dblViewboxheight = dblEnvelopeH / (dblEnvelopeW / dblViewboxWidth)
			End If
			dblCoordY = dblEnvelopeY + (Me.Extent.YMax - (Me.Extent.Height - dblViewboxheight) / 2) * -1
			dblCoordX = Me.Extent.XMin + (Me.Extent.Width - dblViewboxWidth) / 2 - dblEnvelopeX
		End If
		_objViewboxExtent = New MVRectangle(dblCoordX, dblCoordY, dblViewboxWidth, dblViewboxheight)

	End Sub
	''' <summary>
	''' Width-to-height ratio of the full extent with the surround added to both sides, e.g. 1000 by
	''' 500 with surround 25 gives 1025 / 525 ≈ 1.95; a zero height gives 1.
	''' </summary>
	Private Function GetWindowWidthToHeightRatio() As Double
		If Me.FullExtent.Height <> 0 Then
			Dim dblSurround As Double = GetMapSurround()
			Return (Me.FullExtent.Width + dblSurround) / (Me.FullExtent.Height + dblSurround)
		End If
		Return 1
	End Function
	Private Sub CheckIdentify(ByVal intIdentifyType As IdentifyTypeEnum)
		If Not intIdentifyType = IdentifyTypeEnum.IdentifyNone Then
			' Never clears. Any type other than IdentifyNone turns identify on, and the
			' chart type also turns chart identify on.
			If Not _blnHasIdentifies Then _blnHasIdentifies = True
			If intIdentifyType = IdentifyTypeEnum.IdentifyAsChart Then _blnHasIdentifiesAsChart = True
		End If
	End Sub
	Private Function GetMapSurround() As Double
		Return (Me.FullExtent.Width / MapSurround)
	End Function
	''' <summary>
	''' First removes a GPX layer found in the last or second-to-last position. When blnChoose is
	''' True, it then adds a new GPX layer with ID "-2", placed before the last two entries when the
	''' list ends with a mashup layer and appended otherwise.
	''' </summary>
	Private Sub ManageGpxLayer(ByVal blnChoose As Boolean)
		If _lstLayers.Count > 0 Then
			'check if last layer is gpx layer
			If _lstLayers.Last.LayerType = LayerTypeEnum.LayerTypeGPX Then
				_lstLayers.Remove(_lstLayers.Last)
			ElseIf _lstLayers.Count > 1 AndAlso _lstLayers(_lstLayers.Count - 2).LayerType = LayerTypeEnum.LayerTypeGPX Then '_lstLayers.Count - 1 is wekipedia webservice
				_lstLayers.RemoveAt(_lstLayers.Count - 2)
			End If
		End If
		If blnChoose Then
			Dim objMVGpsLayer As New MVGpxLayer("-2")
			If _lstLayers.Last.LayerType = LayerTypeEnum.LayerTypeMashup Then
				_lstLayers.Insert(_lstLayers.Count - 2, objMVGpsLayer)
			Else
				_lstLayers.Add(objMVGpsLayer)
			End If
		End If

	End Sub
	''' <summary>
	''' When GetLayerById finds nothing, Remove receives Nothing, finds no entry and just returns
	''' False.
	''' </summary>
	Private Sub ManageWikipediaService(ByVal blnChoose As Boolean)
		If _lstLayers.Count > 0 Then _lstLayers.Remove(Me.GetLayerById("thwp"))
		If blnChoose Then
			Dim objMVMashupLayer As New MVMashupLayer("wp", WebServiceTypeEnum.WebServiceTypeWikipedia)
			_lstLayers.Insert(0, objMVMashupLayer)
		End If
	End Sub
	Private Sub ManagePanoramioService(ByVal blnChoose As Boolean)
		If _lstLayers.Count > 0 Then _lstLayers.Remove(Me.GetLayerById("thpr"))
		If blnChoose Then
			Dim objMVMashupLayer As New MVMashupLayer("pr", WebServiceTypeEnum.WebServiceTypePanoramio)
			_lstLayers.Insert(0, objMVMashupLayer)
		End If
	End Sub
	Private Sub ManageRoutingService(ByVal blnChoose As Boolean)
		If _lstLayers.Count > 0 Then _lstLayers.Remove(Me.GetLayerById("thro"))
		If blnChoose Then
			Dim objMVMashupLayer As New MVMashupLayer("ro", WebServiceTypeEnum.WebServiceTypeRouting)
			_lstLayers.Insert(0, objMVMashupLayer)
		End If
	End Sub
	''' <summary>
	''' Clears the backing fields directly because their setters cannot switch them off; the query
	''' and zoom-to tools and the legend activation are reset as well.
	''' </summary>
	Private Sub ResetLayerSettings()
		_blnHasClusterSymbolic = False
		_blnHasHyperlinks = False
		_blnHasIdentifies = False
		_blnHasTiledLayers = False
		_blnHasTable = False
		_blnHasTableRelates = False
		Query.Reset()
		ZoomTo.Reset()
		LegendTemplate.IsActivated = False
	End Sub
	''' <summary>
	''' Sets project-wide flags and tool registrations from one layer. Groups always check tiling
	''' and recurse into their sublayers with blnIncludeCheckTiling False, while non-group layers
	''' check tiling only when asked. Because the Has* setters are one-way, assignments such as
	''' HasTables = ... only raise flags, so a flag ends True when any layer needs it.
	''' </summary>
	Private Sub UpdateLayerThings(ByVal objMVLayer As MVLayer, ByVal blnIncludeCheckTiling As Boolean, ByRef blnIsFirstRadioLayer As Boolean)
		'get describing flags
		Me.SharedLayers.HasSliders = False
		Me.SharedLayers.HasSharedLegend = False

		HasDescriptions = Not String.IsNullOrEmpty(objMVLayer.Description)
		If objMVLayer.DoSliderForLayerOpacity Then
			_blnHasOpacitySlider = True
		End If

		If objMVLayer.LayerType = LayerTypeEnum.LayerTypeGroup Then
			'layer and group
			objMVLayer.CheckTiling(Me)
			Dim objMVGroupLayer As MVGroupLayer = DirectCast(objMVLayer, MVGroupLayer)
			If objMVGroupLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider Then Me.SharedLayers.HasSliders = True
			If objMVGroupLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomScaledLegend Then Me.SharedLayers.HasSharedLegend = True
			For Each objMVSubLayer As MVLayer In objMVGroupLayer.SubLayers
				If Not objMVSubLayer.Legend Is Nothing AndAlso objMVSubLayer.Legend.IsRadioLegend Then
					If blnIsFirstRadioLayer = False Then objMVSubLayer.Legend.IsTurnedOn = False
					blnIsFirstRadioLayer = False
				End If
				UpdateLayerThings(objMVSubLayer, False, blnIsFirstRadioLayer)
				' Raster sublayers of a slider group are forced to tile and take the group's
				' shared-geometry type.
				If objMVGroupLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider And objMVSubLayer.LayerType = LayerTypeEnum.LayerTypeRaster Then
					objMVSubLayer.DoTile = True
					objMVSubLayer.SharedGeometryType = objMVGroupLayer.SharedGeometryType
				End If
			Next
			' Unless the group is a group combobox, its first sublayer inherits the group's
			' shared-geometry type, provided that sublayer is not set to unique features.
			If Not objMVGroupLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomGroupCombobox And objMVGroupLayer.SubLayers.Count > 0 AndAlso objMVGroupLayer.SubLayers(0).SharedGeometryType <> SharedGeometryEnum.SharedGeomUniqueFeatures Then
				objMVGroupLayer.SubLayers(0).SharedGeometryType = objMVGroupLayer.SharedGeometryType
			End If
		Else
			'only layer
			If blnIncludeCheckTiling Then objMVLayer.CheckTiling(Me)
			' Layers outside the legend get no sharing, so their shared-geometry type is cleared.
			If Not objMVLayer.IsLayerPartOfLegend Then
				objMVLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomNothing
			Else
				'There is no further possibility to check whether in one legend thigns are checked and in the other not...
				'shared legends may blow that everything is checked nevertheless
				'So just assume that there is a legend which should be shown and if not it will be removed later, when all layers are marked with geomsharing NOTHING
				LegendTemplate.IsActivated = True
			End If
			Select Case objMVLayer.SharedGeometryType
				Case SharedGeometryEnum.SharedGeomAsSlider
					Me.SharedLayers.HasSliders = True
				Case SharedGeometryEnum.SharedGeomAsCombobox, SharedGeometryEnum.SharedGeomUniqueFeatures
					Me.SharedLayers.HasLayersInCombobox = True
			End Select

			If objMVLayer.LayerType = LayerTypeEnum.LayerTypeFeature Then
				Dim objMVFeatureLayer As MVFeatureLayer = DirectCast(objMVLayer, MVFeatureLayer)

				If String.IsNullOrEmpty(Me.DatabaseSettings.DataSourceName) Then
					objMVFeatureLayer.DatabaseAccess = DatabaseAccessEnum.DBAccessNone
				End If

				'check if invalid slbl names would be created and if so reset them and set shared layer values
				If Me.SharedLayers.SliderComboUseOneGeometryHasChanged Then objMVFeatureLayer.ResetSharedLayerID()
				If objMVLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider Then objMVFeatureLayer.ResetExclusionSettings()
				objMVFeatureLayer.ResetCombinationFields()
				' For layers without symbol scaling that use their scale range as reference, the
				' ratio is the layer's minimum scale over the map scale, e.g. 100,000 / 25,000 =
				' 4.
				If Not objMVFeatureLayer.DoScaleSymbol AndAlso objMVFeatureLayer.UseScaleRangeAsReferenceScale AndAlso (objMVFeatureLayer.Layer.MinimumScale > 0 And Not _objMap.MapUnits = esriUnits.esriUnknownUnits) Then objMVFeatureLayer.ReferenceScaleRatio = objMVFeatureLayer.Layer.MinimumScale / _objMap.MapScale
				If objMVFeatureLayer.HasQuery Then Me.Query.AddLayer(objMVFeatureLayer)
				Me.HasTables = objMVFeatureLayer.HasTable
				Me.HasTableRelates = objMVFeatureLayer.UseTableRelates

				Me.HasArcMapAttributeHyperlinks = objMVFeatureLayer.UseArcMapAttributeHyperlink
				Me.HasClusterSymbolic = objMVFeatureLayer.PointClusterSettings.IsActivated

				If objMVFeatureLayer.PointClusterSettings.IsActivated Then objMVFeatureLayer.PointClusterSettings.DefineClusterSettings(objMVFeatureLayer)
				' Unique-features layers are kept out of zoom-to; two or more zoom-to fields
				' switch the tool to advanced mode.
				If objMVFeatureLayer.ZoomtoFieldIndex.Count > 0 And Not objMVFeatureLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomUniqueFeatures Then
					Me.ZoomTo.AddToZoomtoLayers(objMVFeatureLayer.ID)
					If objMVFeatureLayer.ZoomtoFieldIndex.Count > 1 Then Me.ZoomTo.Advanced = True
				End If
				CheckIdentify(objMVFeatureLayer.IdentifySettings.IdentifyType)
				'no tooltips for layers if there are clusters
				If objMVFeatureLayer.PointClusterSettings.IsActivated Then Me.HasTooltips = False
				'gazetteer setting gazetteer layer and with its search fields

				If Me.Gazetteer.SearchLayerID = objMVFeatureLayer.ID Then objMVFeatureLayer.UseGazetteer = True

				' Marks the layer whose ID matches the parcel-search layer ID.
				If Me.ParcelSearch.SearchLayerID = objMVFeatureLayer.ID Then objMVFeatureLayer.UseParcelSearch = True

			End If
		End If

	End Sub
	''' <summary>
	''' Runs only when shared layers are activated. The auto-combo wrappers are inserted first so
	''' the scan below sees them. With at most one combobox layer and no slider or shared legend,
	''' combobox sharing is dropped from every shared layer; otherwise all shared layers go to the
	''' shared-layers tool.
	''' </summary>
	Private Sub UpdateSharedLayerSettings(ByVal blnMoreThenOneLayerInCombobox As Boolean)
		If Me.SharedLayers.IsActivated Then

			'handle case when the ghosted def queries are created and need to be inserted in the list 
			Me.HandleLayersWithAutoCombo()

			'get exisiting layers to combine or just to check if necessary for bing maps and the like next method call
			Dim lstSharedLayers As List(Of MVLayer) = _lstLayers.FindAll(Function(l As MVLayer) If(l.IsActiveAndValid = False, False, If(Not l.SharedGeometryType = SharedGeometryEnum.SharedGeomNothing, True, False)))

			'if there is no actively shared layer , there won't be a shared layer selection ("")
			'in that case checked legend layers turned off

			If blnMoreThenOneLayerInCombobox = False And Not Me.SharedLayers.HasSliders And Not Me.SharedLayers.HasSharedLegend Then
				For Each objSharedLayer As MVLayer In lstSharedLayers
					If objSharedLayer.SharedGeometryType.Equals(SharedGeometryEnum.SharedGeomAsCombobox) Or objSharedLayer.SharedGeometryType.Equals(SharedGeometryEnum.SharedGeomGroupCombobox) Then objSharedLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomNothing
				Next
				Me.SharedLayers.HasLayersInCombobox = False
			Else
				Me.SharedLayers.AddLayers(lstSharedLayers)
			End If

			'all turned on case
			If Me.SharedLayers.UseActivateButton Then
				Me.SharedLayers.LegendIsTurnable = False
				Me.SharedLayers.LegendIsTurnedOn = True
			End If
		End If
	End Sub
	''' <summary>
	''' Reads a file written by Serialize and applies it to layers, graphs and tools already set up
	''' from the map. Returns False when the root is neither Project nor project, or when any
	''' exception occurs; anything applied before the exception stays applied. strMessages is set
	''' only when the export folder does not exist.
	''' </summary>
	Public Function DeSerialize(ByVal inPath As String, ByRef strMessages As String) As Boolean
		Try
			Dim blnStoreExtent As Boolean = Me.StoreExtent
			Dim objReaderSettings As New XmlReaderSettings
			' DTDs are ignored and no resolver is set, so the reader fetches no external
			' resources.
			objReaderSettings.DtdProcessing = DtdProcessing.Ignore
			objReaderSettings.XmlResolver = Nothing
			Dim doc As XDocument
			Using objReader As XmlReader = XmlReader.Create(inPath, objReaderSettings)
				doc = XDocument.Load(objReader)
			End Using
			Dim eleProject As XElement = doc.Element("Project")
			If eleProject Is Nothing Then eleProject = doc.Element("project")
			If eleProject Is Nothing Then Return False

			' The shared helper reads the generic properties before the hand-written elements
			' below.
			Mappetizer4ArcGIS.Core.Helpers.IOHelpers.DoDeSerialize(Me, eleProject)

			Dim eleCurrentItem As XElement
			' Element names follow Serialize's crossed mapping: MinimumScale fills _lngMaxZoom and
			' MaximumScale fills _lngMinZoom.
			eleCurrentItem = eleProject.Element("MinimumScale")
			If Not eleCurrentItem Is Nothing Then
				'minscale is the lowest minimum ZOOMLEVEL can have the length of the highest scale number
				_lngMaxZoom = CType(eleCurrentItem.Value, Long)
			End If
			eleCurrentItem = Nothing
			eleCurrentItem = eleProject.Element("MaximumScale")
			If Not eleCurrentItem Is Nothing Then
				'maxscale is the highest maximum ZOOMLEVEL can have the length of the lowest scale number
				_lngMinZoom = CType(eleCurrentItem.Value, Long)
			End If
			' The swap keeps _lngMinZoom at or below _lngMaxZoom, e.g. values 500000 and 1000 are
			' stored as 1000 and 500000.
			If _lngMinZoom > _lngMaxZoom Then
				Dim tempVar As Long = _lngMinZoom
				_lngMinZoom = _lngMaxZoom
				_lngMaxZoom = tempVar
			End If
			eleCurrentItem = Nothing
			eleCurrentItem = eleProject.Element("Extent")
			If Not eleCurrentItem Is Nothing Then
				' Four comma-separated values, XMin, YMin, width and height, as written by
				' Serialize. The envelope is built whatever StoreExtent holds, but Extent only
				' returns it while StoreExtent is True.
				Dim strEnvelope As String() = eleCurrentItem.Value.Split(CType(",", Char()))
				_objStoredExtent = New EnvelopeClass
				_objStoredExtent.XMin = ConvertHelpers.StringToDouble(strEnvelope(0))
				_objStoredExtent.YMin = ConvertHelpers.StringToDouble(strEnvelope(1))
				_objStoredExtent.Width = ConvertHelpers.StringToDouble(strEnvelope(2))
				_objStoredExtent.Height = ConvertHelpers.StringToDouble(strEnvelope(3))
			End If
			eleCurrentItem = Nothing
			eleCurrentItem = eleProject.Element("ExportPath")
			' The ExportPath element must be present, or the null access ends in the catch with
			' False. A leading dot marks a path relative to DocumentPath, which is made absolute
			' here, and the path is accepted only when its parent folder exists.
			Dim strExportPath As String = eleCurrentItem.Value
			If strExportPath.StartsWith(".") Then
				strExportPath = Path.Combine(Me.DocumentPath, strExportPath)
				strExportPath = Path.GetFullPath(strExportPath)
			End If
			If System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(strExportPath)) Then
				Me.ExportPath = strExportPath
			Else
				strMessages = My.Resources.Strings.MVProject_ExportPathNotFound
			End If
			' Only graphs already in the list, matched by name, get their IsActivated flag;
			' unknown names are skipped.
			If _lstDataGraphs.Count > 0 And eleProject.Element("Datagraphs") IsNot Nothing Then
				eleCurrentItem = Nothing
				For Each element As XElement In eleProject.Element("Datagraphs").Elements("Datagraph")
					eleCurrentItem = element
					If eleCurrentItem IsNot Nothing Then
						Dim strGraphName As String = eleCurrentItem.Attribute("Name").Value
						'based on graphname set IsActivated
						Dim objGraph As MVGraph = _lstDataGraphs.Find(Function(l As MVGraph) l.Name = strGraphName)
						If Not objGraph Is Nothing Then objGraph.IsActivated = Boolean.Parse(eleCurrentItem.Attribute("IsActivated").Value)
					End If
				Next
			End If
			' The title is reset to the map name before the main template reads its saved values,
			' which may override it.
			Me.MainTemplate.TitleText = Me.Name
			Me.MainTemplate.DeSerialize(eleProject)
			Me.MapTemplate.DeSerialize(eleProject)
			Me.LegendTemplate.DeSerialize(eleProject)
			Me.DojoTemplate.DeSerialize(eleProject)
			Me.ToolbarTemplate.DeSerialize(eleProject)

			If Not Overview Is Nothing Then Me.Overview.DeSerialize(eleProject)
			If Not Bookmarks Is Nothing Then Me.Bookmarks.DeSerialize(eleProject)
			If Not Gazetteer Is Nothing Then Me.Gazetteer.DeSerialize(eleProject, Me)
			If Not ParcelSearch Is Nothing Then Me.ParcelSearch.DeSerialize(eleProject, Me)
			If Not ScalingTool Is Nothing Then Me.ScalingTool.DeSerialize(eleProject)
			If Not SiteInfo Is Nothing Then Me.SiteInfo.DeSerialize(eleProject)
			If Not DatabaseSettings Is Nothing Then Me.DatabaseSettings.DeSerialize(eleProject)
			If Not WebServices Is Nothing Then Me.WebServices.DeSerialize(eleProject)
			If Not SharedLayers Is Nothing Then Me.SharedLayers.DeSerialize(eleProject, Me)

			Dim elementsLayers As XElement = eleProject.Element("Layers")
			If elementsLayers Is Nothing Then elementsLayers = eleProject.Element("layers")
			If elementsLayers Is Nothing Then Return True
			Dim boolAddQueryLayerToZoomtoTabContainer As Boolean = False
			For Each element As XElement In elementsLayers.Elements

				eleCurrentItem = element

				' The id attribute holds the layer ID, an underscore, then the name. Everything
				' after the first underscore is rejoined, so names containing underscores survive:
				' "L3_roads_main" gives ID "L3" and name "roads_main".
				Dim aryLayerID As String() = eleCurrentItem.Attribute("id").Value.Split("_"c)
				Dim intLayerType As LayerTypeEnum = CType([Enum].Parse(GetType(LayerTypeEnum), eleCurrentItem.Attribute("type").Value), LayerTypeEnum)
				Dim strLayerName As String = String.Join("_", aryLayerID, 1, aryLayerID.Count - 1)
				' Lookup goes by lower-cased name and type first, then by ID; entries with no
				' match, or whose type has changed, are skipped.
				Dim objMVLayer As MVLayer = Me.GetLayerByName(strLayerName.ToLower(), intLayerType)
				If objMVLayer Is Nothing Then
					objMVLayer = GetLayerById(aryLayerID(0))
					'delete all layers the type of which has been changed or which do not exist any more
					If objMVLayer Is Nothing OrElse objMVLayer.LayerType <> intLayerType Then
						Continue For
					End If
				End If

				objMVLayer.DeSerialize(eleCurrentItem)
				' TabContainerMinimumWidth ends at the last assignment that applies: routing
				' overrides chart identify, which overrides a query layer, which overrides any
				' slider layer.
				If objMVLayer.SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider Then Me.MainTemplate.TabContainerMinimumWidth = Constants.TabContainerWidthSlider
				If intLayerType = LayerTypeEnum.LayerTypeFeature AndAlso DirectCast(objMVLayer, MVFeatureLayer).HasQuery = True Then
					boolAddQueryLayerToZoomtoTabContainer = True
				End If
			Next
			If boolAddQueryLayerToZoomtoTabContainer = True Then Me.MainTemplate.TabContainerMinimumWidth = Constants.TabContainerWithQueryWidth
			If Me.HasIdentifiesAsChart = True Then Me.MainTemplate.TabContainerMinimumWidth = Constants.TabContainerWithChartsWidth
			If WebServices IsNot Nothing AndAlso WebServices.Contains(WebServiceTypeEnum.WebServiceTypeRouting) Then Me.MainTemplate.TabContainerMinimumWidth = Constants.TabContainerWithWebserviceWidth

			'BEFORE SERIALIZING THE BACKGROUND LAYERS THE CUSTOM LAYERS HAVE TO BE REMOVED FROM THE LIST
			'THEY ARE ADDED WHEN DESERIALIZING ONE CUSTOM LAYER AND THIS WAY CAN BE REMOVED AGAIN BEFORE EVERYTHING STARTS UP
			'AGAIN FROM THE BEGINNING AFTER EVERY CHANGE
			eleCurrentItem = eleProject.Element("BackgroundLayers")
			' Custom background layers are dropped and rebuilt from the file, so each load starts
			' from the non-custom ones.
			_lstBackLayers.RemoveAll(Function(l As MVLayer) If(TryCast(l, MVMapTileServer) IsNot Nothing AndAlso DirectCast(l, MVMapTileServer).IsCustom, True, False))
			If eleCurrentItem IsNot Nothing Then
				For Each element As XElement In eleCurrentItem.Elements
					eleCurrentItem = element
					Dim strLayerName As String
					Dim objMVMapTileServer As MVMapTileServer = Nothing
					strLayerName = String.Empty
					Try
						' The name is the part after the first underscore of the id, or the whole
						' id when it has no underscore. Without an id attribute, the null access
						' lands in the catch and the name attribute is used instead.
						Dim strLayerId As String = eleCurrentItem.Attribute("id").Value
						strLayerName = strLayerId.Substring(strLayerId.IndexOf("_") + 1).ToLower
					Catch ex As Exception
						strLayerName = eleCurrentItem.Attribute("name").Value.ToLower
					End Try

					' An existing background layer with a matching lower-cased name is updated in
					' place. An unmatched name gets a new server object, which is kept only if it
					' reports itself custom after reading.
					objMVMapTileServer = TryCast(_lstBackLayers.Find(Function(l As MVLayer) l.Name.ToLower = strLayerName), MVMapTileServer)
					If objMVMapTileServer Is Nothing Then
						objMVMapTileServer = New MVMapTileServer(strLayerName, True)
					End If
					If objMVMapTileServer IsNot Nothing Then
						objMVMapTileServer.DeSerialize(eleCurrentItem)
						If objMVMapTileServer.IsCustom Then _lstBackLayers.Add(objMVMapTileServer)
					End If
				Next
			End If
			Return True
		Catch ex As Exception
			Return False
		End Try

	End Function
	''' <summary>
	''' Writes the project settings to outPath as indented XML under a Project root; on any
	''' exception the message goes out through WorkTextEvent and False is returned.
	''' </summary>
	Public Function Serialize(ByVal outPath As String) As Boolean
		Dim objXmlWriter As XmlWriter = Nothing
		Try
			Dim sWriter As XmlWriterSettings = New XmlWriterSettings
			sWriter.Indent = True
			objXmlWriter = XmlWriter.Create(outPath, sWriter)
			objXmlWriter.WriteStartElement("Project")

			'get all the properties of the MVProject object  

			'*******************PROPERTIES USED IN ALL APPS STARTED
			'used for manifext and main html page
			Dim arrProperties() As PropertyInfo = Me.GetType.GetProperties()
			' Reflection writes each public property that has a public setter and no attributes,
			' as its string value; a value whose ToString throws, such as a Nothing string, is
			' written empty. Properties with XmlIgnore or any other attribute, and those with
			' Friend setters, are skipped.
			For Each objPropertyInfo As PropertyInfo In arrProperties
				'ignore properties which are read only or which have an XMLIgnore in front
				If Not objPropertyInfo.GetSetMethod(False) Is Nothing AndAlso objPropertyInfo.GetCustomAttributes(True).Count = 0 Then
					Try
						objXmlWriter.WriteElementString(objPropertyInfo.Name, objPropertyInfo.GetValue(Me, Nothing).ToString)
					Catch ex As Exception
						objXmlWriter.WriteElementString(objPropertyInfo.Name, String.Empty)
					End Try
				End If
			Next
			' The scale fields go out under crossed names, and DeSerialize reads them back into
			' the same fields.
			objXmlWriter.WriteElementString("MaximumScale", _lngMinZoom.ToString())   'Is called "Maximum Scale" to xml file with value being the minzoom value
			objXmlWriter.WriteElementString("MinimumScale", _lngMaxZoom.ToString())   'Is called "Minimum Scale" to xml file with value being the maxzoom value

			' Written as lower-left X, Y, width and height, which DeSerialize reads back as XMin,
			' YMin, width and height; a stored extent is written while StoreExtent is on.
			Dim strCoords As String = Me.Extent.LowerLeft.X.ToXmlString() + "," + Me.Extent.LowerLeft.Y.ToXmlString() + "," + Me.Extent.Width.ToXmlString() + "," + Me.Extent.Height.ToXmlString()
			objXmlWriter.WriteElementString("Extent", strCoords)

			Dim strExportPath As String = Me.ExportPath

			' An absolute export path on the same host as the document folder becomes relative to
			' it, and the trailing backslash makes the document path count as a folder. With
			' document C:\P\A, export C:\P\A\out gives "out", prefixed to ".\out". Export C:\P\B
			' gives "../B", kept without prefix and turned into "..\B" below.
			If Not strExportPath.StartsWith(".") Then
				Dim objExportPath As Uri = New Uri(Me.ExportPath)
				Dim strDocumentPath As String = Me.DocumentPath
				If Not strDocumentPath.EndsWith("\") Then strDocumentPath = strDocumentPath + "\"

				Dim objDocumentPath As Uri = New Uri(strDocumentPath)
				If objDocumentPath.Host = objExportPath.Host Then
					' if the export path is in appdata\local then use makerelativeuri to convert it to relative path or else to output the absolute path. 
					strExportPath = objExportPath.AbsolutePath.ToString
					If objExportPath.IsAbsoluteUri Then
						strExportPath = Uri.UnescapeDataString(objDocumentPath.MakeRelativeUri(objExportPath).ToString)
						'if an on-disk (or network share) path: make sure we don't mangle it with a '.\' prefix.
						If strExportPath.Substring(1, 1) <> ":" And Not strExportPath.StartsWith("\\") AndAlso Not strExportPath.StartsWith(".") Then
							strExportPath = ".\" + strExportPath
						End If
					End If

				End If
			End If
			'get export path path relative if possible
			strExportPath = strExportPath.Replace("/", "\")

			objXmlWriter.WriteElementString("ExportPath", strExportPath)

			' All graphs are written, active or not, so DeSerialize can restore each IsActivated
			' flag by name.
			objXmlWriter.WriteStartElement("Datagraphs")
			For Each objMVGraph As MVGraph In _lstDataGraphs
				objXmlWriter.WriteStartElement("Datagraph")
				objXmlWriter.WriteAttributeString("Name", objMVGraph.Name)
				objXmlWriter.WriteAttributeString("IsActivated", objMVGraph.IsActivated.ToString)
				objXmlWriter.WriteEndElement()
			Next
			objXmlWriter.WriteEndElement()


			'templates
			Me.MainTemplate.Serialize(objXmlWriter, Me)
			Me.MapTemplate.Serialize(objXmlWriter)
			Me.LegendTemplate.Serialize(objXmlWriter)
			Me.DojoTemplate.Serialize(objXmlWriter)
			Me.ToolbarTemplate.Serialize(objXmlWriter)

			'TOOLS
			If Not Overview Is Nothing Then Me.Overview.Serialize(objXmlWriter)
			If Not Bookmarks Is Nothing Then Me.Bookmarks.Serialize(objXmlWriter)
			If Not Gazetteer Is Nothing Then Me.Gazetteer.Serialize(objXmlWriter, Me)
			If Not Gazetteer Is Nothing Then Me.ParcelSearch.Serialize(objXmlWriter, Me)
			If Not ScalingTool Is Nothing Then Me.ScalingTool.Serialize(objXmlWriter)
			If Not SiteInfo Is Nothing Then Me.SiteInfo.Serialize(objXmlWriter)
			If Not DatabaseSettings Is Nothing Then Me.DatabaseSettings.Serialize(objXmlWriter)
			If Not WebServices Is Nothing Then Me.WebServices.Serialize(objXmlWriter)
			If Not SharedLayers Is Nothing Then Me.SharedLayers.Serialize(objXmlWriter, Me)
			' Uses the Layers list without graphics layers; background layers follow in their own
			' element, which DeSerialize rebuilds after reading the layers.
			objXmlWriter.WriteStartElement("Layers")
			For Each objMVLayer As MVLayer In Me.Layers
				objMVLayer.Serialize(objXmlWriter)
			Next
			objXmlWriter.WriteEndElement()

			'LAYERS
			objXmlWriter.WriteStartElement("BackgroundLayers")
			For Each objMVBackLayer As MVLayer In Me.BackgroundLayers
				objMVBackLayer.Serialize(objXmlWriter)
			Next
			objXmlWriter.WriteEndElement()

			'END CONFIG.XML
			objXmlWriter.WriteEndElement()   'project
			' The writer is closed here on success and in the catch block on failure.
			objXmlWriter.Flush()
			objXmlWriter.Close()
			Return True
		Catch ex As Exception
			If objXmlWriter IsNot Nothing Then objXmlWriter.Close()
			DoMessaging(ex.Message, False)
			Return False
		End Try
	End Function
#End Region
End Class

' Wraps a raster catalog layer, either a plain raster catalog or a geodatabase raster catalog, as
' one layer that owns a raster sublayer for each catalog item it can resolve. The constructor
' builds the sublayers once. Most raster settings then pass through to them: getters read the
' first sublayer or return a fixed default when there are none, and setters apply the value to
' every sublayer. Export adds each sublayer's SVG under the second container built by the base
' class, and the script settings join the base text with the text of each valid sublayer. Every
' sublayer is cast to MVRasterLayer by these properties, so a sublayer of any other type makes
' them throw.
Option Strict On

Imports ESRI.ArcGIS.Carto
Imports System.Xml.Linq
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster

Imports albefen.Mappetizer4ArcGIS.Core.Coretools
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Management

Namespace Layers
Public Class MVRasterCatalogLayer
	Inherits MVLayer

	''' <summary>
	''' Never Nothing after construction, because the constructor replaces a Nothing result with an
	''' empty list.
	''' </summary>
	Private _lstSubLayers As List(Of MVLayer)
    Private _strRasterTileSource As String = String.Empty

#Region "Constructor"

	Public Sub New(layer As ILayer, ID As String)
		MyBase.New(layer, LayerTypeEnum.LayerTypeRasterCatalog, ID)
		_lstSubLayers = New List(Of MVLayer)

		' Sublayers are built only when the base layer is valid. An empty result adds a validation
		' error but does not clear Valid here.
		If Valid Then
			CanTile = True
			TilingMode = TilingModeEnum.TilingModeAlways
			' Runs while the list is still empty, so only the field is reset and no sublayer gets
			' a tile source.
			RasterTileSource = String.Empty

			_lstSubLayers = CreateSublayers()

			If _lstSubLayers Is Nothing Then
				_lstSubLayers = New List(Of MVLayer)
			End If

			If _lstSubLayers.Count = 0 Then
				ValidationMessages.Add(New ValidationMessage() With {.ValidationType = ValidationTypeEnum.ValidationError, .Message = My.Resources.Strings.MVLayer_CatalogEmpty})
			End If
		End If
	End Sub
#End Region


	''' <summary>
	''' A catalog without sublayers is never active, whatever the base reports.
	''' </summary>
	Public Overrides ReadOnly Property IsActive As Boolean
		Get
			If SubLayers Is Nothing OrElse SubLayers.Count = 0 Then
				Return False
			Else
				Return MyBase.IsActive
			End If

		End Get
	End Property

	Public Property RasterCompressionRate As Integer
		Get
			If _lstSubLayers.Count > 0 Then
				Return DirectCast(_lstSubLayers(0), MVRasterLayer).RasterCompressionRate
			End If
			' Fallback used when there are no sublayers; setting the value on an empty list
			' changes nothing, so the getter keeps returning 92.
			Return 92

		End Get
		Set(value As Integer)
			For Each l As MVRasterLayer In _lstSubLayers
				l.RasterCompressionRate = value
			Next
		End Set
	End Property

	Public ReadOnly Property CanUseTransparency As Boolean
		Get
			' Yields True for an empty catalog because the loop has nothing to reject.
			For Each l As MVRasterLayer In _lstSubLayers
				If Not l.CanUseTransparency Then Return False
			Next
			Return True
		End Get
	End Property

	Friend Overrides Property DoTile As Boolean
		Get
			If _lstSubLayers.Count > 0 Then
				Return DirectCast(_lstSubLayers(0), MVRasterLayer).DoTile
			End If
			Return True

		End Get
		Set(value As Boolean)

			For Each l As MVRasterLayer In _lstSubLayers
				l.DoTile = value
			Next
		End Set
	End Property

	Public Property UseTransparency As Boolean
		Get
			If _lstSubLayers.Count > 0 Then
				Return DirectCast(_lstSubLayers(0), MVRasterLayer).UseTransparency
			End If
			Return False

		End Get
		Set(value As Boolean)
			For Each l As MVRasterLayer In _lstSubLayers
				l.UseTransparency = value
			Next
		End Set
	End Property

	''' <summary>
	''' Each sublayer gets "&lt;value&gt;\&lt;sublayer ID&gt;_files" only if that folder exists,
	''' e.g. "C:\tiles" and "L1-2" give "C:\tiles\L1-2_files". Otherwise the sublayer keeps its
	''' previous source.
	''' </summary>
	Public Property RasterTileSource As String
		Get
			Return _strRasterTileSource
		End Get
		Set(value As String)
			_strRasterTileSource = value

			For Each l As MVRasterLayer In _lstSubLayers
				Dim strPath As String = value & "\" & l.ID & "_files"
				If System.IO.Directory.Exists(strPath) Then
					l.RasterTileSource = strPath
				End If

			Next
		End Set
	End Property


	Public Property RasterMaxZoomLevel As Integer
		Get
			If _lstSubLayers.Count > 0 Then
				Return DirectCast(_lstSubLayers(0), MVRasterLayer).RasterMaxZoomLevel
			End If
			Return 0
		End Get
		Set(value As Integer)
			For Each l As MVRasterLayer In _lstSubLayers
				l.RasterMaxZoomLevel = value
			Next
		End Set
	End Property

	Friend Overrides Property NeedsClipping As Boolean
		Get
			If _lstSubLayers.Count > 0 Then
				' Read without a cast, unlike the setter, which casts each sublayer to
				' MVRasterLayer.
				Return _lstSubLayers(0).NeedsClipping
			End If
			Return False
		End Get
		Set(value As Boolean)
			For Each l As MVRasterLayer In _lstSubLayers
				l.NeedsClipping = value
			Next
		End Set
	End Property


	Public Property RasterFormat As RasterFormatEnum
		Get
			If _lstSubLayers.Count > 0 Then
				Return DirectCast(_lstSubLayers(0), MVRasterLayer).RasterFormat
			End If
			Return RasterFormatEnum.Png
		End Get
		Set(value As RasterFormatEnum)
			For Each l As MVRasterLayer In _lstSubLayers
				l.RasterFormat = value
			Next
		End Set
	End Property

	Public Property RasterTileSize As Integer
		Get
			If _lstSubLayers.Count > 0 Then
				Return DirectCast(_lstSubLayers(0), MVRasterLayer).RasterTileSize
			End If
			Return 256
		End Get
		Set(value As Integer)
			For Each l As MVRasterLayer In _lstSubLayers
				l.RasterTileSize = value
			Next
		End Set
	End Property

	''' <summary>
	''' Reads and writes the same sublayer RasterMaxZoomLevel as RasterMaxZoomLevel. Only the
	''' empty-list default differs: -1 instead of 0.
	''' </summary>
	Public Property RasterMaxZoomLevels As Integer
		Get
			If _lstSubLayers.Count > 0 Then
				Return DirectCast(_lstSubLayers(0), MVRasterLayer).RasterMaxZoomLevel
			End If
			Return -1
		End Get
		Set(value As Integer)
			For Each l As MVRasterLayer In _lstSubLayers
				l.RasterMaxZoomLevel = value
			Next
		End Set
	End Property

	Public ReadOnly Property SubLayers As List(Of MVLayer)
		Get
			Return _lstSubLayers
		End Get
	End Property

	''' <summary>
	''' Takes the largest default among the sublayers, e.g. 12 and 14 give 14. The result is -1 when
	''' there are none.
	''' </summary>
	Public Function GetDefaultRasterMaxZoomLevel() As Integer
		Dim intResult As Integer = -1
		For Each l As MVRasterLayer In _lstSubLayers
			intResult = Math.Max(l.GetDefaultRasterMaxZoomLevel(), intResult)
		Next
		Return intResult
	End Function

	Public Overrides Function GetSvgCode(mvProject As MVProject) As List(Of XElement)
		Dim svgContainers As List(Of XElement) = MyBase.GetSvgCode(mvProject)

		' Assumes the base class returned at least two containers; index 1 is the group that
		' receives the tiles.
		Dim groupGroup As XElement = svgContainers(1)
		groupGroup.Add(New XAttribute(ProjectFactory.ProjectNamespace + "scaleEle", String.Empty))
		groupGroup.Add(New XAttribute(ProjectFactory.ProjectNamespace + "styleprop", String.Empty))
		DoProgressStep(Name & ": exporting tiles", 0)
		' Walks the sublayers in reverse order. Progress is 100 - i*100/Count, so with 4 sublayers
		' it reports 25, 50, 75, 100 for i = 3 down to 0.
		For i As Integer = SubLayers.Count - 1 To 0 Step -1
			Dim lyr As MVLayer = SubLayers(i)
			DoProgressStep(Name & ": exporting tiles", CInt(100 - i * 100 / SubLayers.Count))
			groupGroup.Add(lyr.GetSvgCode(mvProject))
		Next
		' Clears the progress display once all tiles are exported.
		DoProgressStep(String.Empty, 0)
		Return svgContainers
	End Function

	Friend Overrides Function GetJSSettings() As String
		Dim builder As New System.Text.StringBuilder
		builder.AppendLine(MyBase.GetJSSettings())

		For Each lyr As MVLayer In _lstSubLayers
			' Invalid sublayers contribute no settings.
			If lyr.Valid Then
				builder.AppendLine(lyr.GetJSSettings())
			End If
		Next
		Return builder.ToString
	End Function

#Region "Private Functions"
	''' <summary>
	''' A layer of neither catalog type yields an empty list, which the constructor reports as an
	''' empty catalog.
	''' </summary>
	Private Function CreateSublayers() As List(Of MVLayer)

		If TypeOf Layer Is IRasterCatalogLayer Then
			Return CreateSublayersFromRasterCatalogLayer()
		ElseIf TypeOf Layer Is IGdbRasterCatalogLayer Then
			Return CreateSublayersFromGDBRasterCatalogLayer()
		Else
			Return New List(Of MVLayer)
		End If

	End Function

	Private Function CreateSublayersFromGDBRasterCatalogLayer() As List(Of MVLayer)
		Dim lstSubLayers As New List(Of MVLayer)

		Dim pFL As IFeatureLayer = CType(Layer, IFeatureLayer)
		Dim pFC As IFeatureClass = pFL.FeatureClass
		Dim pGRCL As IGdbRasterCatalogLayer = CType(pFL, IGdbRasterCatalogLayer)
		Dim pRenderS As ESRI.ArcGIS.esriSystem.IArray = pGRCL.Renderers
		Dim vntRenderUse As Boolean() = pGRCL.RendererUsage
		Dim pRasterRend As IRasterRenderer = Nothing
		Dim i As Integer
		' Uses the first renderer that is flagged in use and is a raster renderer. If none is
		' found, Nothing is passed when the raster layers are created.
		If pRenderS IsNot Nothing And IsValidArray(vntRenderUse) Then
			For i = 0 To UBound(vntRenderUse)
				If vntRenderUse(i) = True Then
					If TypeOf pRenderS.Element(i) Is IRasterRenderer Then
						pRasterRend = CType(pRenderS.Element(i), IRasterRenderer)
						Exit For
					End If
				End If
			Next i
		End If


		' The counter advances for every cursor row, including skipped ones, so IDs follow row
		' position: the second row is "<ID>-2" even if the first was dropped.
		Dim intSubLayers As Integer = 1
		Dim rasterCatalogItemCursor As IFeatureCursor = pFL.Search(Nothing, True)
		Dim rasterCatalogItem As IRasterCatalogItem = Nothing

		Do
			Dim RasterLayer As IRasterLayer = Nothing
			Dim RasterDS As IRasterDataset = Nothing

			rasterCatalogItem = DirectCast(rasterCatalogItemCursor.NextFeature(), IRasterCatalogItem)
			If rasterCatalogItem Is Nothing Then
				Exit Do
			End If

			' A failure to open the dataset is swallowed. RasterDS stays Nothing and the path
			' stays empty, so the existence test below fails and the item is skipped.
			Try
				RasterDS = rasterCatalogItem.RasterDataset
			Catch ex As Exception
			End Try

			Dim pDs As IDataset = CType(RasterDS, IDataset)
			Dim bIsRemoteDS As Boolean = False
			Dim strWspF As String = String.Empty

			If RasterDS IsNot Nothing Then
				RasterLayer = AOHelpers.CreateRasterLayer(RasterDS, pRasterRend)
				strWspF = Replace(RasterDS.CompleteName, "/", "\")
				' Items that are not plain files are still accepted in three cases: remote
				' database workspaces, personal geodatabase items whose .mdb exists, and file
				' geodatabase rasters. For example, "C:\d\x.mdb\cat\r" is cut back to "C:\d\x.mdb"
				' for the file check.
				If TypeOf pDs.Workspace Is IRemoteDatabaseWorkspace Then bIsRemoteDS = True
				If InStr(strWspF, ".mdb") > 0 And IO.File.Exists(Left(strWspF, InStr(strWspF, ".mdb") + 3)) = True Then bIsRemoteDS = True
				If RasterDS.Format = "FGDBR" Then bIsRemoteDS = True

			End If
			If System.IO.File.Exists(strWspF) Or System.IO.Directory.Exists(strWspF) Or bIsRemoteDS Then
				Dim strRasterLayerId As String = ID & "-" & intSubLayers.ToString
				Dim pMVRaster As MVLayer = MVLayer.CreateLayer(RasterLayer, strRasterLayerId)
				pMVRaster.IsLayerPartOfLegend = False
				' Sublayers that fail validation are dropped without a message.
				If pMVRaster.Valid Then lstSubLayers.Add(pMVRaster)
			End If
			intSubLayers += 1
		Loop While rasterCatalogItem IsNot Nothing

		' Frees the COM cursor explicitly rather than waiting for garbage collection.
		If System.Runtime.InteropServices.Marshal.IsComObject(rasterCatalogItemCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(rasterCatalogItemCursor)
		Return lstSubLayers
	End Function

	Private Function CreateSublayersFromRasterCatalogLayer() As List(Of MVLayer)
		Dim lstSubLayers As New List(Of MVLayer)
		Dim rasterCatalogLayer As IRasterCatalogLayer = DirectCast(Layer, IRasterCatalogLayer)

		If rasterCatalogLayer.Valid Then

			Dim pRasterDs As IRasterDataset = Nothing
			Dim strRasterPath2 As String = String.Empty


			Dim pRCT As IRasterCatalogTable = rasterCatalogLayer.CatalogTable
			Dim intCount As Integer = pRCT.Size

			For i As Integer = 0 To intCount - 1
				pRasterDs = Nothing
				strRasterPath2 = String.Empty
				Try
					' The table is indexed by position, but the dataset is fetched by the OID
					' found at that position; failures are swallowed.
					Dim intOID As Integer = pRCT.OID(i)
					pRasterDs = pRCT.RasterDataset(intOID)
				Catch
				End Try
				If pRasterDs IsNot Nothing Then
					strRasterPath2 = pRasterDs.CompleteName.Replace("/", "\")
				Else
					' Falls back to the table's stored raster name so that the existence check can
					' still run.
					strRasterPath2 = pRCT.RasterName(i).Replace("/", "\")
				End If
				If System.IO.File.Exists(strRasterPath2) Then
					Dim pRasterLayer As IRasterLayer = Nothing
					If pRasterDs IsNot Nothing Then
						pRasterLayer = AOHelpers.CreateRasterLayer(pRasterDs, rasterCatalogLayer.Renderer)
					End If
					' The suffix here is the zero-based table position, unlike the one-based
					' counter used for geodatabase catalogs.
					Dim strRasterLayerId As String = ID & "-" & i.ToString
					Dim pMVRaster As MVLayer = MVLayer.CreateLayer(pRasterLayer, strRasterLayerId)
					pMVRaster.IsLayerPartOfLegend = False
					If pMVRaster.Valid Then lstSubLayers.Add(pMVRaster)
				End If
			Next
			' If any item is missing or invalid, the whole catalog layer is marked invalid. The
			' sublayers that were found are still returned.
			If lstSubLayers.Count <> pRCT.Size Then
				Valid = False
			End If

		End If


		Return lstSubLayers
	End Function
	''' <summary>
	''' Returns True only for a non-empty array. UBound of an empty array is -1, and a failed UBound
	''' also leaves -1, so both give False.
	''' </summary>
	Private Function IsValidArray(ByVal vntArray As Object) As Boolean

		If vntArray Is Nothing Then Return False
		If Not IsArray(vntArray) Then Return False

		Dim intNumElements As Integer = -1
		Try
			intNumElements = UBound(CType(vntArray, System.Array))
		Catch ex As Exception
		End Try

		If intNumElements = -1 Then
			Return False
		Else
			Return True
		End If

	End Function
#End Region
End Class
End Namespace

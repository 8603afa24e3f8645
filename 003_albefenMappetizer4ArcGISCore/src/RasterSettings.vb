''' <summary>
''' Settings for the raster tiles of the project's raster layers.
''' </summary>
Public Class RasterSettings
    Private _blnUseTransparency As Boolean
    Private _intRasterTileSize As Integer
    Private _intRasterMaxZoomLevel As Integer
    Private _intRasterCompressionRate As Integer
    Private _objProject As MVProject
    Private _strRasterFormat As String

    ''' <summary>
    ''' Settings for the raster tiles of the project's raster layers.
    ''' </summary>
    ''' <param name="exportProject">Parent project</param>
    Friend Sub New(ByVal exportProject As MVProject)
        ' This must be set before the assignments below, because each setter calls
        ' UpdateRasterLayers, which reads the project's layers. Construction therefore pushes
        ' the settings to the existing raster layers five times.
        _objProject = exportProject
        ' The format goes first because its setter clears transparency for anything but png,
        ' and UseTransparency is set afterwards.
        Me.RasterFormat = "auto"
        ' -1 lets the tool choose the best zoom level automatically.
        Me.RasterMaxZoomLevel = -1
        Me.RasterTileSize = 256
        Me.UseTransparency = False
        Me.RasterCompressionRate = 92
    End Sub

    ''' <summary>
    ''' This property defines the raster format of the tile images and can be set explicitly
    ''' to "jpg" or "png", otherwise the tool will use "jpg" for rasters and layers without 
    ''' transparency and "png" for layers with transparency. 
    ''' </summary>
    ''' <remarks></remarks>
    Public Property RasterFormat() As String
        Get
            Return _strRasterFormat
        End Get
        Set(ByVal value As String)
            _strRasterFormat = value
            ' The png check ignores case, so "PNG" keeps transparency, while any other value,
            ' "auto" included, turns it off. The value must not be Nothing, since ToLower
            ' would throw. Only this setter keeps the rule: setting UseTransparency to True
            ' after a jpg format leaves it True.
            If Not _strRasterFormat.ToLower = "png" Then
                _blnUseTransparency = False
            End If
            UpdateRasterLayers()
        End Set
    End Property

    ''' <summary>
    ''' This property let you define the size of the tiles in the raster cache in pixels. 
    ''' </summary>
    ''' <remarks></remarks>
    Public Property RasterTileSize() As Integer
        Get
            Return _intRasterTileSize
        End Get
        Set(ByVal value As Integer)
            _intRasterTileSize = value
            UpdateRasterLayers()
        End Set
    End Property

    ''' <summary>
    ''' This property let you define the maximum zoomlevel per rasterlayer. Use "-1" to automatically 
    ''' choose the best zoom level.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property RasterMaxZoomLevel() As Integer
        Get
            Return _intRasterMaxZoomLevel
        End Get
        Set(ByVal value As Integer)
            _intRasterMaxZoomLevel = value
            UpdateRasterLayers()
        End Set
    End Property

    ''' <summary>
    ''' This property defines whether the tiles in a raster cache use transparency.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property UseTransparency() As Boolean
        Get
            Return _blnUseTransparency
        End Get
        Set(ByVal value As Boolean)
            _blnUseTransparency = value
            UpdateRasterLayers()
        End Set
    End Property

    ''' <summary>
    ''' This property sets the compression rate of the raster images created.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property RasterCompressionRate() As Integer
        Get
            Return _intRasterCompressionRate
        End Get
        Set(ByVal value As Integer)
            _intRasterCompressionRate = value
            UpdateRasterLayers()
        End Set
    End Property

    ''' <summary>
    ''' Pushes all current settings to every raster and raster catalog layer, overwriting values
    ''' set on single layers.
    ''' </summary>
    Private Sub UpdateRasterLayers()
        For Each rasterLayer As Layers.MVRasterLayer In _objProject.Layers(LayerTypeEnum.LayerTypeRaster, True, True)
            ' The "auto" test is case-sensitive and leaves each layer's own format untouched.
            ' Enum.Parse ignores case ("jpg" gives Jpg) and throws for any other name.
            If _strRasterFormat <> "auto" Then
                rasterLayer.RasterFormat = CType([Enum].Parse(GetType(RasterFormatEnum), Me.RasterFormat, True), RasterFormatEnum)
            End If
            rasterLayer.RasterTileSize = RasterTileSize
            rasterLayer.RasterMaxZoomLevel = RasterMaxZoomLevel
            rasterLayer.RasterCompressionRate = RasterCompressionRate
            rasterLayer.UseTransparency = UseTransparency
        Next
        For Each rasterCatalogLayer As Layers.MVRasterCatalogLayer In _objProject.Layers(LayerTypeEnum.LayerTypeRasterCatalog, True, True)
            If _strRasterFormat <> "auto" Then
                rasterCatalogLayer.RasterFormat = CType([Enum].Parse(GetType(RasterFormatEnum), Me.RasterFormat, True), RasterFormatEnum)
            End If
            rasterCatalogLayer.RasterTileSize = RasterTileSize
            rasterCatalogLayer.RasterMaxZoomLevel = RasterMaxZoomLevel
            rasterCatalogLayer.RasterCompressionRate = RasterCompressionRate
            rasterCatalogLayer.UseTransparency = UseTransparency
        Next
    End Sub
End Class

' Stand-in for ArcObjects (part of the host ArcMap), not the real library: rasters as plain sizes, raster workspaces as folders.
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.DataSourcesRaster

    Public Interface IRasterProps
        Property Width As Integer
        Property Height As Integer
    End Interface

    Public Interface IRasterAnalysisProps
        ReadOnly Property RasterDataset As IRasterDataset
        ReadOnly Property PixelWidth As Double
        ReadOnly Property PixelHeight As Double
    End Interface

    ''' <summary>A raster of Width x Height cells, each PixelWidth x PixelHeight map units, read from RasterDataset.</summary>
    Public Class RasterClass
        Implements IRaster, IRasterProps, IRasterAnalysisProps
        Public Property Width As Integer Implements IRasterProps.Width
        Public Property Height As Integer Implements IRasterProps.Height
        Public Property RasterDataset As IRasterDataset Implements IRasterAnalysisProps.RasterDataset
        Public Property PixelWidth As Double = 1 Implements IRasterAnalysisProps.PixelWidth
        Public Property PixelHeight As Double = 1 Implements IRasterAnalysisProps.PixelHeight
    End Class

    ''' <summary>Raster workspaces are folders, opened as file geodatabase folders are.</summary>
    Public Class RasterWorkspaceFactory
        Inherits FileGDBWorkspaceFactory
    End Class

End Namespace

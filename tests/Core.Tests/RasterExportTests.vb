Imports albefen.Mappetizer4ArcGIS.Core
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Drawing

''' <summary>Raster layers go through the wrappers in Data/tools (ImageMagick's convert, vips dzsave).</summary>
Public Class RasterExportTests

    ''' <summary>
    ''' This is the smallest IRasterRenderer the raster layers here need; it carries only a
    ''' resampling type.
    ''' </summary>
    Private Class Renderer
        Implements IRasterRenderer
        Public Property ResamplingType As rstResamplingTypes Implements IRasterRenderer.ResamplingType
    End Class

    ''' <summary>A 600 x 300 px picture, red with a black left half, over 1000..4000 x 1000..2500.</summary>
    Private Shared Function Dataset(standIn As StandInMap, name As String, format As Imaging.ImageFormat) As RasterDataset
        ' The extension is the lower-cased format name, e.g. Scan.tiff or sheet1.png.
        Dim file = Path.Combine(standIn.Folder, name & "." & format.ToString().ToLower())
        ' Pixels 0..299 across are black and 300..599 are red; the export test later checks one
        ' pixel of each half.
        Using bmp As New Bitmap(600, 300), g = Graphics.FromImage(bmp)
            g.Clear(Color.Red)
            g.FillRectangle(Brushes.Black, 0, 0, 300, 300)
            bmp.Save(file, format)
        End Using
        ' The sizes match the extent below: 600 px x pixel size 5 = 3000 map units (1000..4000),
        ' and 300 x 5 = 1500 (1000..2500).
        Dim raster As New RasterClass With {.Width = 600, .Height = 300, .PixelWidth = 5, .PixelHeight = 5}
        ' The dataset and the raster point at each other. The spatial reference is read from the
        ' map when Dataset runs, so the map's reference has to be set first.
        raster.RasterDataset = New RasterDataset With {.CompleteName = file, .Format = format.ToString(), .Raster = raster,
            .SpatialReference = standIn.Map.SpatialReference, .Extent = New EnvelopeClass With {.XMin = 1000, .YMin = 1000, .XMax = 4000, .YMax = 2500}}
        Return CType(raster.RasterDataset, RasterDataset)
    End Function

    <Fact>
    Public Sub RastersAndCatalogsBecomeDeepZoomTilesOrOneTransparentImage()
        Using standIn As New StandInMap()
            ' This is set before any dataset is built, because Dataset takes the map's spatial
            ' reference.
            standIn.Map.SpatialReference = New UnknownCoordinateSystemClass
            ' The first pass adds Photo as a PNG; the second adds Scan as a TIFF.
            For Each tif In {False, True}
                Dim layer As New RasterLayerClass With {.Name = If(tif, "Scan", "Photo"), .Renderer = New Renderer}
                layer.CreateFromDataset(Dataset(standIn, layer.Name, If(tif, Imaging.ImageFormat.Tiff, Imaging.ImageFormat.Png)))
                standIn.Map.AddLayer(layer)
            Next
            Dim sheets As New RasterCatalogLayerClass With {.Name = "Sheets", .Renderer = New Renderer}
            ' The catalog has two PNG items, sheet1 and sheet2, each with the same 600 x 300
            ' picture.
            sheets.Datasets.AddRange({Dataset(standIn, "sheet1", Imaging.ImageFormat.Png), Dataset(standIn, "sheet2", Imaging.ImageFormat.Png)})
            standIn.Map.AddLayer(sheets)
            Dim messages As String = String.Empty
            Dim project = New ProjectFactory().CreateProject(standIn.Application(), messages)
            project.ExportPath = Path.Combine(standIn.Folder, "web")
            Dim scan = CType(project.GetLayerByName("scan"), MVRasterLayer)
            ' Scan is not tiled and uses transparency, so it is expected as one PNG, th3.png,
            ' rather than Deep Zoom tiles.
            scan.TilingMode = TilingModeEnum.TilingModeNone
            scan.UseTransparency = True
            ' The wizard's "maximum zoom level" box starts at the default: 600 px need level 10 (2^10 >= 600).
            Dim photo = CType(project.GetLayerByName("photo"), MVRasterLayer)
            photo.RasterMaxZoomLevel = photo.GetDefaultRasterMaxZoomLevel()

            Assert.True(New ExportFactory().ExportArcMapFrame(project))

            Dim images = Path.Combine(project.ExportPath, "images")
            ' Deep Zoom: level 10 holds 600 px in three 256 px columns, level 0 one pixel.
            Assert.True(File.Exists(Path.Combine(images, "th2_files/10/2_1.png")))
            Assert.True(File.Exists(Path.Combine(images, "th2_files/0/0_0.png")))
            Dim js = File.ReadAllText(Path.Combine(project.ExportPath, "embfiles/variables.js"))
            ' The rules carry tile size 256, top level 10 and the source size 600 x 300. The 3000
            ' x 1500 extent keeps its 2:1 ratio as 10000 x 5000.
            Assert.Contains("new MV.DeepZoomRules({X:0,Y:5000,Width:10000,Height:5000,Ext:""png""},""th2"",256,10,600,300);", js)
            ' The catalog's two items are tiled as sublayers th4-0 and th4-1.
            Assert.Contains("new MV.Layer(""th4"",{Layertype:""GroupLayer""});", js)
            ' The second catalog item is tiled with the same tile size, levels and pixel size as a
            ' single raster.
            Assert.Contains("""th4-1"",256,10,600,300);", js)
            ' Each item's tiles sit in their own folder, here th4-0_files for the first.
            Assert.True(File.Exists(Path.Combine(images, "th4-0_files/10/2_1.png")))
            ' The untiled Scan is placed in the map SVG as a link to its single image.
            Assert.Contains("xlink:href=""../images/th3.png""", File.ReadAllText(Path.Combine(project.ExportPath, "embfiles/map.svg")))
            Using png As New Bitmap(Path.Combine(images, "th3.png"))
                ' Pixel (10,10) lies in the black half, which must come out fully transparent.
                ' Pixel (590,10) lies in the red half, which must stay opaque red.
                Assert.Equal(0, png.GetPixel(10, 10).A)
                Assert.Equal(Color.Red.ToArgb(), png.GetPixel(590, 10).ToArgb())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TiledFeatureAndGraphicsLayersGoToSvgTiles()
        Using standIn As New StandInMap()
            ' This places 300 squares on a 20 x 15 grid, 150 units apart, starting at (1000,1000).
            ' For example, i = 299 gives column 19 and row 14, at (3850, 3100). One more square
            ' with size argument 3000 follows at (1000,1000).
            standIn.AddLayer("Plots", esriGeometryType.esriGeometryPolygon, &HFF00FF,
                Enumerable.Range(0, 300).Select(Function(i) StandInMap.Square(1000 + (i Mod 20) * 150, 1000 + (i \ 20) * 150, 10)).Concat({StandInMap.Square(1000, 1000, 3000)}).ToArray())
            ' A graphics layer bound to layer 0 holds one text element. Its text is expected in
            ' the txt0 tiles below th0.
            Dim notes As New GraphicsLayerClass With {.Name = "Notes", .AssociatedLayer = standIn.Map.Layer(0)}
            notes.AddElement(New TextElementClass With {.Text = "Market", .Geometry = New PointClass(1000, 2000)})
            CType(standIn.Map.BasicGraphicsLayer, CompositeGraphicsLayerClass).AddLayer(notes)
            Dim messages As String = String.Empty
            Dim project = New ProjectFactory().CreateProject(standIn.Application(), messages)
            project.ExportPath = Path.Combine(standIn.Folder, "web")
            ' Tiling is forced on both feature layers, whatever their feature counts.
            project.GetLayerByName("plots").TilingMode = TilingModeEnum.TilingModeAlways
            project.GetLayerByName("towns").TilingMode = TilingModeEnum.TilingModeAlways

            Assert.True(New ExportFactory().ExportArcMapFrame(project))

            Dim read = Function(name As String) File.ReadAllText(Path.Combine(project.ExportPath, name))
            ' 301 polygons give 2 x 2 tiles (level 1) below one (level 0): the big square does not fit a small tile.
            Assert.Contains("new MV.SVGTileRules({X:0,Y:0,Width:10000,Height:10000,XTilesNum:2,YTilesNum:2,Ext:""svg""},""th2"",5000,1);", read("embfiles/variables.js"))
            ' Level 0: the big square spans the whole 10000-unit width, so 3000 map units scale to
            ' 10000.
            Assert.Contains("d=""M0 10000h10000v-10000h-10000z""", read("svg/th2/0/0_0.svg"))
            ' Level 1: the first small square, at the lower-left corner, lies in tile 0_1. Its 10
            ' units become 10 x 10000 / 3000 = 33.333.
            Assert.Contains("id=""th2rec1"" class=""th2leg0MAP"" d=""M0 10000h33.333", read("svg/th2/1/0_1.svg"))
            Assert.Contains("<circle cx=""0"" cy=""6666.667""", read("svg/th0/0/0_0.svg"))
            ' The text element gets its own tile tree under th0's folder.
            Assert.Contains(">Market</text>", read("svg/th0/txt0/0/0_0.svg"))
        End Using
    End Sub
End Class

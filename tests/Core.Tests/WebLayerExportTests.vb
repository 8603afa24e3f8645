Imports System.Net
Imports System.Net.Sockets
Imports System.Xml
Imports albefen.Mappetizer4ArcGIS.Core
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GISClient

Public Class WebLayerExportTests

    ''' <summary>Exports the map in Web Mercator after setUp has set the project; gives a reader of the export's files.</summary>
    Private Shared Function Export(standIn As StandInMap, setUp As Action(Of MVProject)) As Func(Of String, String)
        ' Web Mercator (3857) is set before the project is created, so the project and the web
        ' layers see that spatial reference.
        standIn.Map.SpatialReference = New SpatialReferenceClass("WGS_1984_Web_Mercator_Auxiliary_Sphere", 3857)
        Dim messages As String = String.Empty
        Dim project = New ProjectFactory().CreateProject(standIn.Application(), messages)
        project.ExportPath = Path.Combine(standIn.Folder, "web")
        setUp(project)
        Assert.True(New ExportFactory().ExportArcMapFrame(project))
        ' The returned reader closes over the export path, so callers pass names such as
        ' "embfiles/variables.js".
        Return Function(name) File.ReadAllText(Path.Combine(project.ExportPath, name))
    End Function

    <Fact>
    Public Sub WmsAndWmtsLayersAreWrittenWithTheirServiceUrls()
        ' The port is picked as in the other tests: listen on port 0, read the port, then stop.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Using server As New HttpListener, standIn As New StandInMap()
            server.Prefixes.Add("http://127.0.0.1:" & port & "/")
            server.Start()
            ' The WMTS service offers no GetTile operation, so the layer reads the capabilities it serves.
            server.GetContextAsync().ContinueWith(Sub(t)
                Dim bytes = Text.Encoding.UTF8.GetBytes("<Capabilities xmlns=""http://www.opengis.net/wmts/1.0"" xmlns:ows=""http://www.opengis.net/ows/1.1""><Contents><Layer>" &
                    "<ows:Identifier>relief</ows:Identifier><TileMatrixSetLink><TileMatrixSet>grid_18</TileMatrixSet></TileMatrixSetLink>" &
                    "<ResourceURL template=""http://tiles.test/relief/{TileMatrixSet}/{TileMatrix}/{TileRow}/{TileCol}.png""/></Layer></Contents></Capabilities>")
                t.Result.Response.OutputStream.Write(bytes, 0, bytes.Length)
                t.Result.Response.Close()
            End Sub)
            Dim wmts As New WMTSServiceDescription
            ' Only a GetCapabilities URL is given, and it points at the local server.
            wmts.OperationUrls("GetCapabilities") = "http://127.0.0.1:" & port & "/wmts"
            standIn.Map.AddLayer(New WMTSLayerClass With {.Name = "Relief", .WMTSServiceDescription = wmts, .WMTSLayerDescription = New WMTSLayerDescription With {.Identifier = "relief"}})
            ' One with a GetTile operation, whose URL is built from the descriptions.
            Dim grid As New WMTSTileMatrixSet With {.Identifier = "EPSG:3857"}
            ' The two tile matrices are listed in order 0 and 1, which gives MaxZoom 1 and the two
            ' scale denominators in that order.
            grid.TileMatrices.AddRange({New WMTSTileMatrix With {.Identifier = "EPSG:3857:0", .ScaleDenominator = 559082264}, New WMTSTileMatrix With {.Identifier = "EPSG:3857:1", .ScaleDenominator = 279541132}})
            Dim kvp As New WMTSServiceDescription
            kvp.OperationUrls("GetTile") = "http://tiles.test/wmts"
            kvp.TileMatrixSets.Add(grid)
            Dim streets As New WMTSLayerDescription With {.Identifier = "streets", .WGS84BoundingBox = New EnvelopeClass With {.XMin = 0, .YMin = 0, .XMax = 5000, .YMax = 4000}}
            ' JPEG comes first in the list, yet the expected URL uses image/png.
            streets.ImageFormats.AddRange({"image/jpeg", "image/png"})
            streets.TileMatrixSetLinks.Add(grid)
            standIn.Map.AddLayer(New WMTSLayerClass With {.Name = "Streets", .WMTSServiceDescription = kvp, .WMTSLayerDescription = streets})
            Dim wms As New WMSLayerDescription With {.Name = "roads", .WMSVersion = "1.1.1"}
            ' The list offers EPSG:4326 and EPSG:3857, and the expected GetMap URL uses EPSG:3857,
            ' the map's own system.
            wms.SRSList.AddRange({"EPSG:4326", "EPSG:3857"})
            wms.ImageFormats.AddRange({"image/jpeg", "image/png"})
            standIn.Map.AddLayer(New WMSLayerClass With {.Name = "Roads", .WMSLayerDescription = wms, .WMSServiceDescription = New WMSServiceDescription With {.Url = "http://maps.test/wms"}})

            ' No project setting is needed; the layers on the map are enough.
            Dim variables = Export(standIn, Sub(p)
                                            End Sub)("embfiles/variables.js")
            Assert.Contains("Data:""http://maps.test/wms?VERSION=1.1.1&REQUEST=GetMap&LAYERS=roads&STYLES=&SRS=EPSG:3857&FORMAT=image/png&TRANSPARENT=TRUE""", variables)
            ' From the capabilities template, {TileMatrixSet} is filled with grid_18, while the
            ' tile matrix, row and column become {z}, {y} and {x}.
            Assert.Contains("Data:""http://tiles.test/relief/grid_18/{z}/{y}/{x}.png"",MaxZoom:18", variables)
            Assert.Contains("LAYER=streets\u0026FORMAT=image/png\u0026TILEMATRIXSET=EPSG:3857\u0026TILEMATRIX=EPSG:3857:{z}\u0026TILEROW={y}\u0026TILECOL={x}"",MaxZoom:1,xMin:0,yMin:0,xMax:5000,yMax:4000,ScaleDenominators:[559082264,279541132]", variables)
        End Using
    End Sub

    <Fact>
    Public Sub BasemapsAndMashupLayersAreWrittenIntoThePageScripts()
        Using standIn As New StandInMap()
            Dim basemap As New BasemapLayer With {.Name = "Basemap"}
            For Each name In {"OpenStreetMap", "Bing Maps Road", "World Street Map"}
                ' Each sublayer is an empty group named after a basemap service; the expected
                ' output below shows which service each name gives.
                basemap.Add(New BasemapSubLayer(New GroupLayer With {.Name = name}))
            Next
            standIn.Map.AddLayer(basemap)
            ' A custom basemap as the wizard offers it from basemaps.xml.
            Dim offered As New XmlDocument
            ' The first Web Mercator entry of the offered basemaps file feeds the custom layer and
            ' its expected URL.
            offered.Load(IOHelpers.BasemapsFilePath(False))
            Dim entry = offered.SelectSingleNode("Basemaps/WebMercator/Basemap")

            Dim read = Export(standIn, Sub(p)
                                           Dim custom = p.CreateBaseLayer()
                                           custom.SetServerURL(entry("URL").InnerText)
                                           custom.Subdomains = entry("Subdomains").InnerText
                                           custom.AliasName = entry("Name").InnerText
                                           ' The key is written to bingmapkey.js, and the page
                                           ' must load that script.
                                           p.SetBingMapKey("key-123")
                                           ' Each of the three web services adds its own layer to
                                           ' variables.js.
                                           For Each service In {WebServiceTypeEnum.WebServiceTypeWikipedia, WebServiceTypeEnum.WebServiceTypePanoramio, WebServiceTypeEnum.WebServiceTypeRouting}
                                               p.WebServices.Add(service)
                                           Next
                                       End Sub)
            Dim variables = read("embfiles/variables.js")
            For Each expected In {"url: ""http://{subdomain}.tile.openstreetmap.org/{z}/{x}/{y}.png"",", "new MV.BingMapServer(""thBl"",""Bing_Maps_Road"",BMKey,""Road"",",
                                  "url: """ & AOHelpers.GetBasemapURL("World Street Map") & """,", "url: """ & entry("URL").InnerText & """,", "subDomains: new Array(""a"",""b"",""c""),",
                                  "Layertype:""WikipediaLayer""", "Layertype:""PanoramioLayer""", "new MV.Layer(""thro"""}
                Assert.Contains(expected, variables)
            Next
            Assert.Contains("return ""key-123"";", read("embfiles/bingmapkey.js"))
            Assert.Contains("bingmapkey.js", read("index.html"))
            ' Basemaps also take a geographic WGS84 map (the wizard's CanHaveBasemaps).
            Dim project = New ProjectFactory().CreateProject(standIn.Application(), "")
            Assert.False(AOHelpers.IsCoordinateSystem(project, CoordinateSytemEnum.WGS84))
            standIn.Map.SpatialReference = New SpatialReferenceClass("GCS_WGS_1984", 4326)
            ' The project was made before the change, yet the second check sees the new WGS84
            ' reference.
            Assert.True(AOHelpers.IsCoordinateSystem(project, CoordinateSytemEnum.WGS84))
        End Using
    End Sub
End Class

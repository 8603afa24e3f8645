Imports albefen.Mappetizer4ArcGIS.Core
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

''' <summary>Tools of the web map (identify, clusters, shared layers, site info, web services, data graphs,
''' database) turned on in a project made from the stand-in map, exported, and followed to their files.</summary>
Public Class PanelToolExportTests

    ''' <summary>Creates the project, lets configure set the tools, exports and returns the export folder.</summary>
    Private Shared Function Export(standIn As StandInMap, configure As Action(Of MVProject), Optional app As IApplication = Nothing) As String
        ' Project creation, export folder, configure and export in the wizard's order; app lets a
        ' test change the application's document before the project is made from it.
        Dim messages As String = String.Empty
        Dim project = New ProjectFactory().CreateProject(If(app, standIn.Application()), messages)
        project.ExportPath = Path.Combine(standIn.Folder, "web")
        configure(project)
        Assert.True(New ExportFactory().ExportArcMapFrame(project))
        Return project.ExportPath
    End Function

    Private Shared Function Read(folder As String, name As String) As String
        Return File.ReadAllText(Path.Combine(folder, name))
    End Function

    ''' <summary>
    ''' The lookup is by lowercase name; the cast to MVFeatureLayer reaches the settings for
    ''' identify, clusters and database access.
    ''' </summary>
    Private Shared Function Towns(project As MVProject) As MVFeatureLayer
        Return CType(project.GetLayerByName("towns"), MVFeatureLayer)
    End Function

    <Fact>
    Public Sub IdentifyAsTableWritesTheListHandlerAndScripts()
        Using standIn As New StandInMap()
            ' Identify as table makes the map's click handler ask for a list.
            Dim web = Export(standIn, Sub(p) Towns(p).IdentifySettings.IdentifyType = IdentifyTypeEnum.IdentifyAsTable)
            Assert.Contains("mv_identify(evt,'list')", Read(web, "embfiles/map.svg"))
            Assert.True(File.Exists(Path.Combine(web, "embfiles/identify.js")))
            ' A table alone does not copy chart.html, but the greybox scripts are copied.
            Assert.False(File.Exists(Path.Combine(web, "embfiles/chart.html")))
            Assert.True(File.Exists(Path.Combine(web, "greybox/gb_scripts.js")))
            ' The layer's attribute file numbers the fields in order as f0 and f1 and writes each
            ' feature as a record r with its id; here f0 holds 2 and f1 the name Towns 2.
            Assert.Contains("<r id=""rec2""><f0>2</f0><f1>Towns 2</f1></r>", Read(web, "embfiles/th0.xml"))
        End Using
    End Sub

    <Fact>
    Public Sub IdentifyAsChartWritesTheChartHandlerAndCopiesChartPage()
        Using standIn As New StandInMap()
            Dim web = Export(standIn, Sub(p)
                                          With Towns(p).IdentifySettings
                                              ' A pie chart of the NAME field, with labels for the
                                              ' left and bottom axes.
                                              .IdentifyType = IdentifyTypeEnum.IdentifyAsChart : .ChartType = DatagraphTypeEnum.PieGraph
                                              .ChartValueFieldIDs.Add(Towns(p).GetField("NAME").ID) : .LeftAxisLabel = "Count" : .BottomAxisLabel = "Town"
                                          End With
                                      End Sub)
            ' The handler's arguments in order: chart kind, chart type Pie, value field f1 (NAME),
            ' left axis label, bottom axis label.
            Assert.Contains("mv_identify(evt,'chart','Pie','f1','Count','Town')", Read(web, "embfiles/map.svg"))
            Assert.True(File.Exists(Path.Combine(web, "embfiles/chart.html")))
            Assert.True(File.Exists(Path.Combine(web, "embfiles/tools.js")))
        End Using
    End Sub

    <Fact>
    Public Sub PointClustersWriteTheClusterHandlerAndCopyTheSymbols()
        Using standIn As New StandInMap()
            ' Clusters default to image symbols; the towns are no longer drawn as circles in
            ' map.svg but written with their coordinates to th0.xml.
            Dim web = Export(standIn, Sub(p) Towns(p).PointClusterSettings.IsActivated = True)
            Dim svg = Read(web, "embfiles/map.svg")
            Assert.Contains("mv_cluster(evt)", svg)
            Assert.DoesNotContain("<circle", svg)
            ' The town at (3000, 2500) maps to x 6666.667 and y 5000, and the e attribute gives
            ' each of them twice.
            Assert.Contains("<r id=""rec2"" e=""6666.667,6666.667,5000,5000"">", Read(web, "embfiles/th0.xml"))
            ' The default cluster class: 2 to 10 points, width and height 30, radius 15, the cyan
            ' image, zoom on click.
            Assert.Contains("new MV.Layer(""th0"",{Layertype:""ClusterLayer"",Clusters:[{Min:2,Max:10,Width:30,Height:30,R:15,Color:"""",Source:""clustersym/cyan_30cl.png"",Style:"""",ClickEvent:""zoom"",Type:""image""}]})", Read(web, "embfiles/variables.js"))
            Assert.True(File.Exists(Path.Combine(web, "clustersym/cyan_30cl.png")))
            ' The folder is removed so that files left by the first export cannot satisfy the
            ' checks of the second.
            Directory.Delete(web, True)
            web = Export(standIn, Sub(p)
                                      Towns(p).PointClusterSettings.IsActivated = True
                                      ' The circle type swaps the image source for a colour and a
                                      ' style with opacity, filter and stroke.
                                      Towns(p).PointClusterSettings.ClusterType = ClusterTypeEnum.CluterTypeCircle
                                  End Sub)
            Assert.Contains("Clusters:[{Min:2,Max:10,Width:30,Height:30,R:15,Color:""cyan"",Source:"""",Style:""fill-opacity:0.8;filter:url(#clusterFilter);stroke:black;stroke-width:2"",ClickEvent:""zoom"",Type:""circle""}]", Read(web, "embfiles/variables.js"))
        End Using
    End Sub

    <Fact>
    Public Sub SiteInfoWritesTheDocumentsAuthorAndCommentWithMailLogoAndLegendText()
        Using standIn As New StandInMap()
            Dim app = standIn.Application()
            ' The author and comments of the map document and the description of the map all reach
            ' info.html.
            With CType(app.Document, MxDocument)
                .Author = "Ann Maker"
                .Comments = "first line"
            End With
            standIn.Map.Description = "second line"
            ' The logo's name and extension differ in case from images/logo.png, the name it is
            ' copied to.
            Dim logo = Path.Combine(standIn.Folder, "Brand.PNG")
            File.WriteAllBytes(logo, Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAIAAACQd1PeAAAADElEQVR4nGNgYGAAAAAEAAH2FzhVAAAAAElFTkSuQmCC"))
            Dim web = Export(standIn, Sub(p)
                                          ' Addresses separated by a comma each become their own
                                          ' mailto link after a line break.
                                          p.SiteInfo.Email = "ann@example.org, bob@example.org"
                                          p.SiteInfo.LogoPath = logo
                                          p.SiteInfo.LegendHtmlText = "<b>legend note</b>"
                                      End Sub, app)
            Dim info = Read(web, "embfiles/info.html")
            For Each expected In {"<img src=""./images/logo.png"" width=""1"" height=""1"" alt="""">", "Author: Ann Maker<br>",
                                  "E-mail: <br><a href=""mailto:ann@example.org"">ann@example.org</a><br><a href=""mailto:bob@example.org"">",
                                  "first line", "second line<br>", "Created with"}
                Assert.Contains(expected, info)
            Next
            Assert.True(File.Exists(Path.Combine(web, "images/logo.png")))
            Dim index = Read(web, "index.html")
            Assert.Contains("href=""embfiles/info.html""", index)
            ' The legend text is written into index.html as HTML, tags and all.
            Assert.Contains("<b>legend note</b>", index)
        End Using
    End Sub

    <Fact>
    Public Sub WebServicesNeedWebMercatorAndWriteRoutingPanelAndCredits()
        Using standIn As New StandInMap()
            ' CreateProject gives no WebServices list while the map is not in Web Mercator.
            Assert.Null(New ProjectFactory().CreateProject(standIn.Application(), "").WebServices)
            ' With the Web Mercator auxiliary sphere reference, code 3857, the project offers web
            ' services.
            standIn.Map.SpatialReference = New SpatialReferenceClass("WGS_1984_Web_Mercator_Auxiliary_Sphere", 3857)
            Dim web = Export(standIn, Sub(p)
                                          p.WebServices.Add(WebServiceTypeEnum.WebServiceTypeRouting)
                                          p.WebServices.Add(WebServiceTypeEnum.WebServiceTypeWikipedia)
                                          p.WebServices.Add(WebServiceTypeEnum.WebServiceTypeWeather)
                                      End Sub)
            Dim index = Read(web, "index.html")
            ' Together the three services put the Nominatim search into index.html, their credits
            ' into info.html and a hidden Wikipedia layer thwp into the script.
            Assert.Contains("mv_OSMNominatim.doNominatim", index)
            Dim info = Read(web, "embfiles/info.html")
            For Each credit In {"OpenStreetMap", "GeoNames", "Wikipedia"}
                Assert.Contains(credit, info)
            Next
            Assert.True(File.Exists(Path.Combine(web, "embfiles/osmterms_json.js")))
            Assert.True(File.Exists(Path.Combine(web, "pictures/bicycle.png")))
            Assert.Contains("new MV.Layer(""thwp"",{InLegend:false,TurnedOn:false,Visible:false,Layertype:""WikipediaLayer""})", Read(web, "embfiles/variables.js"))
            Assert.True(File.Exists(Path.Combine(web, "embfiles/webtools.js")))
        End Using
    End Sub

    ''' <summary>Two themes of the Towns feature class: "Towns A" by NAME and "Towns B" by OBJECTID.</summary>
    Private Shared Sub AddThemes(standIn As StandInMap)
        Dim towns = CType(standIn.Map.Layer(0), FeatureLayer)
        ' Each theme is a layer name, a renderer field and a prefix for the values: Towns A
        ' matches the names Towns 1 to Towns 3, Towns B the ids 1 to 3.
        For Each theme In {({"Towns A", "NAME", "Towns "}), ({"Towns B", "OBJECTID", ""})}
            Dim renderer As New UniqueValueRendererClass With {.FieldCount = 1}
            renderer.Field(0) = theme(1)
            For i = 1 To 3
                ' Worked example: for i = 2 the value gets RGB 80, exported as rgb(80,0,0) since
                ' the low byte is red, and size 6.
                renderer.AddValue(theme(2) & i, theme(0), New SimpleMarkerSymbolClass With {.Color = New RgbColorClass With {.RGB = i * 40}, .Size = 4 + i})
            Next
            ' Both layers use the Towns feature class, so they share its geometry; added after
            ' Towns and Parks, the first of them is th2.
            standIn.Map.AddLayer(New FeatureLayer With {.Name = theme(0), .FeatureClass = towns.FeatureClass, .DisplayField = "NAME", .Renderer = renderer})
        Next
    End Sub

    <Fact>
    Public Sub SharedLayersInComboboxWriteTheThemeSwitch()
        Using standIn As New StandInMap()
            AddThemes(standIn)
            Dim web = Export(standIn, Sub(p)
                                          ' As a combobox, the two themes become options of one
                                          ' layer, th2, each with the field it is coloured by: f1
                                          ' NAME for Towns A, f0 OBJECTID for Towns B.
                                          p.GetLayerByName("towns a").SharedGeometryType = SharedGeometryEnum.SharedGeomAsCombobox
                                          p.GetLayerByName("towns b").SharedGeometryType = SharedGeometryEnum.SharedGeomAsCombobox
                                      End Sub)
            Dim index = Read(web, "index.html")
            Assert.Contains("onChange:function(){ mv_colorMapChange(this.value,'1'); }", index)
            Assert.Contains("<option value=""th2,f1"">Towns A</option>", index)
            Assert.Contains("<option value=""th2,f0"">Towns B</option>", index)
            ' The theme file holds each theme's name, field and colour per value; the entry for
            ' value 2 carries rgb(80,0,0).
            Dim themes = Read(web, "embfiles/th2col_json.js")
            Assert.Contains("{""name"": ""Towns A"",""desc"": """",""field"": ""f1""", themes)
            Assert.Contains("""fill"":""rgb(80,0,0)"",""stroke"":""none"",""stroke-width"":""0"",""value"":""2""}", themes)
            ' The script starts the map with the first theme.
            Assert.Contains("mv_colorMapChange(""th2,f1"",1);", Read(web, "embfiles/variables.js"))
        End Using
    End Sub

    <Fact>
    Public Sub SharedLayersAsSliderWriteTheTimeSlider()
        Using standIn As New StandInMap()
            AddThemes(standIn)
            Dim web = Export(standIn, Sub(p)
                                          ' As a slider, each option value gains ",true", and
                                          ' index.html gets the slider element and slider.js.
                                          p.GetLayerByName("towns a").SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider
                                          p.GetLayerByName("towns b").SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider
                                      End Sub)
            Dim index = Read(web, "index.html")
            Assert.Contains("<option value=""th2,f1,true"">Towns A</option>", index)
            Assert.Contains("<div id=""MVsliderSlider1""", index)
            ' Here and in the tile file below the first theme leads: Towns 2 at (3000, 2500) is
            ' drawn in Towns A's colour rgb(80,0,0).
            Assert.Contains("mv_colorMapChange(""th2,f1,true"",1);", Read(web, "embfiles/variables.js"))
            ' The geometry is shared in one tile, drawn in the first theme.
            Assert.Contains("<circle cx=""6666.667"" cy=""5000"" r=""60"" id=""th2rec2"" fill=""rgb(80,0,0)"" />", Read(web, "svg/th2/0/0_0.svg"))
            Assert.True(File.Exists(Path.Combine(web, "embfiles/slider.js")))
        End Using
    End Sub

    ''' <summary>
    ''' A data graph on Towns, kept in the map document, reaches the layer's attribute file and the
    ''' chart page.
    ''' </summary>
    <Fact>
    Public Sub DataGraphOfALayerIsWrittenWithChartPage()
        Using standIn As New StandInMap()
            Dim towns = CType(standIn.Map.Layer(0), FeatureLayer)
            Dim graph As New DataGraphTClass With {.Name = "Town graph"}
            ' A vertical bar series is expected as BarColumnGraph in the layer's attribute file.
            Dim series = CType(graph.AddSeries("bar:vertical"), SeriesPropertiesClass)
            series.SourceData = towns
            ' The series values come from OBJECTID, f0, its labels from NAME, f1, and its custom
            ' colour &HFF gives rgb(255,0,0).
            series.SetField(1, "OBJECTID")
            series.LabelField = "NAME"
            series.CustomColor = New RgbColorClass With {.RGB = &HFF}
            series.PenProperties.Color = New RgbColorClass
            Dim app = standIn.Application()
            CType(app.Document, IDataGraphCollection).AddDataGraph(graph)
            ' configure checks that the project finds exactly one data graph, the one added to the
            ' document; it gets the id g0 under layer th0.
            Dim web = Export(standIn, Sub(p) Assert.Single(p.DataGraphs(True)), app)
            Assert.Contains("<gs><g id=""g0"" name=""Town graph"" hilight=""true"" selection=""false""><s type=""BarColumnGraph"" label=""f1"" value=""f0"" color=""rgb(255,0,0)""", Read(web, "embfiles/th0.xml"))
            Assert.Contains("mv_makeDatagraph('th0,g0')", Read(web, "embfiles/variables.js"))
            Assert.True(File.Exists(Path.Combine(web, "embfiles/chart.html")))
        End Using
    End Sub

    ''' <summary>Joins Towns in ArcMap to a table "owners" on NAME and gives the project database access to it.</summary>
    Private Shared Function JoinOwners(standIn As StandInMap, configure As Action(Of MVProject)) As String
        ' The join is NAME to NAME between the Towns feature class and the table owners, made
        ' through the layer's display table.
        Dim townLayer = CType(standIn.Map.Layer(0), FeatureLayer)
        Dim owners As New Table("owners")
        owners.AddField(New Field With {.Name = "NAME", .Type = esriFieldType.esriFieldTypeString, .Length = 50})
        townLayer.DisplayTable = New RelQueryTable(CType(townLayer.FeatureClass, ITable), owners,
                                                   New RelationshipClass With {.DestinationClass = owners, .OriginPrimaryKey = "NAME", .OriginForeignKey = "NAME"})
        Return Export(standIn, Sub(p)
                                   ' The caller's settings come first, then Towns gets database
                                   ' access for map rendering and its relationship to owners.
                                   configure(p)
                                   Towns(p).DatabaseAccess = DatabaseAccessEnum.DBAccessMapRendering
                                   p.DatabaseSettings.AddTableRelationship(Towns(p), "owners")
                               End Sub)
    End Function

    ''' <summary>
    ''' Three exports of the same join: a SQLite prefix, a full DSN without prefix, and an unset
    ''' prefix.
    ''' </summary>
    <Fact>
    Public Sub DatabaseToolWritesTheConnectionAndCopiesTheDatabaseAndItsScripts()
        Using standIn As New StandInMap()
            Dim database = Path.Combine(standIn.Folder, "towns.db")
            ' The database only has to exist; the export copies it to dbfiles/towns.db.
            File.WriteAllText(database, "db")
            Dim web = JoinOwners(standIn, Sub(p)
                                              p.DatabaseSettings.DataSourceNamePrefix = "sqlite:"
                                              ' The prefix and the name with backslashes give the
                                              ' PDO source sqlite:../dbfiles/towns.db, with
                                              ' forward slashes.
                                              p.DatabaseSettings.DataSourceName = "..\dbfiles\towns.db"
                                              p.DatabaseSettings.SQLiteSource = database
                                          End Sub)
            Dim php = Read(web, "connection_data.php")
            ' PHP sends any bytes before <?php to the client as output, so the file has to begin
            ' with "<".
            Assert.Equal(AscW("<"c), CInt(File.ReadAllBytes(Path.Combine(web, "connection_data.php"))(0)))  ' no BOM before <?php
            For Each expected In {"$conn = new PDO(""sqlite:../dbfiles/towns.db"");", "$txt_SortAscending = ""Sort ascending"";", "?>"}
                Assert.Contains(expected, php)
            Next
            For Each name In {"dbfiles/towns.db", "dbfiles/zoomobj.php", "embfiles/db.js", "embfiles/th0link.xml", "embfiles/th0col_json.js"}
                Assert.True(File.Exists(Path.Combine(web, name)), name)
            Next
            ' Towns becomes a DB layer read without XML access, its data in the table owners keyed
            ' by NAME.
            Assert.Contains("new MV.Layer(""th0"",{XMLAccess:false,Layertype:""DBLayer"",Data:{Table:""owners"",Pointer:""NAME""}});", Read(web, "embfiles/variables.js"))
        End Using
        ' A whole DSN in the name, no prefix: the file is still written to its end.
        Using standIn As New StandInMap()
            ' A full DSN with no prefix, plus a user name, makes the PDO call take the user and
            ' password variables.
            Dim php = Read(JoinOwners(standIn, Sub(p)
                                                   p.DatabaseSettings.DataSourceName = "mysql:host=db;dbname=towns"
                                                   p.DatabaseSettings.UserName = "web"
                                               End Sub), "connection_data.php")
            Assert.Contains("$conn = new PDO(""mysql:host=db;dbname=towns"",$db_user,$db_pwd);", php)
            Assert.Contains("?>", php)
        End Using
        ' An unset prefix breaks the file off: no partial file stays for later exports to keep.
        Using standIn As New StandInMap()
            Dim web = JoinOwners(standIn, Sub(p)
                                              p.DatabaseSettings.DataSourceNamePrefix = Nothing
                                              p.DatabaseSettings.DataSourceName = "towns.db"
                                          End Sub)
            ' The layer's link file is still written although the connection file is not.
            Assert.True(File.Exists(Path.Combine(web, "embfiles/th0link.xml")))
            Assert.False(File.Exists(Path.Combine(web, "connection_data.php")))
        End Using
    End Sub
End Class

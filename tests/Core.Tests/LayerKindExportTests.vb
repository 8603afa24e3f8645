Imports System.Text.RegularExpressions
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geometry
Imports albefen.Mappetizer4ArcGIS.Core
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports albefen.Mappetizer4ArcGIS.Core.Management

''' <summary>Group, graphics, label, annotation and definition-query layers through CreateProject and ExportArcMapFrame.
''' Map coordinates as in ExportFactoryTests: (x - 1000, 4000 - y) scaled by 10000 / 3000.</summary>
Public Class LayerKindExportTests

    ''' <summary>Exports the map (setUp changes the project first, as the wizard does) and returns a reader of the output files.</summary>
    Private Shared Function Export(standIn As StandInMap, Optional setUp As Action(Of MVProject) = Nothing) As Func(Of String, String)
        ' The wizard's steps in order: make the project from the map, set the export folder, let
        ' setUp change the project, then export, which has to succeed.
        Dim messages As String = String.Empty
        Dim project = New ProjectFactory().CreateProject(standIn.Application(), messages)
        project.ExportPath = Path.Combine(standIn.Folder, "web")
        If setUp IsNot Nothing Then setUp(project)
        Assert.True(New ExportFactory().ExportArcMapFrame(project))
        ' The returned reader closes over the project's export folder, so callers read files by
        ' their path relative to it.
        Return Function(name) File.ReadAllText(Path.Combine(project.ExportPath, name))
    End Function

    <Fact>
    Public Sub GroupGraphicsAndLabelLayersReachTheMapOverviewAndLegend()
        ' Two maps: Roads is made in other, so it is no top-level layer of standIn's map and
        ' reaches the export only through the group.
        Using standIn As New StandInMap(), other As New StandInMap()
            Dim group As New GroupLayer With {.Name = "Infra"} ' Roads comes from other, so it is only in the group
            ' Worked example: the square at (2000, 2000) with side 200 becomes M3333.333 6666.667
            ' with sides of 666.667, as (2000 - 1000) and (4000 - 2000) scaled by 10000 / 3000
            ' give 3333.333 and 6666.667.
            group.Add(other.AddLayer("Roads", esriGeometryType.esriGeometryPolygon, &HFF0000, StandInMap.Square(2000, 2000, 200)))
            ' Towns and Parks come first, so the group is th2 and Roads, its only member, is
            ' th2-0.
            standIn.Map.AddLayer(group)
            Dim graphics = CType(standIn.Map.BasicGraphicsLayer, CompositeGraphicsLayerClass)
            graphics.AddElement(New TextElementClass With {.Text = "Old Town", .Geometry = New PointClass(2000, 3000)})
            ' &HFF is expected as fill rgb(255,0,0), the low byte being red; the square at (1500,
            ' 1500) with side 300 becomes M1666.667 8333.333 with sides of 1000.
            graphics.AddElement(New PolygonElementClass With {.Geometry = StandInMap.Square(1500, 1500, 300), .Symbol = New SimpleFillSymbolClass With {.Color = New RgbColorClass With {.RGB = &HFF}}})
            graphics.AddElement(New MarkerElementClass With {.Geometry = New PointClass(3500, 1500), .Symbol = New SimpleMarkerSymbolClass With {.Size = 8}})
            ' The box at (2500, 1000) with side 300 becomes the green path at M5000 10000; its
            ' centre x 2650 maps to 5500, the value the centred text is measured against.
            graphics.AddElement(New ParagraphTextElementClass With {.Text = "Lake", .Geometry = StandInMap.Square(2500, 1000, 300),
                                .Background = New SymbolBackgroundClass With {.FillSymbol = New SimpleFillSymbolClass With {.Color = New RgbColorClass With {.RGB = &HFF00}}}})
            ' Tied to Towns through AssociatedLayer, this layer's text is exported into Towns'
            ' group as th0txt1, not as a layer of its own; Market at (1000, 2000) is expected at x
            ' 0, y 6666.667.
            Dim notes As New GraphicsLayerClass With {.Name = "Notes", .AssociatedLayer = standIn.Map.Layer(0)}
            notes.AddElement(New TextElementClass With {.Text = "Market", .Geometry = New PointClass(1000, 2000)})
            graphics.AddLayer(notes)
            Dim towns = CType(standIn.Map.Layer(0), FeatureLayer)
            towns.DisplayAnnotation = True
            ' The label class turns on annotation for Towns; its minimum scale 50000 is expected
            ' as the maxscale of the empty group th0txt0, and Towns lists its text groups as
            ' TxtIds txt0 and txt1.
            towns.AnnotationProperties.Add(New LabelEngineLayerPropertiesClass With {.AnnotationMinimumScale = 50000})

            ' Turning on the overview for the group puts Roads, its member, into overview.svg
            ' under the id ovth2-0.
            Dim read = Export(standIn, Sub(p) p.GetLayerByName("infra").DoLayerInOverview = True)

            Dim svg = read("embfiles/map.svg")
            Dim roads = "<path id=""th2-0rec1"" class=""th2-0leg0MAP"" d=""M3333.333 6666.667h666.667v-666.667h-666.667z"" />"
            ' The pattern requires the group th2 to hold the description Roads, then the sublayer
            ' th2-0, then the Roads path.
            Assert.Matches("id=""th2""[^>]*>\s*<desc>Roads</desc>\s*<g[^>]*id=""th2-0""[^>]*>\s*" & roads, svg)
            For Each expected In {"x=""3333.333"" y=""3333.333"" font-size=""200px"" fill=""rgb(0,0,0)"">Old Town</text>",
                                  "d=""M1666.667 8333.333h1000v-1000h-1000z"" fill=""rgb(255,0,0)""", "<circle cx=""8333.333"" cy=""8333.333""",
                                  "d=""M5000 10000h1000v-1000h-1000z"" fill=""rgb(0,255,0)"""}
                Assert.Contains(expected, svg)
            Next
            ' Paragraph text is centred on its box (centre x 5500) by half its width in map units; at a 200px font that is well over 100.
            Assert.InRange(Val(Regex.Match(svg, "x=""([\d.]+)""[^>]*>Lake</text>").Groups(1).Value), 5000, 5400)
            Assert.Matches("id=""th0txt1""[^>]*>\s*<text class=""LTxt"" x=""0"" y=""6666.667""[^>]*>Market</text>", svg)
            ' The stand-in has no label engine, so the label class gives an empty group with the class's scale range.
            Assert.Matches("id=""th0txt0""[^>]*maxscale=""50000""[^>]*pointer-events=""none""[^>]*/>", svg)
            Dim js = read("embfiles/variables.js")
            For Each expected In {"MV.Layer(""th0"",{TxtIds:""txt0,txt1""})", "MV.Layer(""th2"",{Layertype:""GroupLayer""})", "MV.Layer(""th2-0"")"}
                Assert.Contains(expected, js)
            Next
            Assert.Contains("<label for=""th2Panel"">Infra</label>", read("index.html"))
            Assert.Matches("id=""ovth2-0"">\s*" & roads, read("embfiles/overview.svg"))
            Assert.Contains("<rect xmlns=""http://www.w3.org/2000/svg"" x=""2"" y=""1"" width=""24"" height=""12"" class=""th2-0leg0LEG"" />", read("embfiles/legendth2-0.svg"))
        End Using
    End Sub

    <Fact>
    Public Sub AnnotationClassesReachTheMapAsSublayers()
        Using standIn As New StandInMap()
            ' Each annotation gets a class number, 1 or 2, which AddClass below ties to a class
            ' name.
            Dim fc As New AnnotationFeatureClass("anno")
            fc.AddAnnotation(New TextElementClass With {.Text = "River", .Geometry = New PointClass(2500, 2500)}, 1)
            fc.AddAnnotation(New TextElementClass With {.Text = "Hill", .Geometry = New PointClass(1500, 3500)}, 2)
            Dim anno As New FDOGraphicsLayerClass With {.Name = "Anno", .FeatureClass = fc}
            anno.AddClass("Water", 1)
            anno.AddClass("Relief", 2)
            ' Added after Towns and Parks, the annotation layer is th2, and its classes Water and
            ' Relief become th2-0 and th2-1.
            standIn.Map.AddLayer(anno)

            Dim read = Export(standIn)

            Dim svg = read("embfiles/map.svg")
            ' River at (2500, 2500) maps to (5000, 5000); Hill at (1500, 3500) maps to (1666.667,
            ' 1666.667).
            Assert.Matches("<desc>Water</desc>\s*<g[^>]*id=""th2-0""[^>]*>\s*<text class=""LTxt"" x=""5000"" y=""5000""[^>]*>River</text>\s*</g>", svg)
            Assert.Matches("<desc>Relief</desc>\s*<g[^>]*id=""th2-1""[^>]*>\s*<text class=""LTxt"" x=""1666.667"" y=""1666.667""[^>]*>Hill</text>\s*</g>", svg)
            Assert.Contains("MV.Layer(""th2-1"",{Layertype:""""})", read("embfiles/variables.js"))
            ' A class sublayer gets a label with no for attribute, and an empty Layertype in the
            ' script.
            Assert.Contains("<label>Relief</label>", read("index.html"))
        End Using
    End Sub

    <Fact>
    Public Sub AnAnnotationLayerWithoutClassesReachesTheMap()
        Using standIn As New StandInMap()
            Dim fc As New AnnotationFeatureClass("anno")
            ' With no class number and no AddClass, the text lands directly in the layer's group
            ' th2 under the description Anno.
            fc.AddAnnotation(New TextElementClass With {.Text = "River", .Geometry = New PointClass(2500, 2500)})
            standIn.Map.AddLayer(New FDOGraphicsLayerClass With {.Name = "Anno", .FeatureClass = fc})

            Dim svg = Export(standIn)("embfiles/map.svg")
            Assert.Matches("<desc>Anno</desc>\s*<g[^>]*id=""th2""[^>]*>\s*<text class=""LTxt"" x=""5000"" y=""5000""[^>]*>River</text>", svg)
        End Using
    End Sub

    <Fact>
    Public Sub DefinitionQueriesFilterTheExportedFeatures()
        Using standIn As New StandInMap()
            ' Leaves out Towns 2, so its record rec2 is absent from the map while rec3 is kept.
            CType(standIn.Map.Layer(0), FeatureLayer).DefinitionExpression = "NAME <> 'Towns 2'"
            ' Auto combobox on Parks, as the wizard sets it: one definition query per NAME value.
            Dim read = Export(standIn, Sub(p)
                                           ' Unique shared features with one definition query per
                                           ' NAME value split Parks into th1d0 and th1d1, whose
                                           ' features are written to tile files.
                                           Dim parks = CType(p.GetLayerByName("parks"), MVFeatureLayer)
                                           parks.SharedGeometryType = SharedGeometryEnum.SharedGeomUniqueFeatures
                                           p.SharedLayers.SetDefQueryForLayer(parks.ID, ComboDefQuery.CreateDefQueries(parks, CType(standIn.Map.Layer(1), FeatureLayer).FindField("NAME"), Nothing, Nothing))
                                       End Sub)

            Dim svg = read("embfiles/map.svg")
            Assert.Contains("id=""th0rec3""", svg)
            Assert.DoesNotContain("id=""th0rec2""", svg)
            ' In map.svg th1d0 is only an empty, hidden group; its feature sits in the tile file
            ' svg/th1d0/0/0_0.svg.
            Assert.Matches("id=""th1d0""[^>]*display=""none""[^>]*/>", svg)
            Assert.Contains("<path id=""th1d0rec1"" class=""th1leg0MAP"" d=""M0 10000h1666.667v-1666.667h-1666.667z""", read("svg/th1d0/0/0_0.svg"))
            Dim second = read("svg/th1d1/0/0_0.svg")
            Assert.Contains("<path id=""th1d1rec2"" class=""th1leg0MAP"" d=""M6666.667 3333.333h3333.333v-3333.333h-3333.333z""", second)
            ' Each tile holds only the parks that pass its query, so the Parks 2 tile lacks rec1.
            Assert.DoesNotContain("rec1", second)
            Assert.Matches("<option value=""th1d0"">Parks 1</option>\s*<option value=""th1d1"">Parks 2</option>", read("index.html"))
            ' The second query layer is written as a tile layer that is off, hidden and kept out
            ' of the legend.
            Assert.Contains("MV.Layer(""th1d1"",{InLegend:false,TurnedOn:false,Visible:false,Layertype:""TileLayer""})", read("embfiles/variables.js"))
            Assert.Contains("<g id=""legth1"">", read("embfiles/legendth1.svg"))
        End Using
    End Sub

    <Fact>
    Public Sub TextBothStruckThroughAndUnderlinedIsExported()
        Using standIn As New StandInMap()
            ' Strikethrough and Underline are both set, expected as one text-decoration value with
            ' line-through before underline.
            Dim symbol As New TextSymbolClass With {.Font = New stdole.StdFont With {.Name = "Arial", .Size = 10, .Strikethrough = True, .Underline = True}}
            CType(standIn.Map.BasicGraphicsLayer, CompositeGraphicsLayerClass).AddElement(New TextElementClass With {.Text = "Old Town", .Geometry = New PointClass(2000, 3000), .Symbol = symbol})

            Dim read = Export(standIn)

            Assert.Matches("<text [^>]*text-decoration=""line-through underline""[^>]*>Old Town</text>", read("embfiles/map.svg"))
        End Using
    End Sub
End Class

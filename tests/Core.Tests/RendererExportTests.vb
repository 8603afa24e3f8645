Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Public Class RendererExportTests

    ''' <summary>
    ''' This inherits the base renderer only so that it counts as an IDotDensityRenderer. It gives
    ''' no symbol and no legend groups, and the refusal test expects its layer to be rejected.
    ''' </summary>
    Private Class DotDensityRenderer
        Inherits FeatureRendererBase
        Implements IDotDensityRenderer
        Public Overrides ReadOnly Property SymbolByFeature(feature As IFeature) As ISymbol
            Get
                Return Nothing
            End Get
        End Property
        Protected Overrides Function LegendGroups() As List(Of LegendGroupClass)
            Return New List(Of LegendGroupClass)
        End Function
    End Class

    ''' <summary>
    ''' A plain simple renderer that also claims IRepresentationRenderer, so its layer is reported
    ''' as a representation layer and refused.
    ''' </summary>
    Private Class RepresentationRenderer
        Inherits SimpleRendererClass
        Implements IRepresentationRenderer
    End Class

    ''' <summary>Adds a layer of shapes with fields NAME ("name i"), A (10 i) and B (5).</summary>
    Private Shared Sub AddLayer(standIn As StandInMap, name As String, renderer As IFeatureRenderer, ParamArray shapes As IGeometry())
        ' The feature class is named in lower case and takes its geometry type from the first
        ' shape. Shapes must therefore not be empty and should all share that type.
        Dim fc As New FeatureClass(name.ToLowerInvariant(), shapes(0).GeometryType)
        fc.AddField(New Field With {.Name = "NAME", .Type = esriFieldType.esriFieldTypeString, .Length = 50})
        fc.AddField(New Field With {.Name = "A", .Type = esriFieldType.esriFieldTypeDouble})
        fc.AddField(New Field With {.Name = "B", .Type = esriFieldType.esriFieldTypeDouble})
        For i = 0 To shapes.Length - 1
            Dim f As IFeature = fc.CreateFeature()
            f.Shape = shapes(i)
            ' Feature i gets NAME "<name> i+1", A = 10(i+1) and B = 5. With two shapes, A is 10
            ' and 20; the renderers below key on these values.
            f.Value(fc.FindField("NAME")) = name & " " & (i + 1) : f.Value(fc.FindField("A")) = 10 * (i + 1) : f.Value(fc.FindField("B")) = 5
            f.Store()
        Next
        standIn.Map.AddLayer(New FeatureLayer With {.Name = name, .FeatureClass = fc, .DisplayField = "NAME", .Renderer = renderer})
    End Sub

    Private Shared Function Simple(symbol As ISymbol) As IFeatureRenderer
        Return New SimpleRendererClass With {.Symbol = symbol}
    End Function

    ''' <summary>
    ''' IColor.RGB keeps red in the low byte, so &amp;HFF is red, &amp;HFF00 green, &amp;HFF0000
    ''' blue, &amp;HFFFF yellow and &amp;HFF00FF magenta, as the expected rgb() strings show.
    ''' </summary>
    Private Shared Function Rgb(value As Integer) As IColor
        Return New RgbColorClass With {.RGB = value}
    End Function

    ''' <summary>
    ''' The same two point and two square geometries are reused by every layer that takes them.
    ''' </summary>
    Private Shared ReadOnly Points As IGeometry() = {New PointClass(1500, 1500), New PointClass(2500, 2500)}
    Private Shared ReadOnly Squares As IGeometry() = {StandInMap.Square(1200, 1200, 300), StandInMap.Square(2000, 2000, 300)}

    ''' <summary>Exports the map; read(file) gives a file of the web map, e.g. "embfiles/map.svg".</summary>
    Private Shared Function Export(standIn As StandInMap) As Func(Of String, String)
        ' Each call builds a new project that exports into "web" under standIn.Folder; a failed
        ' export fails the calling test here.
        Dim messages As String = String.Empty
        Dim project = New ProjectFactory().CreateProject(standIn.Application(), messages)
        project.ExportPath = Path.Combine(standIn.Folder, "web")
        Assert.True(New ExportFactory().ExportArcMapFrame(project))
        ' Every call of the returned function reads the named file again from the export folder.
        Return Function(name) File.ReadAllText(Path.Combine(project.ExportPath, name))
    End Function

    <Fact>
    Public Sub RenderersReachMapLegendAndScript()
        Using standIn As New StandInMap()
            ' There is one value field, NAME. The values Uv 1 and Uv 2 match the two features of
            ' layer Uv, so each feature gets its own class.
            Dim uv As New UniqueValueRendererClass With {.FieldCount = 1}
            uv.Field(0) = "NAME"
            uv.AddValue("Uv 1", "", New SimpleMarkerSymbolClass With {.Color = Rgb(&HFF)})
            uv.AddValue("Uv 2", "", New SimpleMarkerSymbolClass With {.Color = Rgb(&HFF00)})
            AddLayer(standIn, "Uv", uv, Points)
            ' Breaks 10 and 20 apply to field A, which holds 10 and 20, so each square falls into
            ' a different class.
            Dim cb As New ClassBreaksRendererClass With {.Field = "A", .BreakCount = 2}
            cb.Break(0) = 10 : cb.Symbol(0) = New SimpleFillSymbolClass With {.Color = Rgb(&HFF0000)}
            cb.Break(1) = 20 : cb.Symbol(1) = New SimpleFillSymbolClass With {.Color = Rgb(&HFFFF)}
            AddLayer(standIn, "Cb", cb, Squares)
            ' Marker sizes grow with A, starting from the magenta minimum symbol.
            AddLayer(standIn, "Ps", New ProportionalSymbolRendererClass With {.Field = "A", .MinSymbol = New SimpleMarkerSymbolClass With {.Color = Rgb(&HFF00FF)}}, Points)
            ' Each chart kind gets its own layer, named by the chart's NameString, with MaxValue
            ' 30 and two parts. Red stands for A and green for B; parts and fields are paired by
            ' the order of AddSymbol and AddField.
            For Each chart In New ChartSymbolBase() {New PieChartSymbolClass, New BarChartSymbolClass, New StackedChartSymbolClass}
                Dim cr As New ChartRendererClass With {.ChartSymbol = CType(chart, IChartSymbol)}
                chart.MaxValue = 30
                chart.AddSymbol(New SimpleFillSymbolClass With {.Color = Rgb(&HFF)}) : cr.AddField("A")
                chart.AddSymbol(New SimpleFillSymbolClass With {.Color = Rgb(&HFF00)}) : cr.AddField("B")
                AddLayer(standIn, chart.NameString, cr, Squares)
            Next
            ' These are proportional symbols over polygons with a blue background. A is read as a
            ' radius in meters, so A = 10 and 20 are expected as r = 10 and r = 20.
            AddLayer(standIn, "PsPoly", New ProportionalSymbolRendererClass With {.Field = "A", .MinSymbol = New SimpleMarkerSymbolClass With {.Color = Rgb(&HFF00FF)}, .BackgroundSymbol = New SimpleFillSymbolClass With {.Color = Rgb(&HFF)}, .ValueUnit = ESRI.ArcGIS.esriSystem.esriUnits.esriMeters, .ValueRepresentation = esriValueRepresentations.esriValueRepRadius}, Squares)
            ' These are class breaks drawn as magenta markers over a blue background fill. Sizes 4
            ' and 8 are expected as r = 40 and r = 80.
            Dim cbm As New ClassBreaksRendererClass With {.Field = "A", .BreakCount = 2, .BackgroundSymbol = New SimpleFillSymbolClass With {.Color = Rgb(&HFF)}}
            cbm.Break(0) = 10 : cbm.Symbol(0) = New SimpleMarkerSymbolClass With {.Color = Rgb(&HFF00FF), .Size = 4}
            cbm.Break(1) = 20 : cbm.Symbol(1) = New SimpleMarkerSymbolClass With {.Color = Rgb(&HFF00FF), .Size = 8}
            AddLayer(standIn, "CbPoly", cbm, Squares)

            ' In the expected strings, ids follow the order of adding from th2: Uv th2, Cb th3, Ps
            ' th4, pie th5, bar th6, stacked th7, PsPoly th8, CbPoly th9.
            Dim read = Export(standIn)
            Dim svg = read("embfiles/map.svg")
            ' Unique values th2 and class breaks th3: one class per value or break. Polygons th8, th9: one marker each, sized by value.
            For Each expected In {".th2leg0MAP { fill:rgb(255,0,0) }", ".th2leg1MAP { fill:rgb(0,255,0) }", "id=""th2rec2"" class=""th2leg1MAP""",
                                  ".th3leg2MAP { fill:rgb(255,255,0)", "id=""th3rec1"" class=""th3leg1MAP""", "id=""th3rec2"" class=""th3leg2MAP""",
                                  "id=""th4rec2"" class=""th4leg1MAP""", ".th4leg1MAP { fill:rgb(255,0,255) }",
                                  "id=""th5txt0""", "d=""M 0 0 L 80 0 A 80 80 0 1 0 -40 69.282 Z"" onmouseover=""parent.mv_mapTipShow(evt,'A: 10');""",
                                  "<rect class=""th6leg0-1MAP"" x=""120"" y=""0"" width=""120"" height=""26.667""",
                                  "<rect class=""th7leg0-0MAP"" x=""0"" y=""26.667"" width=""120"" height=""106.667""",
                                  "r=""10"" id=""th8rec1ch""", "r=""20"" id=""th8rec2ch""", "r=""40"" id=""th9rec1ch""", "r=""80"" id=""th9rec2ch"""}
                ' Pie example for th5: feature 1 has A = 10 and B = 5, so A's slice is 10/15 of
                ' the circle, which is 240°. It ends at (80 cos 240°, 80 sin 240°) = (-40,
                ' -69.282), written with the y axis flipped as -40 69.282. The large-arc flag is 1
                ' because 240° > 180°, and the tip shows "A: 10". For th3, the square with A = 10
                ' is expected in class leg1 and A = 20 in leg2.
                Assert.Contains(expected, svg)
            Next
            ' The unique-value legend labels each class with its value.
            Assert.Contains(">Uv 2</text>", read("embfiles/legendth2.svg"))
            ' The proportional-symbol legend draws class leg1 as a circle.
            Assert.Contains("<circle xmlns=""http://www.w3.org/2000/svg"" class=""th4leg1LEG""", read("embfiles/legendth4.svg"))
            ' The stacked chart's legend names its fields, here B.
            Assert.Contains(">B</text>", read("embfiles/legendth7.svg"))
            ' The script lists the pie layer's text ids, matching the th5txt0 element in the map.
            Assert.Contains("new MV.Layer(""th5"",{TxtIds:""txt0""})", read("embfiles/variables.js"))
        End Using
    End Sub

    <Fact>
    Public Sub SymbolKindsReachMapAndLegend()
        Using standIn As New StandInMap()
            ' The symbol has three layers: a yellow fill that is hidden right after it is added, a
            ' blue 45° line fill, and a red fill.
            Dim hatch As New MultiLayerFillSymbolClass
            hatch.AddLayer(New SimpleFillSymbolClass With {.Color = Rgb(&HFFFF)})
            hatch.LayerVisible(0) = False
            ' Angle 45 is expected as rotate(-45), because the SVG y axis runs downwards.
            hatch.AddLayer(New LineFillSymbolClass With {.LineSymbol = New SimpleLineSymbolClass With {.Color = Rgb(&HFF0000)}, .Angle = 45, .Separation = 4})
            hatch.AddLayer(New SimpleFillSymbolClass With {.Color = Rgb(&HFF)})
            AddLayer(standIn, "Hatch", Simple(hatch), Squares)
            ' The ramp runs from red to blue. GradientAngle 90 is expected as a vertical gradient,
            ' with x2 0% and y2 100%.
            Dim ramp As New AlgorithmicColorRampClass With {.FromColor = Rgb(&HFF), .ToColor = Rgb(&HFF0000)}
            AddLayer(standIn, "Gradient", Simple(New GradientFillSymbolClass With {.ColorRamp = ramp, .GradientAngle = 90}), Squares)
            ' A white line is combined with a red dashed cartographic line of width 3. The SVG
            ' draws the same path th4path1 twice through use elements, naming the later layer a
            ' and the first b.
            Dim road As New MultiLayerLineSymbolClass
            road.AddLayer(New SimpleLineSymbolClass With {.Color = Rgb(&HFFFFFF)})
            Dim dashes As New TemplateClass
            dashes.AddPatternElement(2, 1)
            road.AddLayer(New CartographicLineSymbolClass With {.Color = Rgb(&HFF), .Width = 3, .Template = dashes})
            Dim line As New PolylineClass
            ' The line is one straight segment from (1000,1000) to (2500,4000).
            CType(line, IPointCollection).AddPoint(New PointClass(1000, 1000)) : CType(line, IPointCollection).AddPoint(New PointClass(2500, 4000))
            AddLayer(standIn, "Road", Simple(road), line)
            Dim stack As New MultiLayerMarkerSymbolClass
            ' Character codes 66 and 67 are expected as the letters B and C, and sizes 10 and 16
            ' as 200px and 320px. As with the road, the later layer is named a.
            stack.AddLayer(New CharacterMarkerSymbolClass With {.Color = Rgb(&HFF), .Size = 10, .CharacterIndex = 66})
            stack.AddLayer(New CharacterMarkerSymbolClass With {.Color = Rgb(&HFF00), .Size = 16, .CharacterIndex = 67})
            AddLayer(standIn, "Chars", Simple(stack), Points)

            ' Ids here follow the order of adding: Hatch th2, Gradient th3, Road th4, Chars th5.
            Dim read = Export(standIn)
            Dim svg = read("embfiles/map.svg")
            ' Hatch th2: line-fill pattern over the visible simple fill; the hidden layer is left out.
            For Each expected In {"<pattern id=""th2leg0MAP"" patternUnits=""userSpaceOnUse"" x=""0"" y=""0"" width=""80"" height=""80"" patternTransform=""rotate(-45)"">",
                                  "fill=""rgb(255,0,0)""", "stroke:rgb(0,0,255)", ".th2leg0MAP { fill:url(#th2leg0MAP)",
                                  "<linearGradient id=""th3leg0MAP"" x1=""0%"" y1=""0%"" x2=""0%"" y2=""100%"">", ".th3leg0MAP { fill:url(#th3leg0MAP)",
                                  "<use xlink:href=""#th4path1"" class=""th4leg0aMAP"" />", "<use xlink:href=""#th4path1"" class=""th4leg0bMAP"" />",
                                  ".th4leg0aMAP { fill:none;stroke:rgb(255,0,0);stroke-width:10;stroke-dasharray:", ".th4leg0bMAP { fill:none;stroke:rgb(255,255,255)",
                                  "class=""th5leg0aMAP"" font-size=""320px"">C</tspan>", "class=""th5leg0bMAP"" font-size=""200px"">B</tspan>"}
                Assert.Contains(expected, svg)
            Next
            ' Pattern and gradient definitions repeat in the legends, with LEG in place of MAP in
            ' their ids.
            Assert.Contains("<pattern id=""th2leg0LEG""", read("embfiles/legendth2.svg"))
            Assert.Contains("<linearGradient id=""th3leg0LEG""", read("embfiles/legendth3.svg"))
            ' The character marker legend names the marker font.
            Assert.Contains("font-family=""ESRI Default Marker""", read("embfiles/legendth5.svg"))
        End Using
    End Sub

    <Fact>
    Public Sub HalfTransparentFillKeepsADecimalPointInTheLegendUnderACommaCulture()
        ' The thread culture is saved so that Finally restores it even when an assertion fails;
        ' otherwise later tests would run under de-DE.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Try
            ' de-DE writes decimals with a comma.
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Using standIn As New StandInMap()
                ' Transparency 128 makes the fill part-transparent, so its opacity needs a decimal
                ' fraction.
                AddLayer(standIn, "Glass", Simple(New SimpleFillSymbolClass With {.Color = New RgbColorClass With {.RGB = &HFF, .Transparency = 128}}), Squares)
                Dim legend = Export(standIn)("embfiles/legendth2.svg")
                ' The pattern demands a point right after 0; a culture-formatted comma would fail
                ' it.
                Assert.Matches("fill-opacity:0\.\d", legend)
            End Using
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub PointsWithoutARotationValueAreExported()
        Using standIn As New StandInMap()
            ' The class has only an ANGLE field, no NAME field and no display field.
            Dim fc As New FeatureClass("signs", esriGeometryType.esriGeometryPoint)
            fc.AddField(New Field With {.Name = "ANGLE", .Type = esriFieldType.esriFieldTypeDouble})
            For i = 0 To Points.Length - 1
                Dim f As IFeature = fc.CreateFeature()
                f.Shape = Points(i)
                If i = 0 Then f.Value(fc.FindField("ANGLE")) = 30 ' the second point has no angle
                f.Store()
            Next
            Dim marker As New SimpleMarkerSymbolClass With {.Color = Rgb(&HFF), .Size = 6}
            ' The renderer rotates markers by ANGLE. The feature without a value must still be
            ' written, as th2rec2.
            standIn.Map.AddLayer(New FeatureLayer With {.Name = "Signs", .FeatureClass = fc, .Renderer = New SimpleRendererClass With {.Symbol = marker, .RotationField = "ANGLE"}})

            Dim svg = Export(standIn)("embfiles/map.svg")
            Assert.Contains("id=""th2rec1""", svg)
            Assert.Contains("id=""th2rec2""", svg)
        End Using
    End Sub

    <Fact>
    Public Sub RefusedRenderersAndSymbolsGetTheirMessage()
        Using standIn As New StandInMap()
            Dim mixed As New MultiLayerMarkerSymbolClass
            ' A simple marker and a character marker together make this a mixed marker symbol.
            mixed.AddLayer(New SimpleMarkerSymbolClass) : mixed.AddLayer(New CharacterMarkerSymbolClass With {.CharacterIndex = 65})
            ' Each case gives the layer name, renderer and shapes, whether the layer stays valid,
            ' and one message it must carry. Cases marked False are refused; cases marked True
            ' still export but carry a warning.
            Dim cases = New(Name As String, Renderer As IFeatureRenderer, Shapes As IGeometry(), Valid As Boolean, Message As String)() {
                ("Repr", New RepresentationRenderer, Squares, False, "Representation-Layer: is not supported."),
                ("Dots", New DotDensityRenderer, Squares, False, "DotDensityRenderer is not supported."),
                ("LogProp", New ProportionalSymbolRendererClass With {.Field = "A", .MinSymbol = New SimpleMarkerSymbolClass, .NormalizationType = esriDataNormalization.esriNormalizeByLog}, Points, False, "ProportionalSymbolRenderer : esriUnknownUnits : esriNormalizeByLog is not supported."),
                ("Rect", Simple(New GradientFillSymbolClass With {.Style = esriGradientFillStyle.esriGFSRectangular}), Squares, False, "GradientFillSymbol (Rectangular, Buffered) is not supported."),
                ("DotFill", Simple(New DotDensityFillSymbolClass), Squares, False, "Symbol is not supported."),
                ("Mixed", Simple(mixed), Points, False, "Mixed and marker fill symbols are shown in a simplified form."),
                ("MarkerFill", Simple(New MarkerFillSymbolClass), Squares, True, "Mixed and marker fill symbols are shown in a simplified form."),
                ("Arrow", Simple(New ArrowMarkerSymbolClass), Points, True, "ArrowMarkerSymbol is not supported."),
                ("Cross", Simple(New SimpleMarkerSymbolClass With {.Style = esriSimpleMarkerStyle.esriSMSCross}), Points, True, "SimpleMarkerSymbol in cross or X style may look different in the web map.")}
            For Each c In cases
                ' All cases go into one map; each case's messages are later read from its own
                ' layer.
                AddLayer(standIn, c.Name, c.Renderer, c.Shapes)
            Next
            Dim messages As String = String.Empty
            Dim project = New ProjectFactory().CreateProject(standIn.Application(), messages)
            For Each c In cases
                Dim layer = project.GetLayerByName(c.Name.ToLower)
                ' Comparing (name, valid) pairs puts the failing case's name into the assertion
                ' output.
                Assert.Equal((c.Name, c.Valid), (c.Name, layer.Valid))
                ' The expected message only has to be among the layer's messages; other messages
                ' may come with it.
                Assert.Contains(c.Message, layer.ValidationMessages.Select(Function(m) m.Message))
            Next
        End Using
    End Sub
End Class

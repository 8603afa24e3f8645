Imports albefen.Mappetizer4ArcGIS.Core.Management

''' <summary>
''' Exports the map of StandInMap, with its layers Towns and Parks, and reads the files the export
''' writes.
''' </summary>
Public Class ExportFactoryTests

    <Fact>
    Public Sub ExportWritesTheWebMapOfBothLayers()
        Using standIn As New StandInMap()
            Dim messages As String = String.Empty
            Dim project = New ProjectFactory().CreateProject(standIn.Application(), messages)
            project.ExportPath = Path.Combine(standIn.Folder, "web")
            ' The lookup uses the lowercase name while the pages show "Parks"; only this layer
            ' goes into the overview, whose square is checked below.
            project.GetLayerByName("parks").DoLayerInOverview = True
            project.MainTemplate.UseHtaccess = True

            Assert.True(New ExportFactory().ExportArcMapFrame(project))

            Dim read = Function(name As String) File.ReadAllText(Path.Combine(project.ExportPath, name))
            ' Full extent 1000..4000 both ways: (x - 1000, 4000 - y) scaled by 10000 / 3000.
            Dim svg = read("embfiles/map.svg")
            ' Worked example: cx="6666.667" comes from x = 3000, as (3000 - 1000) * 10000 / 3000;
            ' the path at M0 10000 starts at x 1000, y 1000, and its side of 1666.667 is 500 map
            ' units.
            For Each expected In {"cx=""0"" cy=""6666.667""", "cx=""6666.667"" cy=""5000""", "cx=""3333.333"" cy=""0""",
                                  "d=""M0 10000h1666.667v-1666.667h-1666.667z""", "d=""M6666.667 3333.333h3333.333v-3333.333h-3333.333z"""}
                Assert.Contains(expected, svg)
            Next
            Assert.Contains("d=""M6666.667 3333.333h3333.333", read("embfiles/overview.svg"))
            For Each page In {read("index.html"), read("embfiles/variables.js")}
                Assert.Contains("Towns", page)
                Assert.Contains("Parks", page)
            Next
            ' Legend files are numbered by layer order: th0 Towns is drawn as a circle and th1
            ' Parks as a rectangle, each with its fill colour in the style rule.
            Assert.Contains("<circle", read("embfiles/legendth0.svg"))
            Assert.Contains("{ fill:rgb(255,0,0) }", read("embfiles/legendth0.svg"))
            Assert.Contains("<rect", read("embfiles/legendth1.svg"))
            Assert.Contains("{ fill:rgb(0,255,0);", read("embfiles/legendth1.svg"))
            Assert.True(File.Exists(Path.Combine(project.ExportPath, "embfiles/style.css")))
            Assert.Contains("AddType image/svg+xml .svg", read(".htaccess"))
        End Using
    End Sub

    <Fact>
    Public Sub CreditsWithQuotesAndLineBreaksStayOneScriptString()
        Using standIn As New StandInMap()
            Dim application = standIn.Application()
            ' Credits with double quotes, a backslash and a CRLF, the characters a script string
            ' has to escape.
            CType(application.Document, ESRI.ArcGIS.ArcMapUI.MxDocument).Credits = "Survey ""North"" C:\maps" & vbCrLf & "2014"
            Dim messages As String = String.Empty
            Dim project = New ProjectFactory().CreateProject(application, messages)
            project.ExportPath = Path.Combine(standIn.Folder, "web")

            Assert.True(New ExportFactory().ExportArcMapFrame(project))

            ' Each quote becomes \", the backslash \\ and the CRLF \r\n, so the credits stay one
            ' JavaScript string literal on one line.
            Assert.Contains("mv_Doc.Copyright = ""Survey \""North\"" C:\\maps\r\n2014"";", File.ReadAllText(Path.Combine(project.ExportPath, "embfiles/variables.js")))
        End Using
    End Sub
End Class

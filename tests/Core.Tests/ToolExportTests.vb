Imports albefen.Mappetizer4ArcGIS.Core
Imports albefen.Mappetizer4ArcGIS.Core.Layers
Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

''' <summary>Tools of the web map (bookmarks, scale, gazetteer, parcel search, zoom-to, query) turned on in a
''' project made from the stand-in map, exported, and followed to the files they write.</summary>
Public Class ToolExportTests

    ''' <summary>Creates the project, lets configure set the tools (or open a project file), exports, returns the folder.</summary>
    Private Shared Function Export(standIn As StandInMap, configure As Action(Of MVProject)) As String
        ' CreateProject reports into messages, and these tests never check that text.
        Dim messages As String = String.Empty
        Dim project = New ProjectFactory().CreateProject(standIn.Application(), messages)
        project.ExportPath = Path.Combine(standIn.Folder, "web")
        ' configure runs after the project is built and before the export, so it can inspect
        ' defaults with Assert or change tools that the export then writes.
        configure(project)
        ' ExportArcMapFrame returns whether the export succeeded, and a failed export ends the
        ' test here.
        Assert.True(New ExportFactory().ExportArcMapFrame(project))
        Return project.ExportPath
    End Function

    Private Shared Function Read(folder As String, name As String) As String
        ' Names are relative to the export folder, such as "embfiles/map.svg".
        Return File.ReadAllText(Path.Combine(folder, name))
    End Function

    ''' <summary>A point layer with the given text fields; each row is x, y and the field values.</summary>
    Private Shared Function AddPoints(standIn As StandInMap, name As String, fields As String(), ParamArray rows As Object()()) As FeatureLayer
        ' With no shapes, this gives an empty point layer that already has a NAME field, coloured
        ' 0.
        Dim layer = standIn.AddLayer(name, esriGeometryType.esriGeometryPoint, 0)
        Dim fc = CType(layer.FeatureClass, FeatureClass)
        ' Fields that already exist are skipped, so passing "NAME" does not add a duplicate;
        ' FindField returns -1 for a missing field.
        For Each f In fields.Where(Function(n) fc.FindField(n) < 0)
            fc.AddField(New Field With {.Name = f, .AliasName = f, .Type = esriFieldType.esriFieldTypeString, .Length = 20})
        Next
        For Each row In rows
            Dim feature = fc.CreateFeature()
            ' Items 0 and 1 of a row are x and y, and CDbl turns the integer literals into
            ' doubles.
            feature.Shape = New PointClass(CDbl(row(0)), CDbl(row(1)))
            For i = 0 To fields.Length - 1
                ' Item i + 2 of a row is the value for fields(i), so each row needs fields.Length
                ' + 2 items or this throws.
                feature.Value(fc.FindField(fields(i))) = row(i + 2)
            Next
            feature.Store()
        Next
        Return layer
    End Function

    ''' <summary>Saves the project, puts tool into the file in place of the element of that name, and opens it.</summary>
    Private Shared Sub OpenWithTool(project As MVProject, folder As String, tool As XElement)
        Dim file = Path.Combine(folder, "tools.ampx"), messages As String = String.Empty
        Assert.True(project.Serialize(file))
        Dim doc = XDocument.Load(file)
        ' The root must already hold an element named like tool; otherwise Element returns Nothing
        ' and ReplaceWith fails.
        doc.Root.Element(tool.Name).ReplaceWith(tool)
        doc.Save(file)
        ' Reading the file back makes the tool's settings come from a project file, not from
        ' setters.
        Assert.True(project.DeSerialize(file, messages))
    End Sub

    <Fact>
    Public Sub BookmarkOfTheMapIsAMenuItemWithItsExtent()
        Using standIn As New StandInMap()
            ' The "&" in the name checks that the menu text is HTML-escaped as "&amp;".
            standIn.Map.AddBookmark(New AOIBookmarkClass With {.Name = "North & west", .Location = New EnvelopeClass With {.XMin = 1000, .XMax = 2500, .YMin = 2500, .YMax = 4000}})
            ' The tool is never turned on here; the assert checks that a map with a bookmark
            ' activates it by itself.
            Dim web = Export(standIn, Sub(p) Assert.True(p.Bookmarks.IsActivated))
            Dim index = Read(web, "index.html")
            Assert.Contains("id=""MVlistBookmarks""", index)
            ' Extent 1000..4000 scaled to 0..10000, y turned: xmin, xmax, ymax, ymin.
            Assert.Contains("mv_zoomBookmark('0,5000,0,5000'); }"">North &amp; west</div>", index)
        End Using
    End Sub

    <Fact>
    Public Sub ScaleBarAndScaleInputAreWritten()
        Using standIn As New StandInMap()
            ' With metric map units, the scale tool is active and the scale input is enabled
            ' without any setting.
            Dim web = Export(standIn, Sub(p) Assert.True(p.ScalingTool.IsActivated AndAlso p.ScalingTool.MapscaleChangeable))
            ' 3000 m over a 500 px window, bar at most 148 px: 4 segments of 200 m, 33.333 px each.
            Assert.Contains("<text id=""masstext4"" x=""131.332"" y=""9"" class=""massTxt"" style=""text-anchor:end"">800</text>", Read(web, "embfiles/map.svg"))
            ' The arguments are the segment count, the pixels per segment and the metres per
            ' segment, matching the comment above.
            Assert.Contains("mv_Scalebar.userSettings(4,33.333,200);", Read(web, "embfiles/variables.js"))
            Dim index = Read(web, "index.html")
            Assert.Contains("mv_zoomToScale(this.value)", index)
            ' 25000 is the scale that StandInMap gives the map.
            Assert.Contains("<option>25000</option>", index)
        End Using
    End Sub

    <Fact>
    Public Sub ScaleBarJustBelowAPowerOfTenStillHasSegments()
        Using standIn As New StandInMap()
            ' A point at x 4366 widens the map so the bar covers 999.6 m, which rounds up to 1000.
            standIn.AddLayer("Edge", esriGeometryType.esriGeometryPoint, 0, New PointClass(4366, 2000))
            Dim web = Export(standIn, Sub(p) Assert.True(p.ScalingTool.IsActivated))
            ' 4 segments of 200 m, 33.214 px each, not 0 segments of NaN px.
            Assert.Contains("mv_Scalebar.userSettings(4,33.214,200);", Read(web, "embfiles/variables.js"))
        End Using
    End Sub

    <Fact>
    Public Sub MapWithoutUnitsGetsNoScaleBarNorScaleInput()
        Using standIn As New StandInMap()
            ' Without map units, no ground distance can be measured, and the test expects the
            ' scale tool to stay off.
            standIn.Map.MapUnits = esriUnits.esriUnknownUnits
            Dim web = Export(standIn, Sub(p) Assert.False(p.ScalingTool.IsActivated))
            ' Both the SVG scale bar and the page's scale input must be absent.
            Assert.DoesNotContain("scalebar", Read(web, "embfiles/map.svg"))
            Assert.DoesNotContain("MVmassstab", Read(web, "index.html"))
        End Using
    End Sub

    <Fact>
    Public Sub GazetteerOfAProjectFileSearchesItsLayerAndFields()
        Using standIn As New StandInMap()
            ' The addresses carry a street name and a house number as text; the second one is
            ' Kerkweg 14.
            AddPoints(standIn, "Addresses", {"NAME", "HUISNR"}, {1500, 1500, "Dorpsstraat", "12"}, {2500, 2500, "Kerkweg", "14"})
            Dim id As String = Nothing
            Dim web = Export(standIn, Sub(p)
                                          Dim layer = CType(p.GetLayerByName("addresses"), MVFeatureLayer)
                                          ' The lambda runs inside Export, so id is set before the
                                          ' files are read below.
                                          id = layer.ID
                                          ' The search layer is named as the layer ID, then "_",
                                          ' then the layer name; the two field settings are field
                                          ' IDs, not column positions.
                                          OpenWithTool(p, standIn.Folder, New XElement("GazetteerTool",
                                              New XElement("SearchLayerName", layer.ID & "_Addresses"),
                                              New XElement("StreetnameFieldIndex", layer.GetField("NAME").ID),
                                              New XElement("HouseNumberFieldIndex", layer.GetField("HUISNR").ID)))
                                          ' Activation is checked after the file is read back, so
                                          ' it comes from the file's settings.
                                          Assert.True(p.Gazetteer.IsActivated)
                                      End Sub)
            ' Street NAME and house number HUISNR are columns f1 and f2 of the layer's table.
            Dim variables = Read(web, "embfiles/variables.js")
            Assert.Contains("mv_Gazetteer = new MV.Gazetteer(""" & id & """,""f1"",false,true,false,"""");", variables)
            Assert.Contains("mv_Gazetteer.HouseField = ""f2"";", variables)
            ' The second address row shows up with its values in columns f1 and f2 of the layer's
            ' XML.
            Assert.Contains("<f1>Kerkweg</f1><f2>14</f2>", Read(web, "embfiles/" & id & ".xml"))
            Assert.Contains("Street:<br /><input type=""text"" class=""formElem"" name=""MVaddressStreet""", Read(web, "index.html"))
            ' Only the file's existence is checked here, not its content.
            Assert.True(File.Exists(Path.Combine(web, "embfiles/addressmatch.xml")))
        End Using
    End Sub

    <Fact>
    Public Sub ParcelSearchOfAProjectFileListsTheDistinctParcelValues()
        Using standIn As New StandInMap()
            ' Two parcels share district "Au" and one is in "Berg", so a distinct list holds each
            ' district once.
            AddPoints(standIn, "Parcels", {"GMK", "ZAEHLER", "NENNER"}, {1500, 1500, "Au", "7", "1"}, {2500, 2500, "Au", "8", "2"}, {3500, 3500, "Berg", "7", "1"})
            ' A one-row Streets layer gives a zoom-to select that is written next to the parcel
            ' search.
            AddPoints(standIn, "Streets", {"TOWN", "NAME"}, {1500, 1500, "Au", "Bahnweg"})
            Dim id As String = Nothing
            Dim web = Export(standIn, Sub(p)
                                          Dim layer = CType(p.GetLayerByName("parcels"), MVFeatureLayer)
                                          id = layer.ID
                                          ' The child element names must match what DeSerialize
                                          ' reads, because only this element of the saved file is
                                          ' replaced.
                                          OpenWithTool(p, standIn.Folder, New XElement("ParcelSearchTool",
                                              New XElement("SearchLayerName", id & "_Parcels"),
                                              New XElement("ParcelDistrictFieldIndex", layer.GetField("GMK").ID),
                                              New XElement("ParcelNumeratorFieldIndex", layer.GetField("ZAEHLER").ID),
                                              New XElement("ParcelDemoniatorFieldIndex", layer.GetField("NENNER").ID)))
                                          Assert.True(p.ParcelSearch.IsActivated)
                                          Dim streets = CType(p.GetLayerByName("streets"), MVFeatureLayer)
                                          ' Two zoom fields on Streets make a dependent pair of
                                          ' selects, like the parcel search does.
                                          streets.ZoomtoFieldIndex.AddRange({streets.GetField("TOWN").ID, streets.GetField("NAME").ID})
                                      End Sub)
            Dim values = Read(web, "embfiles/" & id & "Parcel_json.js")
            ' "Au" is listed once, although two parcels have it.
            Assert.Contains("{""name"":""Au""},{""name"":""Berg""}]}", values)
            ' District GMK (f2), then the parcel number "_Pno" (f5) made of ZAEHLER/NENNER.
            Assert.Contains("new MV.SelectDependent({id:""" & id & """,FieldArray:[""f2"",""f5""],", Read(web, "embfiles/variables.js"))
            ' This is the second parcel: district Au, numerator 8 and denominator 2, with 8/2
            ' built in f5.
            Assert.Contains("<f2>Au</f2><f3>8</f3><f4>2</f4><f5>8/2</f5>", Read(web, "embfiles/" & id & ".xml"))
            Assert.Contains("Parcel number:<br/><select", Read(web, "index.html"))
            ' Beside it, the zoom-to of Streets takes index 1 and joins the parcel list.
            Assert.Contains("mv_selectDependent(this,1); }"" id=""MVselectDependent1_1""", Read(web, "index.html"))
            Assert.Matches("depArray.push\(\s+new MV.SelectDependent\(.*Index:""1""", Read(web, "embfiles/variables.js"))
        End Using
    End Sub

    <Fact>
    Public Sub ZoomToListsTheValuesOfTheLayerField()
        Using standIn As New StandInMap()
            Dim id As String = Nothing
            Dim web = Export(standIn, Sub(p)
                                          Dim towns = CType(p.GetLayerByName("towns"), MVFeatureLayer)
                                          id = towns.ID
                                          ' NAME is the only zoom field of Towns, so the layer's
                                          ' table is reduced to that one column.
                                          towns.ZoomtoFieldIndex.Add(towns.GetField("NAME").ID)
                                      End Sub)
            Dim values = Read(web, "embfiles/" & id & "_json.js")
            ' The names come in feature order, from Towns 1 to Towns 3.
            Assert.Contains("{""name"":""Towns 1""},{""name"":""Towns 2""},{""name"":""Towns 3""}]}", values)
            ' Kept for zoom-to only, the layer's table holds the zoom field as f0, which the select names.
            Assert.Contains("mv_zoomObjectDojo(this.item,'f0','" & id & "',true,true,false,true);", Read(web, "index.html"))
            ' Towns 2 lies at (3000, 2500) in the 1000..4000 extent, scaled to 0..10000: x is
            ' (3000 − 1000) / 3000 × 10000 = 6666.667, and the turned y is (4000 − 2500) / 3000 ×
            ' 10000 = 5000; a point has equal min and max.
            Assert.Contains("<r id=""rec2"" e=""6666.667,6666.667,5000,5000""><f0>Towns 2</f0></r>", Read(web, "embfiles/" & id & ".xml"))
        End Using
    End Sub

    <Fact>
    Public Sub ZoomToOfTwoFieldsWritesDependentSelectsAndValidValues()
        Using standIn As New StandInMap()
            ' The third street has an empty TOWN, which the list of towns must leave out.
            AddPoints(standIn, "Streets", {"TOWN", "NAME"}, {1500, 1500, "Au", "Bahnweg"}, {2500, 2500, "Berg", "Hofweg"}, {3500, 3500, "", "Feldweg"})
            Dim id As String = Nothing
            Dim web = Export(standIn, Sub(p)
                                          Dim streets = CType(p.GetLayerByName("streets"), MVFeatureLayer)
                                          id = streets.ID
                                          streets.ZoomtoFieldIndex.AddRange({streets.GetField("TOWN").ID, streets.GetField("NAME").ID})
                                      End Sub)
            ' A blank value gets no entry and leaves no comma behind.
            Assert.EndsWith("{""name"":""Au""},{""name"":""Berg""}]}", Read(web, "embfiles/" & id & "_json.js"))
            ' Only the two zoom fields are kept, so TOWN and NAME become f0 and f1.
            Assert.Contains("new MV.SelectDependent({id:""" & id & """,FieldArray:[""f0"",""f1""],", Read(web, "embfiles/variables.js"))
            Assert.Contains("<f0>Berg</f0><f1>Hofweg</f1>", Read(web, "embfiles/" & id & ".xml"))
            ' Here the dependent select takes index 0, while the Streets select in the parcel test
            ' takes index 1 next to the parcel search.
            Assert.Contains("id=""MVselectDependent0_1""", Read(web, "index.html"))
        End Using
    End Sub

    <Fact>
    Public Sub QueryWritesTheFieldsAndTheirDistinctValues()
        Using standIn As New StandInMap()
            Dim id As String = Nothing
            Dim web = Export(standIn, Sub(p)
                                          Dim towns = CType(p.GetLayerByName("towns"), MVFeatureLayer)
                                          id = towns.ID
                                          ' Turning on the query makes the export write the field
                                          ' list and value list files for this layer.
                                          towns.HasQuery = True
                                      End Sub)
            ' The field list shows each field name in square brackets.
            Assert.Contains("[NAME]</option>", Read(web, "embfiles/" & id & "queryfields.html"))
            ' Text values are listed in double quotes.
            Assert.Contains("<option>""Towns 2""</option>", Read(web, "embfiles/" & id & "queryvalues.html"))
            Assert.Contains("mv_Query.doQuery", Read(web, "index.html"))
            ' In demo mode the query's "no record" text says the demo may be the cause.
            Assert.Contains("No record found. (Maybe due to the Demo Version.)", Read(web, "embfiles/variables.js"))
        End Using
    End Sub
End Class

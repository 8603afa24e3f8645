Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports NetTopologySuite.IO.Esri
Imports NetTopologySuite.IO.Esri.Dbf
Imports NTS = NetTopologySuite.Geometries

''' <summary>mono ExportMap.exe &lt;output folder&gt; &lt;a.shp&gt; [&lt;b.shp&gt; ...]: one feature layer per shapefile, exported as a web map.</summary>
Module Program

    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: mono ExportMap.exe <output folder> <a.shp> [<b.shp> ...]")
            Return 2
        End If
        ' Units and scale are fixed here and not read from the shapefiles, so every layer is
        ' treated as metres at 1:25000.
        Dim map As New Map With {.MapUnits = esriUnits.esriMeters, .MapScale = 25000}
        Dim colours As Integer() = {&HFF, &H9900, &HFF0000, &HFFFF, &HFF00FF}
        For i = 1 To args.Length - 1
            ' The five colours repeat: file i uses index (i - 1) Mod 5, so the sixth shapefile (i
            ' = 6) gets index 0 again.
            map.AddLayer(ReadLayer(args(i), colours((i - 1) Mod colours.Length)))
        Next
        ' The document is named after the first shapefile, with its full path and the extension
        ' changed to .mxd; the project is then built from the application that holds this
        ' document.
        Dim application As New Application(New MxDocument(map, Path.ChangeExtension(Path.GetFullPath(args(1)), ".mxd")))

        Dim messages As String = String.Empty
        ' The messages are printed only when no project comes back, and Main then returns 1.
        Dim project = New ProjectFactory().CreateProject(application, messages)
        If project Is Nothing Then
            Console.WriteLine(messages)
            Return 1
        End If
        ' Validation messages, first for the project and then per layer, are only printed and
        ' never stop the export.
        For Each message In project.ValidationMessages
            Console.WriteLine("project: " & message.Message)
        Next
        For Each layer In project.Layers
            For Each message In layer.ValidationMessages
                Console.WriteLine(layer.Name & ": " & message.Message)
            Next
        Next

        ' GetFullPath resolves a relative output folder against the current directory, and the
        ' export call reads the folder from the project.
        project.ExportPath = Path.GetFullPath(args(0))
        If Not New ExportFactory().ExportArcMapFrame(project) Then Return 1
        ' The listing covers every file under the export folder, subfolders included and sorted by
        ' path, so files that were there before the export are listed too.
        For Each written In Directory.GetFiles(project.ExportPath, "*", SearchOption.AllDirectories).OrderBy(Function(f) f)
            Console.WriteLine(written)
        Next
        Return 0
    End Function

    ''' <summary>A layer named after the file, its dbf columns as fields, drawn with a simple renderer in one colour.</summary>
    Private Function ReadLayer(fileName As String, rgb As Integer) As ILayer
        Dim name As String = Path.GetFileNameWithoutExtension(fileName)
        ' Any shape type other than Point or PolyLine is handled as polygon, by the feature class,
        ' the symbol and ToShape.
        Dim isPoint As Boolean = Shapefile.GetShapeType(fileName) = ShapeType.Point
        Dim isLine As Boolean = Shapefile.GetShapeType(fileName) = ShapeType.PolyLine
        Dim featureClass As New FeatureClass(name, If(isPoint, esriGeometryType.esriGeometryPoint, If(isLine, esriGeometryType.esriGeometryPolyline, esriGeometryType.esriGeometryPolygon)))
        Using reader = Shapefile.OpenRead(fileName)
            For Each column In reader.Fields
                ' Character columns become strings and Date columns become dates; any other column
                ' becomes integer when it has no decimals and double otherwise, e.g. length 10
                ' with 0 decimals gives integer and length 12 with 3 gives double.
                featureClass.AddField(New Field With {.Name = column.Name, .Length = column.Length, .Type =
                    If(column.FieldType = DbfType.Character, esriFieldType.esriFieldTypeString,
                    If(column.FieldType = DbfType.Date, esriFieldType.esriFieldTypeDate,
                    If(column.NumericScale = 0, esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeDouble)))})
            Next
            ' All fields exist before the first record, so FindField can place each value by
            ' column name before Store.
            While reader.Read()
                Dim feature As IFeature = featureClass.CreateFeature()
                feature.Shape = ToShape(reader.Geometry)
                For Each column In reader.Fields
                    feature.Value(featureClass.FindField(column.Name)) = column.Value
                Next
                feature.Store()
            End While
        End Using
        Dim colour As New RgbColorClass With {.RGB = rgb}
        Dim symbol As ISymbol = If(isPoint, CType(New SimpleMarkerSymbolClass With {.Color = colour, .Size = 8}, ISymbol),
            If(isLine, CType(New SimpleLineSymbolClass With {.Color = colour, .Width = 2}, ISymbol), New SimpleFillSymbolClass With {.Color = colour}))
        Return New FeatureLayer With {.Name = name, .FeatureClass = featureClass, .Renderer = New SimpleRendererClass With {.Symbol = symbol}}
    End Function

    ''' <summary>A point, a polyline holding every path of the (multi)line, or a polygon holding every ring of the (multi)polygon.</summary>
    Private Function ToShape(geometry As NTS.Geometry) As IGeometry
        If TypeOf geometry Is NTS.Point Then Return New PointClass(geometry.Coordinate.X, geometry.Coordinate.Y)
        If TypeOf geometry Is NTS.ILineal Then
            Dim polyline As New PolylineClass
            ' NumGeometries is 1 for a single line and the part count for a multi-line, so each
            ' part becomes one path of the same polyline.
            For i = 0 To geometry.NumGeometries - 1
                Dim shapePath As New PathClass
                For Each c In geometry.GetGeometryN(i).Coordinates
                    shapePath.AddPoint(New PointClass(c.X, c.Y))
                Next
                polyline.AddGeometry(shapePath)
            Next
            Return polyline
        End If
        Dim polygon As New PolygonClass
        For i = 0 To geometry.NumGeometries - 1
            Dim part = DirectCast(geometry.GetGeometryN(i), NTS.Polygon)
            ' Each polygon part adds its shell and then its holes as rings of one polygon, e.g.
            ' two parts where the first has one hole give three rings.
            For Each ring In {part.Shell}.Concat(part.Holes)
                Dim shapeRing As New RingClass
                For Each c In ring.Coordinates
                    shapeRing.AddPoint(New PointClass(c.X, c.Y))
                Next
                polygon.AddGeometry(shapeRing)
            Next
        Next
        Return polygon
    End Function
End Module

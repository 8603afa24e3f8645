Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

''' <summary>A small map on the ArcObjects stand-in, saved as Folder/city.mxd: "Towns" (3 points) and
''' "Parks" (2 squares), each with a simple renderer. Dispose deletes Folder.</summary>
Public Class StandInMap
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own folder under the temp path, named with a GUID in "N" form (32 hex
    ''' digits, no dashes), so parallel tests never share files; Dispose removes it with everything
    ''' written below it.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "standin-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Meters and scale 25000 are what the export sees unless a test changes them; one test sets
    ''' MapUnits to unknown units after construction.
    ''' </summary>
    Public ReadOnly Map As New Map With {.MapUnits = esriUnits.esriMeters, .MapScale = 25000}

    Public Sub New()
        ' The folder is created first, so that the document path and the export folders that tests
        ' place below it have a place to be written.
        Directory.CreateDirectory(Folder)
        ' The points keep the order given, so they become "Towns 1" to "Towns 3"; tests expect
        ' those names and that order.
        AddLayer("Towns", esriGeometryType.esriGeometryPoint, &HFF, New PointClass(1000, 2000), New PointClass(3000, 2500), New PointClass(2000, 4000))
        AddLayer("Parks", esriGeometryType.esriGeometryPolygon, &HFF00, Square(1000, 1000, 500), Square(3000, 3000, 1000))
    End Sub

    ''' <summary>
    ''' Builds a closed ring by repeating the first corner as the fifth point; for example,
    ''' Square(1000, 1000, 500) covers 1000..1500 on both axes.
    ''' </summary>
    Public Shared Function Square(x As Double, y As Double, size As Double) As IGeometry
        Dim polygon As New PolygonClass
        For Each p In {New PointClass(x, y), New PointClass(x + size, y), New PointClass(x + size, y + size), New PointClass(x, y + size), New PointClass(x, y)}
            CType(polygon, IPointCollection).AddPoint(p)
        Next
        Return polygon
    End Function

    ''' <summary>A layer named name holding shapes, each feature with NAME = "name i".</summary>
    Public Function AddLayer(name As String, shapeType As esriGeometryType, rgb As Integer, ParamArray shapes As IGeometry()) As FeatureLayer
        ' The feature class takes the lower-case name, which is the name the tests look layers up
        ' by, such as "towns".
        Dim fc As New FeatureClass(name.ToLowerInvariant(), shapeType)
        fc.AddField(New Field With {.Name = "NAME", .Type = esriFieldType.esriFieldTypeString, .Length = 50})
        For i = 0 To shapes.Length - 1
            Dim f As IFeature = fc.CreateFeature()
            f.Shape = shapes(i)
            ' The counter starts at 1, so the first shape (i = 0) is named "Towns 1".
            f.Value(fc.FindField("NAME")) = name & " " & (i + 1)
            f.Store()
        Next
        Dim color As New RgbColorClass With {.RGB = rgb}
        ' Point layers get a 6-point marker, and every other shape type gets a fill symbol in the
        ' same colour.
        Dim symbol As ISymbol = If(shapeType = esriGeometryType.esriGeometryPoint,
            CType(New SimpleMarkerSymbolClass With {.Color = color, .Size = 6}, ISymbol), New SimpleFillSymbolClass With {.Color = color})
        Dim layer As New FeatureLayer With {.Name = name, .FeatureClass = fc, .DisplayField = "NAME", .Renderer = New SimpleRendererClass With {.Symbol = symbol}}
        ' Layers are appended in call order, so layers added by a test come after Towns and Parks.
        Map.AddLayer(layer)
        Return layer
    End Function

    Public Function Application() As IApplication
        ' Each call wraps the same Map in a new document and application; the path Folder/city.mxd
        ' is only handed to the document.
        Return New Application(New MxDocument(Map, Path.Combine(Folder, "city.mxd")))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The check lets Dispose run twice, or run after the folder is gone, without throwing.
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
    End Sub
End Class

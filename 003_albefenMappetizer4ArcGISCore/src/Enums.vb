''' <summary>
''' Alignment of TableOfContentLayer
''' </summary>
''' <remarks></remarks>
Public Enum AlignmentEnum
    ''' <summary>
    ''' Align Left
    ''' </summary>
    ''' <remarks></remarks>
    AlignmentLeft

    ''' <summary>
    ''' Align Right
    ''' </summary>
    ''' <remarks></remarks>
    AlignmentRight
End Enum

''' <summary>
''' The type of Clustering
''' </summary>
''' <remarks></remarks>
Public Enum ClusterTypeEnum
    ''' <summary>
    ''' Not used
    ''' </summary>
    ''' <remarks></remarks>
    CluterTypeCircle

    ''' <summary>
    ''' Cluster type
    ''' </summary>
    ''' <remarks></remarks>
    ClusterTypeCluster

    ''' <summary>
    ''' Cluster as image type
    ''' </summary>
    ''' <remarks></remarks>
    ClusterTypeImage
End Enum

''' <summary>
''' Where a container entry is shown
''' </summary>
''' <remarks></remarks>
Public Enum ContainerEntryShowEnum
    ''' <summary>
    ''' Not shown
    ''' </summary>
    ''' <remarks></remarks>
    EntryShowNone

    ''' <summary>
    ''' Shown on the main page
    ''' </summary>
    ''' <remarks></remarks>
    EntryShowMainPage

    ''' <summary>
    ''' Shown on a new page
    ''' </summary>
    ''' <remarks></remarks>
    EntryShowNewPage
End Enum

''' <summary>
''' Layout type of containers
''' </summary>
''' <remarks></remarks>
Public Enum ContainerThemeEnum
    ''' <summary>
    ''' TabContainer
    ''' </summary>
    ''' <remarks></remarks>
    TabContainer

    ''' <summary>
    ''' AccordionContainer
    ''' </summary>
    ''' <remarks></remarks>
    AccordionContainer
End Enum


''' <summary>
''' Coordinate system of Project
''' </summary>
''' <remarks></remarks>
Public Enum CoordinateSytemEnum
    ''' <summary>
    ''' First member, value 0, so it is the default of an unset CoordinateSytemEnum field.
    ''' </summary>
    WGS_1984_Web_Mercator

    ''' <summary>
    ''' CH1903
    ''' </summary>
    ''' <remarks></remarks>
    CH1903_LV03

    ''' <summary>
    ''' Geographic WGS 1984 (GCS_WGS_1984); the wizard allows basemaps on it
    ''' </summary>
    WGS84

End Enum

''' <summary>
''' Enum with all Database ServerTypes
''' </summary>
''' <remarks></remarks>
Public Enum DatabaseAccessEnum

    ''' <summary>
    ''' No Database access
    ''' </summary>
    ''' <remarks></remarks>
    DBAccessNone

    ''' <summary>
    ''' Attributes are stored in Database
    ''' </summary>
    ''' <remarks></remarks>
    DBAccessAttributes

    ''' <summary>
    ''' Attributes and geometry are stored in database
    ''' </summary>
    ''' <remarks></remarks>
    DBAccessGeometry

    ''' <summary>
    ''' Everything is stored in Database
    ''' </summary>
    ''' <remarks></remarks>
    DBAccessMapRendering
End Enum

''' <summary>
''' Enumeration of all Datagraph axes
''' </summary>
''' <remarks></remarks>
Public Enum DatagraphAxisEnum
    ''' <summary>
    ''' Left axis
    ''' </summary>
    ''' <remarks></remarks>
    LeftAxis
    ''' <summary>
    ''' Right axis
    ''' </summary>
    ''' <remarks></remarks>
    RightAxis
    ''' <summary>
    ''' Bottom axis
    ''' </summary>
    ''' <remarks></remarks>
    BottomAxis

    ''' <summary>
    ''' Top axis
    ''' </summary>
    ''' <remarks></remarks>
    TopAxis

End Enum

''' <summary>
''' Enumeration of all Datagraph types
''' </summary>
''' <remarks></remarks>
Public Enum DatagraphTypeEnum
    ''' <summary>
    ''' dojox/charting/plot2d/Areas
    ''' </summary>
    ''' <remarks></remarks>
    AreaGraph

    ''' <summary>
    ''' dojox/charting/plot2d/Columns
    ''' </summary>
    ''' <remarks></remarks>
    BarColumnGraph

    ''' <summary>
    ''' dojox/charting/plot2d/Bars
    ''' </summary>
    ''' <remarks></remarks>
    BarRowGraph

    ''' <summary>
    ''' dojox/charting/plot2d/Boxplot
    ''' </summary>
    ''' <remarks></remarks>
    BoxPlot

    ''' <summary>
    ''' dojox/charting/plot2d/Bubble
    ''' </summary>
    ''' <remarks></remarks>
    FunctionGraph

    ''' <summary>
    ''' dojox/charting/plot2d/Histogram
    ''' </summary>
    ''' <remarks></remarks>
    HistogramGraph

    ''' <summary>
    ''' dojox/charting/plot2d/Lines
    ''' </summary>
    ''' <remarks></remarks>
    LineGraph

    ''' <summary>
    ''' dojox/charting/plot2d/Pie
    ''' </summary>
    ''' <remarks></remarks>
    PieGraph

    ''' <summary>
    ''' dojox/charting/plot2d/Scatter
    ''' </summary>
    ''' <remarks></remarks>
    MarkerGraph

    ''' <summary>
    ''' dojox/charting/plot2d/Scatter
    ''' </summary>
    ''' <remarks></remarks>
    MarkerOnlyGraph

    ''' <summary>
    ''' ScatterPlotMatrix
    ''' </summary>
    ''' <remarks></remarks>
    ScatterPlotMatrix

End Enum

''' <summary>
''' Dojo CDN Type Enumeration
''' </summary>
''' <remarks></remarks>
Public Enum DojoCDNEnum
    ''' <summary>
    ''' GoogleCDN
    ''' </summary>
    ''' <remarks></remarks>
    Google
End Enum

''' <summary>
''' Dojo theme
''' </summary>
''' <remarks></remarks>
Public Enum DojoThemeEnum
    ''' <summary>
    ''' Claro
    ''' </summary>
    ''' <remarks></remarks>
    Claro

    ''' <summary>
    ''' Nihilo
    ''' </summary>
    ''' <remarks></remarks>
    Nihilo

    ''' <summary>
    ''' Soria
    ''' </summary>
    ''' <remarks></remarks>
    Soria

    ''' <summary>
    ''' Tundra
    ''' </summary>
    ''' <remarks></remarks>
    Tundra

    ''' <summary>
    ''' Flat
    ''' </summary>
    ''' <remarks></remarks>
    flat
End Enum

''' <summary>
''' Type of usage of dojo
''' </summary>
''' <remarks></remarks>
Public Enum DojoTypeEnum
    ''' <summary>
    ''' CDNServerUsage
    ''' </summary>
    ''' <remarks></remarks>
    CDNServer

    ''' <summary>
    ''' Dojo framework release will be copied to the web page
    ''' </summary>
    ''' <remarks></remarks>
    CopyDojo

    ''' <summary>
    ''' Dojo framework will be referenced from C:\Program Files (x86)\ArcGIS\SDKJavaScript\3.7\
    ''' </summary>
    ''' <remarks></remarks>
    ReferenceDojo
End Enum

''' <summary>
''' Encoding Enumeration
''' </summary>
''' <remarks></remarks>
Public Enum EncodingEnum
    ''' <summary>
    ''' ANSI
    ''' </summary>
    ''' <remarks></remarks>
    EncodingAnsi

    ''' <summary>
    ''' UTF-8
    ''' </summary>
    ''' <remarks></remarks>
    EncodingUTf8

    ''' <summary>
    ''' UTF-8 without Bom
    ''' </summary>
    ''' <remarks></remarks>
    EncodingUTF8WithoutBOM
End Enum

''' <summary>
''' The different export paths
''' </summary>
''' <remarks></remarks>
Public Enum ExportPathEnum
    ''' <summary>
    ''' Path of AddIn main directory are stored
    ''' </summary>
    ''' <remarks></remarks>
    ExportPathAddIn

    ''' <summary>
    ''' ExportPath of cluster symbols
    ''' </summary>
    ''' <remarks></remarks>
    ExportPathClusterSym

    ''' <summary>
    ''' Database directory
    ''' </summary>
    ''' <remarks></remarks>
    ExportPathDatabase

    ''' <summary>
    ''' Directory where the dojo framework is stored
    ''' </summary>
    ''' <remarks></remarks>
    ExportPathDojo

    ''' <summary>
    ''' Directory where the FontAwesome is stored
    ''' </summary>
    ''' <remarks></remarks>
    ExportPathFontAwesome

    ''' <summary>
    ''' Greybox directory
    ''' </summary>
    ''' <remarks></remarks>
    ExportPathGreybox

    ''' <summary>
    ''' Directory of embedded files
    ''' </summary>
    ''' <remarks></remarks>
    ExportPathEmbfiles

    ''' <summary>
    ''' Path where images directory is stored
    ''' </summary>
    ''' <remarks></remarks>
    ExportPathImages

    ''' <summary>
    ''' Path where links directory is stored
    ''' </summary>
    ''' <remarks></remarks>
    ExportPathLinks

    ''' <summary>
    ''' ExportPath for pictures (Creator)
    ''' </summary>
    ''' <remarks></remarks>
    ExportPathPictures

    ''' <summary>
    ''' Path to symbols directory
    ''' </summary>
    ''' <remarks></remarks>
    ExportPathSymbols

    ''' <summary>
    ''' Path to SVG tiles
    ''' </summary>
    ''' <remarks></remarks>
    ExportPathSvgTiles
End Enum

''' <summary>
''' Value type of a field
''' </summary>
''' <remarks></remarks>
Public Enum FieldValueTypeEnum
    ''' <summary>
    ''' None
    ''' </summary>
    ''' <remarks></remarks>
    ValueTypeUnknown = -1

    ''' <summary>
    ''' Date
    ''' </summary>
    ''' <remarks></remarks>
    ValueTypeDate = 0

    ''' <summary>
    ''' Double
    ''' </summary>
    ''' <remarks></remarks>
    ValueTypeDouble = 1

    ''' <summary>
    ''' Integer
    ''' </summary>
    ''' <remarks></remarks>
    ValueTypeInteger = 2

    ''' <summary>
    ''' Long
    ''' </summary>
    ''' <remarks></remarks>
    ValueTypeLong = 3

    ''' <summary>
    ''' Link
    ''' </summary>
    ''' <remarks></remarks>
    ValueTypeLink = 4

    ''' <summary>
    ''' Raster
    ''' </summary>
    ''' <remarks></remarks>
    ValueTypeRaster = 5

    ''' <summary>
    ''' String
    ''' </summary>
    ''' <remarks></remarks>
    ValueTypeString = 6
End Enum


''' <summary>
''' GeoSimplification Value
''' </summary>
''' <remarks></remarks>
Public Enum GeoSimplificationEnum
    ''' <summary>
    ''' None
    ''' </summary>
    ''' <remarks></remarks>
    GeoSimplificationNone

    ''' <summary>
    ''' Generalize
    ''' </summary>
    ''' <remarks></remarks>
    GeoSimplificationGeneralize

    ''' <summary>
    ''' Smooth
    ''' </summary>
    ''' <remarks></remarks>
    GeoSimplificationSmooth
End Enum

''' <summary>
''' Describes the graphics shape which should be used
''' </summary>
''' <remarks></remarks>
Public Enum GraphicShapeEnum
    ''' <summary>
    ''' Unknown
    ''' </summary>
    ''' <remarks></remarks>
    GraphicShapeUnknown

    ''' <summary>
    ''' Point
    ''' </summary>
    ''' <remarks></remarks>
    GraphicShapePropSymbol

    ''' <summary>
    ''' Line
    ''' </summary>
    ''' <remarks></remarks>
    GraphicShapePropDistanceSymbol

    ''' <summary>
    ''' PropWidthSymbol
    ''' </summary>
    ''' <remarks></remarks>
    GraphicShapePropWidthSymbol

    ''' <summary>
    ''' Text
    ''' </summary>
    ''' <remarks></remarks>
    GraphicShapeTextpath

    ''' <summary>
    ''' Polygon
    ''' </summary>
    ''' <remarks></remarks>
    GraphicShapePropAreaSymbol

    ''' <summary>
    ''' Circle
    ''' </summary>
    ''' <remarks></remarks>
    GraphicShapePropRadiusSymbol

    ''' <summary>
    ''' ExclusionSymbol
    ''' </summary>
    ''' <remarks></remarks>
    GraphicShapePropExclusionSymbol

    ''' <summary>
    ''' ChartSymbol
    ''' </summary>
    ''' <remarks></remarks>
    GraphicShapeChartSymbol

    ''' <summary>
    ''' LabelSymbol
    ''' </summary>
    ''' <remarks></remarks>
    GraphicShapeLabelSymbol
End Enum


''' <summary>
''' Identify Type
''' </summary>
''' <remarks></remarks>
Public Enum IdentifyTypeEnum
    ''' <summary>
    ''' Identify is deactivated
    ''' </summary>
    ''' <remarks></remarks>
    IdentifyNone

    ''' <summary>
    ''' As table (IdentifyAsTable)
    ''' </summary>
    ''' <remarks></remarks>
    IdentifyAsTable

    ''' <summary>
    ''' As chart (IdentifyAsChart)
    ''' </summary>
    ''' <remarks></remarks>
    IdentifyAsChart

End Enum

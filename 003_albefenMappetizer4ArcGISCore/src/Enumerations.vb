''' <summary>
''' Declares the public enumerations that the library's other code uses to name layer kinds, legend
''' and symbol options, styles, tiling, tool placement, update levels, validation severity, web
''' service kinds and zoom behaviour. Only UpdateTypeEnum sets a value itself. In the other enums
''' the members count up from zero in the order they are declared. Inserting or reordering a member
''' therefore shifts the integer of every later member.
''' </summary>
Public Enum LayerTypeEnum

    ''' <summary>
    ''' Being first, this member is 0, so an unset LayerTypeEnum variable reads as all types rather
    ''' than unknown.
    ''' </summary>
    LayerTypeAllTypes

    LayerTypeAnnotation

    LayerTypeArcGISOnline

    LayerTypeBingMap

    LayerTypeFeature

    LayerTypeGPX

    LayerTypeGraphics

    LayerTypeGroup

    LayerTypeGroupedBasemaps

    LayerTypeLabel

    LayerTypeMashup

    LayerTypeOSM

    LayerTypePolygonPoint

    LayerTypeElementChart

    LayerTypeRaster

    LayerTypeRasterCatalog

    LayerTypeDefQueries

    LayerTypeTiledServer

    ''' <summary>
    ''' Unknown sits near the end here (value 18), so it is not the default value of the enum.
    ''' </summary>
    LayerTypeUnknown

    LayerTypeWMS

    LayerTypeWMTS

End Enum


Public Enum LegendEntryTypeEnum

    LegEntryTypeHeading

    LegEntryTypeBox

    LegEntryTypeChart

    LegEntryTypeNone

    LegEntryTypeBackground

    LegEntryTypeColorRamp

End Enum

Public Enum LegendHandlingEnum

    LegHandlingAsArcMap

    LegHandlingAuto


End Enum


Public Enum PointerEventEnum

    PointerEventAll

    PointerEventFill

    PointerEventNone

    PointerEventStroke

    ''' <summary>
    ''' Unknown is 4 here, while an unset PointerEventEnum is PointerEventAll.
    ''' </summary>
    PointerEventUnknown

End Enum

Public Enum RasterFormatEnum

    ''' <summary>
    ''' Png is 0, so it is the format an unset RasterFormatEnum holds.
    ''' </summary>
    Png

    Jpg

End Enum

Public Enum RasterTypeEnum

    RasterTypeConvert


    RasterTypeGrid

    RasterTypeWWW

End Enum

Public Enum RendererTypeEnum

    RendererTypeSimple

    RendererTypeUniqueValue

    RendererTypeClassBreak

    RendererTypeOther

End Enum

Public Enum ScaleSymbolTypeEnum

    ScaleSymbolCircle

    ScaleSymbolGPath

    ScaleSymbolImage

    ScaleSymbolNone

    ScaleSymbolPath

    ScaleSymbolRect

    ScaleSymbolText

    ScaleSymbolTspan

End Enum

Public Enum ShapeTypeEnum
    ShapeTypeChart

    ShapeTypeCircleMarker

    ShapeTypeDiamondMarker

    ShapeTypeImageMarker

    ShapeTypeMultiLine

    ShapeTypePolygon

    ShapeTypeRectMarker

    ShapeTypeSingleLine

    ShapeTypeText

    ShapeTypeTextMarker

    ShapeTypeUseMarker

End Enum

Public Enum SharedGeometryEnum

    ''' <summary>
    ''' SharedGeomNothing is 0, so an unset variable of this enum means no shared geometry.
    ''' </summary>
    SharedGeomNothing

    SharedGeomAsSlider

    SharedGeomAsCombobox

    SharedGeomGroupCombobox

    SharedGeomUniqueFeatures

    SharedGeomScaledLegend


End Enum

Public Enum StyleTypeEnum

    StyleForScalebar

    StyleForSiteinfo

    StyleForLegend

    StyleForChart

    StyleForGraph

    StyleForAbout

    StyleForMap

    StyleForShareGeometryStat

    StyleForOptimizedRaster

End Enum

Public Enum SymbolElementEnum

    ''' <summary>
    ''' Unknown is 0 here, so an unset SymbolElementEnum reports unknown.
    ''' </summary>
    SymbolElementUnknown

    SymbolElementLine

    SymbolElementPoly

    SymbolElementCircle

    SymbolElementPicture

End Enum

Public Enum SymbolStyleeEnum

    SymbolStyleCSS

    SymbolStyleMultiLine

    SymbolStyleHatching

    SymbolStyleGradient

    SymbolStylePicture

    SymbolStyleCharacter

    SymbolStyleBarChart

    SymbolStylePieChart

    SymbolStyleStackedChart

End Enum

Public Enum TilingModeEnum

    TilingModeAlways

    TilinModeAuto

    TilingModeNone

End Enum

Public Enum TitlePaneVisibilityEnum


    ''' <summary>
    ''' Visible is 0, the value an uninitialized field of this enum takes.
    ''' </summary>
    Visible

    VisibleInFullscreen

    NotVisible

End Enum

Public Enum ToolShowEnum

    ToolShowNextToMap

    ToolShowOnMap

    ToolShowNone

End Enum

Public Enum UpdateTypeEnum
    ''' <summary>
    ''' Because NoUpdate is set to -1, the members after it take 0 to 4: MajorUpdate 0, MinorUpdate
    ''' 1, RevisionUpdate 2, BuildUpdate 3, BetaUpdate 4.
    ''' </summary>
    NoUpdate = -1

    MajorUpdate


    MinorUpdate


    RevisionUpdate


    BuildUpdate

    BetaUpdate


End Enum

Public Enum ValidationTypeEnum

    ValidationError

    ValidationWarning

End Enum

Public Enum WebServiceTypeEnum

    WebServiceTypeWikipedia

    WebServiceTypePanoramio

    WebServiceTypeWeather

    WebServiceTypeRouting

    WebServiceTypeCustom

    ''' <summary>
    ''' OGC services and the attribute editor that the wizard lists; the export writes nothing for them.
    ''' </summary>
    WMS

    WFS

    WMTS

    Attributeditor

End Enum

Public Enum ZoomToTypeEnum

    ''' <summary>
    ''' The combined zoom and highlight mode is 0, so it is the default.
    ''' </summary>
    ZoomToTypeZoomAndHighlight

    ZoomToTypeHighlight

    ZoomToTypeZoom

End Enum

' Exports one ArcGIS feature layer to the web map. It catalogues the layer's visible fields and
' works out, from the identify, table, query, datagraph, clustering, tiling and shared-geometry
' settings, which outputs the layer needs. GetSvgCode builds the layer group and may dissolve
' polygons first. It then either creates a VectorTilingScheme or draws features directly through
' GetGeometriesAsSvg, GetFeatureCursor and GetSVGFromFeatures, which turn each feature into an
' MVRecord carrying legend entry, maptip, hyperlink, transparency, rotation, proportional and
' chart values. SaveAttributes writes the XML and Excel attribute exports; for tiled layers it
' leaves an XMLExport in _objXmlTable, which GetSVGFromFeatures fills row by row and then closes.
' MakeExclusionSettings feeds the spatial filter, legend lookups and chart percentage totals, and
' DoSerialize/DoDeSerialize persist field choices by name with numeric-index fallbacks.
Imports System.Text
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Xml
Imports albefen.Mappetizer4ArcGIS.Core.Coretools
Imports albefen.Mappetizer4ArcGIS.Core.Datagraphs
Imports albefen.Mappetizer4ArcGIS.Core.Attributes
Imports albefen.Mappetizer4ArcGIS.Core.Helpers
Imports albefen.Mappetizer4ArcGIS.Core.Management
Imports albefen.Mappetizer4ArcGIS.Core.Legend
Imports albefen.Mappetizer4ArcGIS.Core.Tiling
Imports albefen.Mappetizer4ArcGIS.Core.Tools
Imports albefen.Mappetizer4ArcGIS.Core.Logging
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing


Namespace Layers
  Public Class MVFeatureLayer
    Inherits MVLayer

    Private _blnCanZoomObject As Boolean = False
    ''' <summary>
    ''' Sort direction shared by both sorting branches of GetFeatureCursor and handed to the first
    ''' datagraph's GetSortFieldIndex in SaveAttributes.
    ''' </summary>
    Private _blnSortAscending As Boolean = True
    Private _blnDoScaleSymbol As Boolean = False
    ''' <summary>
    ''' Stored wish only; DoDissolve ANDs it with CanDissolve, so the default True has no effect on
    ''' non-polygon or attribute-exported layers.
    ''' </summary>
    Private _blnDoDissolve As Boolean = True
    Private _blnCanScaleSymbol As Boolean
    ''' <summary>
    ''' Column index of the subtype field, or -1 when the class has none; the unique-value readers
    ''' use it to replace subtype codes with subtype names.
    ''' </summary>
    Private _intSubtypeFieldID As Integer = -1
    Private _intSliderFromFieldIndex As Integer = -1
    Private _intSliderToFieldIndex As Integer = -1
    ''' <summary>
    ''' Two slots: slot 0 is the layer's own display field, set by InitializeDisplayField; slot 1 is
    ''' the field restored from the saved project by DoDeSerialize, and the DisplayFieldIndex getter
    ''' fills it from slot 0 while it is still -1.
    ''' </summary>
    Private _intDisplayFieldIndex(1) As Integer
    Private _intDatabaseAccess As DatabaseAccessEnum
    ''' <summary>
    ''' Cached feature count; -1 means not yet counted.
    ''' </summary>
    Private _intFCount As Integer = -1
    Private _lstFields As List(Of MVFieldInfo)
    Private _lstTableJoins As List(Of TableRelationship)
    ''' <summary>
    ''' One entry per chart record written by GetSVGFromFeatures: an ArrayList holding the point
    ''' from AOHelpers.GetPointFromGeometry at index 0 and the chart's List(Of XElement) at index 1.
    ''' </summary>
    Private _lstGraphicElements As List(Of ArrayList)
    Private _lstDatagraphs As List(Of MVGraph)
    ''' <summary>
    ''' Used as a set of excluded feature OIDs (key and value are the same OID); filled by
    ''' MakeExclusionSettings and read by the legend lookups to pick the exclusion symbol.
    ''' </summary>
    Private _lstExclusionFieldIds As Dictionary(Of Integer, Integer)
    Private _objIdentifySettings As IdentifyTool = Nothing
    Private _objPointClusterSettings As PointClusterTool = Nothing
    Private _objExclusionSymbol As ISymbol = Nothing
    Private _objSubTypes As ISubtypes = Nothing
    Private _objXmlTable As XMLExport = Nothing
    ''' <summary>
    ''' Exclusion where clause. With no exclusion symbol it removes features through "NOT (...)" in
    ''' DefineSpatialFilter; with a symbol the matching features stay and are drawn with that
    ''' symbol.
    ''' </summary>
    Private _strExclusionClause As String = String.Empty
    ''' <summary>
    ''' ID of the layer that owns the shared geometry, or empty. InitializeSharedLayerID sets it;
    ''' ShareGeometryWithOtherLayers and HasNoOwnGeometry compare it with this layer's own ID.
    ''' </summary>
    Private _strSharedLayerID As String = String.Empty

    ''' <summary>
    ''' The collections are created before the validity check, so they exist even for an invalid or
    ''' inactive layer. Only valid layers get the property defaults, and only active ones are read
    ''' through ArcObjects for hotlink, OID, subtypes, field list and display field.
    ''' </summary>
    Public Sub New(ByVal layer As ESRI.ArcGIS.Carto.ILayer, ByVal ID As String)

      MyBase.New(layer, LayerTypeEnum.LayerTypeFeature, ID)
      ' Replaces the array declared with bounds (1) by a fresh two-slot array meaning "no display
      ' field" in both slots.
      _intDisplayFieldIndex = {-1, -1}
      TableRelate = String.Empty
      _lstGraphicElements = New List(Of ArrayList)
      _lstExclusionFieldIds = New Dictionary(Of Integer, Integer)
      _lstDatagraphs = New List(Of MVGraph)
      _lstFields = New List(Of MVFieldInfo)
      _lstTableJoins = Nothing
      ZoomtoFieldIndex = New List(Of Integer)
      ' Both go through the setters and store -1, so the getters fall back to LegendFieldIndex and
      ' to the last field in the list until real values are set.
      SliderFromFieldIndex = -1
      SliderToFieldIndex = -1
      _objIdentifySettings = New IdentifyTool
      _objPointClusterSettings = New PointClusterTool(Me)
      If MyBase.Valid Then
        ChartsScaleFactor = 4
        DatagraphSortFieldIndex = -1
        HyperlinkFieldIndex = -1
        LegendFieldIndex = -1
        UseScaleRangeAsReferenceScale = False
        UseParcelSearch = False
        UseGazetteer = False
        DoCharacterToPicture = True

        If IsActive Then
          Dim objLayerHyperlink As IHotlinkContainer = layer

          If Not String.IsNullOrEmpty(objLayerHyperlink.HotlinkField) And _
              (objLayerHyperlink.HotlinkType = esriHyperlinkType.esriHyperlinkTypeURL _
              Or objLayerHyperlink.HotlinkType = esriHyperlinkType.esriHyperlinkTypeDocument) Then
            ' Must run before DefineFieldList: GetFieldList compares every field with
            ' HyperlinkFieldIndex and gives the matching one the link value type. Only a non-empty
            ' hotlink field of URL or document type is taken.
            HyperlinkFieldIndex = CType(layer, ILayerFields).FindField(objLayerHyperlink.HotlinkField)
          End If

          ' Stays -1 when the class has no OID; GetSVGFromFeatures then falls back to the
          ' feature's own OID or to a running counter for record IDs.
          OidFieldIndex = -1
          _blnCanZoomObject = False
          Dim ifc As IFeatureClass = CType(layer, IFeatureLayer).FeatureClass
          If ifc.HasOID Then
            Dim objFields As IFields = ifc.Fields
            OidFieldIndex = objFields.FindField(ifc.OIDFieldName)
            _blnCanZoomObject = True
          End If
          If Not ifc Is Nothing Then
            ' TryCast leaves _objSubTypes Nothing for classes without subtype support, and
            ' _intSubtypeFieldID keeps -1 unless a subtype is actually defined.
            _objSubTypes = TryCast(ifc, ISubtypes)
            If Not _objSubTypes Is Nothing AndAlso _objSubTypes.HasSubtype Then _
                _intSubtypeFieldID = _objSubTypes.SubtypeFieldIndex
          End If

          ' DefineFieldList needs HyperlinkFieldIndex; InitializeDisplayField comes last because
          ' its fallback is OidFieldIndex and it builds its own text-field list.
          DefineFieldList()
          InitializeDisplayField()
        End If
      End If
    End Sub
    ''' <summary>
    ''' A layer is offered in a combobox only when the base class allows it and a legend exists to
    ''' describe its classes.
    ''' </summary>
    Public Overrides ReadOnly Property CanUseInCombobox As Boolean
      Get
        If Not _blnCanUseInCombobox Then
          Return False
        Else
          If Me.Legend Is Nothing Then
            Return False
          Else
            Return True
          End If
        End If
      End Get
    End Property
    ''' <summary>
    ''' The slider also needs a legend field and geometry that SharedLayersTool accepts for sharing;
    ''' any missing piece gives False even when the base flag is set.
    ''' </summary>
    Public Overrides ReadOnly Property CanUseSlider As Boolean
      Get
        If Not _blnCanUseSlider Then
          Return False
        Else
          If SharedLayersTool.CanShareGeometry(Me) AndAlso Not Me.Legend Is Nothing AndAlso LegendFieldIndex <> -1 Then
            Return True
          End If
          Return False
        End If
      End Get
    End Property
    ''' <summary>
    ''' Dissolving merges polygons, so it is refused whenever features must remain individually
    ''' addressable: an XML attribute table is needed (checked with full = False, so zoom-to-object
    ''' and clustering count too), joins exist, or maptips are shown. Non-polygon layers never
    ''' dissolve.
    ''' </summary>
    Public ReadOnly Property CanDissolve() As Boolean
      Get
        If NeedXmlTable(False) Then Return False
        If AvailableTableJoins.Count > 0 Then Return False
        Dim objFeatureLayer As IFeatureLayer = Layer
        If HasMaptips Then Return False 'maptips for aggregated polygons makes no sense.
        If ShapeType <> esriGeometryType.esriGeometryPolygon Then Return False
        Return True
      End Get
    End Property
    ''' <summary>
    ''' The getter recomputes CanDissolve on each read, so a stored True turns into False as soon
    ''' as, for example, identify is switched on.
    ''' </summary>
    Public Property DoDissolve() As Boolean
      Get
        If CanDissolve = False Then Return False
        Return _blnDoDissolve
      End Get
      Set(ByVal value As Boolean)
        _blnDoDissolve = value
      End Set
    End Property
    ''' <summary>
    ''' Clustered layers never hyperlink, because their features are replaced by cluster symbols.
    ''' </summary>
    Public ReadOnly Property CanHyperlink() As Boolean
      Get
        If PointClusterSettings.IsActivated Then Return False
        If HyperlinkFieldIndex <> -1 Then
          Return True
        End If
        Return False
      End Get
    End Property
    ''' <summary>
    ''' Tiling is refused for clustered layers, for geometry read from a database, and for an area
    ''' of interest with zero width or height; otherwise the base rule decides. The setter is
    ''' Friend, so only this assembly changes the stored flag.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> Public Overrides Property CanTile() As Boolean
      Get
        If Not PointClusterSettings Is Nothing AndAlso PointClusterSettings.IsActivated Then Return False
        If DatabaseAccess = DatabaseAccessEnum.DBAccessGeometry Then Return False
        If Not Me.Layer Is Nothing AndAlso (Me.Layer.AreaOfInterest.Width = 0 Or Me.Layer.AreaOfInterest.Height = 0) Then Return False
        Return MyBase.CanTile
      End Get
      Friend Set(ByVal blnTile As Boolean)
        MyBase.CanTile = blnTile
      End Set
    End Property
    <Xml.Serialization.XmlIgnore()> Public Property CanGazetteer() As Boolean
    <Xml.Serialization.XmlIgnore()> Public Property CanGeoSimplify() As Boolean
    <Xml.Serialization.XmlIgnore()> Public Property CanPartLegend() As Boolean
    ''' <summary>
    ''' Reads False while clustering is on, whatever value was stored.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> Public Property CanScaleSymbol() As Boolean
      Get
        If Not PointClusterSettings Is Nothing AndAlso PointClusterSettings.IsActivated Then Return False
        Return _blnCanScaleSymbol
      End Get
      Set(ByVal value As Boolean)
        _blnCanScaleSymbol = value
      End Set
    End Property
    <Xml.Serialization.XmlIgnore()> Public Property CanCharacterToPicture() As CanTypes
    ''' <summary>
    ''' The getter can rewrite the stored value: DBAccessAttributes is downgraded to
    ''' DBAccessMapRendering for slider-shared layers, or when no identify, query, table or zoom
    ''' field uses attributes. The downgrade persists; a later change to those settings does not
    ''' restore DBAccessAttributes unless the setter is called again.
    ''' </summary>
    Public Property DatabaseAccess() As DatabaseAccessEnum
      Get
        If _intDatabaseAccess = DatabaseAccessEnum.DBAccessAttributes Then
          If SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider Then _
            _intDatabaseAccess = DatabaseAccessEnum.DBAccessMapRendering

          If HasIdentify = False And HasQuery = False And HasTable = False And ZoomtoFieldIndex.Count = 0 Then
            _intDatabaseAccess = DatabaseAccessEnum.DBAccessMapRendering
          End If
        End If
        Return _intDatabaseAccess
      End Get
      Set(ByVal value As DatabaseAccessEnum)
        _intDatabaseAccess = value
      End Set
    End Property
    Public Property DatabaseAccessUseLegendRendering() As Boolean
    ''' <summary>
    ''' Returns a new filtered list on every call, holding only activated graphs; adding to it does
    ''' not register a graph, AddDatagraph does.
    ''' </summary>
    Friend ReadOnly Property Datagraphs() As List(Of MVGraph)
      Get
        Return _lstDatagraphs.FindAll(Function(l) l.IsActivated)
      End Get
    End Property
    Public Property DoCharacterToPicture() As Boolean
    ''' <summary>
    ''' Counts once and keeps the result in _intFCount; later calls return the cached number without
    ''' querying again, whatever filter they pass. Returns -1 when there is no layer.
    ''' </summary>
    Default Friend Overrides ReadOnly Property FeatureCount(ByVal queryFilter As IQueryFilter) As Integer
      Get
        If _intFCount <> -1 Then Return _intFCount
        If Not Layer Is Nothing Then
          _intFCount = CType(Layer, ITable).RowCount(queryFilter)
          Return _intFCount
        End If
        Return -1
      End Get
    End Property
    ''' <summary>
    ''' Zero until GetSvgCode has created a tiling scheme, which happens only for tiled layers
    ''' without geometry database access.
    ''' </summary>
    Friend ReadOnly Property TileFoldersCount() As Integer
      Get
        If _objTilingScheme IsNot Nothing Then
          Return _objTilingScheme.TileFoldersCount
        Else
          Return 0
        End If
      End Get
    End Property
    Public ReadOnly Property HasIdentify() As Boolean
      Get
        Return _objIdentifySettings.IsActivated
      End Get
    End Property
    Public ReadOnly Property IdentifySettings() As IdentifyTool
      Get
        Return _objIdentifySettings
      End Get
    End Property
    ''' <summary>
    ''' True only when one of the attached graphics layers is of the element-chart type; layers
    ''' without graphics layers answer False without scanning.
    ''' </summary>
    Public ReadOnly Property HasDiagrams() As Boolean
      Get
        If MyBase.HasGraphicsLayer Then
          Return _lstGraphicLayers.Exists(Function(l) l.LayerType = LayerTypeEnum.LayerTypeElementChart)
        Else
          Return False
        End If
      End Get
    End Property
    Public Property ChartsScaleFactor() As Integer
    ''' <summary>
    ''' when features become too small, onmouseover chart is shown
    ''' </summary>
    Public Property UseMaptipForCharts() As Boolean
    Public ReadOnly Property HasMaptips() As Boolean
      Get
        If Layer Is Nothing Then Return False
        Return Layer.ShowTips
      End Get
    End Property
    Public Property HasQuery() As Boolean
    Public Property HasTable() As Boolean
    ''' <summary>
    ''' Relates apply only when a relate is registered under the name in TableRelate and identify
    ''' does not display charts.
    ''' </summary>
    Public ReadOnly Property UseTableRelates() As Boolean
      Get
        If GetRelate Is Nothing Then Return False
        If IdentifySettings.IdentifyType = IdentifyTypeEnum.IdentifyAsChart Then Return False
        If String.IsNullOrEmpty(TableRelate) Then Return False
        Return True
      End Get
    End Property
    ''' <summary>
    ''' True when no OID column was chosen (-1) or when the chosen column is the feature class's own
    ''' OID field, so record IDs then equal feature OIDs.
    ''' </summary>
    Public ReadOnly Property OidIsFeatureIndex() As Boolean
      Get
        If OidFieldIndex = -1 Then Return True
        Dim ifc As IFeatureClass = CType(Layer, IFeatureLayer).FeatureClass()
        If ifc.HasOID Then
          Dim objFields As IFields = ifc.Fields
          If OidFieldIndex = objFields.FindField(ifc.OIDFieldName) Then Return True
        End If
        Return False
      End Get
    End Property
    Friend ReadOnly Property IsPartOfDatagraph() As Boolean
      Get
        Return Datagraphs.Count > 0
      End Get
    End Property
    ''' <summary>
    ''' The setter's argument name aside, this stores whether symbols scale; the getter hides it
    ''' while CanScaleSymbol is False, for example during clustering.
    ''' </summary>
    Public Property DoScaleSymbol() As Boolean
      Get
        If CanScaleSymbol Then Return _blnDoScaleSymbol
        Return False
      End Get
      Set(ByVal blnDoClip As Boolean)
        _blnDoScaleSymbol = blnDoClip
      End Set
    End Property
    Public ReadOnly Property DoZoomToObject() As Boolean
      Get
        If ZoomtoFieldIndex.Count > 0 Then Return True
        Return False
      End Get
    End Property
    Public Property GeoSimplificationValue() As Double
    Public Property GeoSimplificationMode() As GeoSimplificationEnum
    Public Property UseArcMapAttributeHyperlink() As Boolean
    Friend Property HyperlinkFieldIndex() As Integer
    Friend Property XmlTable() As XMLExport
      Get
        Return _objXmlTable
      End Get
      Set(ByVal objXmlTable As XMLExport)
        _objXmlTable = objXmlTable
      End Set
    End Property
    Friend ReadOnly Property NeedXmlTable(ByVal full As Boolean) As Boolean
      Get
        'during generation process zoomToObject or cluster geometries will be stored in a separate xml table.
        'at the moment this tables will only be used for identify information.
        Dim blnSaveAttributes As Boolean = False
        ' Any of these features reads per-feature attributes on the client, so the table is needed
        ' even for the "full" check.
        If HasIdentify Or HasTable Or HasQuery Or IsPartOfDatagraph Or
             UseGazetteer Or UseParcelSearch Or SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider Then Return True

        ' Combobox-shared owners need the table too; with full = False, zoom-to-object and
        ' clustering also count. CanDissolve and GetFeatureCursor use full = False.
        blnSaveAttributes = ShareGeometryWithOtherLayers()
        If full = False Then
          If DoZoomToObject Or PointClusterSettings.IsActivated Then blnSaveAttributes = True
        End If

        Return blnSaveAttributes
      End Get
    End Property
    ''' <summary>
    ''' Tiled layers record tile numbers per row when the client must locate features by attributes:
    ''' query, zoom-to-object or parcel search on any layer, and identify or gazetteer on polyline
    ''' layers. For example, a tiled polyline layer with identify returns True, the same layer
    ''' untiled returns False.
    ''' </summary>
    Friend ReadOnly Property NeedsTilesInXMLTable() As Boolean
      Get
        If DoTile Then
          If HasQuery Or DoZoomToObject Or UseParcelSearch Then Return True
          If ShapeType = esriGeometryType.esriGeometryPolyline And _
            (HasIdentify Or UseGazetteer) Then Return True
        End If
        Return False
      End Get
    End Property
    ''' <summary>
    ''' Column of the record identifier; -1 means the feature OID or a running counter is used (see
    ''' GetSVGFromFeatures).
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public Property OidFieldIndex() As Integer
    Public ReadOnly Property PointClusterSettings() As PointClusterTool
      Get
        Return _objPointClusterSettings
      End Get
    End Property
    Friend Property RasterField() As MVFieldInfo
    Public ReadOnly Property ShapeType() As esriGeometryType
      Get
        Return CType(Layer, ESRI.ArcGIS.Carto.IFeatureLayer2).ShapeType
      End Get
    End Property
    ''' <summary>
    ''' Returns the live array, so callers such as InitializeDisplayField write into it directly.
    ''' Reading it while slot 1 is -1 copies slot 0 into slot 1 permanently; if slot 0 is still -1
    ''' at that moment, slot 1 stays -1 until a later read.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public ReadOnly Property DisplayFieldIndex() As Integer()
      Get
        If _intDisplayFieldIndex(1) = -1 Then _intDisplayFieldIndex(1) = _intDisplayFieldIndex(0)
        Return _intDisplayFieldIndex
      End Get
    End Property
    ''' <summary>
    ''' -1 means "not set", and the getter then returns LegendFieldIndex; any other stored value is
    ''' returned as is.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public Property SliderFromFieldIndex() As Integer
      Get
        If _intSliderFromFieldIndex = -1 Then
          Return LegendFieldIndex
        Else
          Return _intSliderFromFieldIndex
        End If
      End Get
      Set(ByVal dat As Integer)
        _intSliderFromFieldIndex = dat
      End Set
    End Property
    ''' <summary>
    ''' When unset and the field list is not empty, the getter returns the ID of the last catalogued
    ''' field; for fields with IDs 0, 2 and 5 that is 5. An empty list returns the stored -1.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public Property SliderToFieldIndex() As Integer
      Get
        If _intSliderToFieldIndex = -1 And Fields.Count > 0 Then
          Return Fields.ElementAt(Fields.Count - 1).ID
        Else
          Return _intSliderToFieldIndex
        End If
      End Get
      Set(ByVal dat As Integer)
        _intSliderToFieldIndex = dat
      End Set
    End Property
    Friend Property DatagraphSortFieldIndex() As Integer
    Friend ReadOnly Property Subtypes() As ISubtypes
      Get
        Return _objSubTypes
      End Get
    End Property
    Friend Property SymbolStyle() As SymbolStyles
    Public Property TableRelate() As String
    ''' <summary>
    ''' Nothing when no relates are registered; otherwise a read-only snapshot of the relate names
    ''' taken at call time.
    ''' </summary>
    Public ReadOnly Property TableRelateNames() As ReadOnlyCollection(Of String)
      Get
        If TableRelates Is Nothing Then Return Nothing
        Return New ReadOnlyCollection(Of String)(TableRelates.Keys.ToList)
      End Get
    End Property
    Friend Property TableRelates() As Dictionary(Of String, MVRelationship)
    ''' <summary>
    ''' Looks up the relate named by TableRelate; an empty dictionary or an unknown name gives
    ''' Nothing, which also makes UseTableRelates False.
    ''' </summary>
    Friend ReadOnly Property GetRelate() As MVRelationship
      Get
        If TableRelates Is Nothing Then Return Nothing
        If TableRelates.Count > 0 And TableRelates.ContainsKey(TableRelate) Then
          Return TableRelates(TableRelate)
        End If
        Return Nothing
      End Get
    End Property
    Public Property LegendFieldIndex() As Integer
    Friend Property UseGazetteer() As Boolean
    Friend Property UseParcelSearch() As Boolean
    Public Property UseScaleRangeAsReferenceScale() As Boolean
    <Xml.Serialization.XmlIgnore()> _
    Public Property ZoomtoFieldIndex() As List(Of Integer)
    Public Property ZoomToType() As ZoomToTypeEnum
    ''' <summary>
    ''' Clears the symbol, the clause and the excluded-OID set together and also removes the symbol
    ''' from the legend, so DefineSpatialFilter and the legend lookups no longer treat any feature
    ''' as excluded.
    ''' </summary>
    Friend Sub ResetExclusionSettings()
      _objExclusionSymbol = Nothing
      Legend.ExclusionSymbol = Nothing
      _lstExclusionFieldIds = New Dictionary(Of Integer, Integer)
      _strExclusionClause = String.Empty
    End Sub
    Friend Sub ResetSharedLayerID()
      _strSharedLayerID = String.Empty
    End Sub
    ''' <summary>
    ''' True only for a combobox or group-combobox layer that owns the shared geometry, meaning its
    ''' shared layer ID equals its own ID; such a layer writes geometry that other layers reuse. A
    ''' layer pointing at another owner gets False here and True from HasNoOwnGeometry.
    ''' </summary>
    Friend Function ShareGeometryWithOtherLayers() As Boolean
      'also this layers have to add a geometry to tiles
      If (SharedGeometryType = SharedGeometryEnum.SharedGeomAsCombobox Or _
        SharedGeometryType = SharedGeometryEnum.SharedGeomGroupCombobox) AndAlso (Not String.IsNullOrEmpty(_strSharedLayerID) And _strSharedLayerID = ID) Then Return True
      Return False
    End Function
    Friend Sub AddDatagraph(ByVal datagraph As MVGraph)
      _lstDatagraphs.Add(datagraph)
    End Sub
    ''' <summary>
    ''' A combination field has no column of its own, so it gets an ID past the layer's real field
    ''' indices, which run from 0 to FieldCount - 1; with 8 layer fields the ID is 9. Without a
    ''' combination value string nothing is added and -1 is returned.
    ''' </summary>
    Friend Function AddCombinationField(ByVal fieldInfo As MVFieldInfo) As Integer
      Dim intFieldId As Integer = -1

      If Not String.IsNullOrEmpty(fieldInfo.CombinationValueString) Then
        intFieldId = CType(Layer, ILayerFields).FieldCount + 1
        fieldInfo.ID = intFieldId
        _lstFields.Add(fieldInfo)
      End If

      Return intFieldId
    End Function
    ''' <summary>
    ''' Positions are gathered first and removed from the highest down, so earlier removals do not
    ''' shift later positions; for combination fields at positions 1 and 3, position 3 is removed
    ''' before 1.
    ''' </summary>
    Friend Sub ResetCombinationFields()
      Dim lstCombiIndex As New List(Of Integer)
      Dim counter As Integer = 0
      For Each fieldInfo As MVFieldInfo In _lstFields
        If Not String.IsNullOrEmpty(fieldInfo.CombinationValueString) Then
          lstCombiIndex.Add(counter)
        End If
        counter += 1
      Next
      For i As Integer = lstCombiIndex.Count - 1 To 0 Step -1
        _lstFields.RemoveAt(lstCombiIndex(i))
      Next
    End Sub
    ''' <summary>
    ''' True when the layer is drawn from an XY event source; GetFeatureCursor skips its datagraph
    ''' sort for such layers. Non-feature layers give False.
    ''' </summary>
    Public Function IsXYEventSource() As Boolean

      Dim ilayer As IFeatureLayer = TryCast(Layer, IFeatureLayer)
      If Not ilayer Is Nothing Then
        Return TypeOf (ilayer.FeatureClass) Is IXYEventSource
      Else
        Return False
      End If
    End Function
    ''' <summary>
    ''' Computed once and cached. Each IRelQueryTable level is one join; the walk goes from the
    ''' display table through SourceTable until a plain table is reached, so the outermost join
    ''' comes first. A display table with two joins yields two entries, an unjoined one an empty
    ''' list.
    ''' </summary>
    Public Function AvailableTableJoins() As List(Of TableRelationship)
      If Not _lstTableJoins Is Nothing Then Return _lstTableJoins
      _lstTableJoins = New List(Of TableRelationship)
      Dim itable As ITable = CType(Layer, IDisplayTable).DisplayTable
      If Not TypeOf (itable) Is IRelQueryTable Then Return _lstTableJoins
      Dim relQueryTable As IRelQueryTable = Nothing
      While TypeOf (itable) Is IRelQueryTable
        relQueryTable = CType(itable, IRelQueryTable)
        itable = relQueryTable.SourceTable
        Dim objTableRelationship As New TableRelationship(relQueryTable)
        _lstTableJoins.Add(objTableRelationship)
      End While
      Return _lstTableJoins
    End Function
    ''' <summary>
    ''' An empty or missing name, or a layer without joins, gives Nothing; otherwise the first join
    ''' whose Name matches exactly.
    ''' </summary>
    Friend Function GetTableJoin(ByVal relationshipName As String) As TableRelationship
      If AvailableTableJoins.Count = 0 Or String.IsNullOrEmpty(relationshipName) Then Return Nothing
      Return AvailableTableJoins.Find(Function(l) l.Name = relationshipName)
    End Function
    ''' <summary>
    ''' define if objects are already sorted.
    ''' </summary>
    Friend Function GetFeatureCursor(ByVal objSpatialFilter As ISpatialFilter) As IFeatureCursor
      ' Delegates without forced sorting; sorting then happens only for the datagraph or
      ' left-outer-join cases of the two-argument overload.
      Return GetFeatureCursor(objSpatialFilter, False)
    End Function
    ''' <summary>
    ''' Chooses one of three cursors. A table sorted by the datagraph sort field, when that field is
    ''' set, attributes go to the XML table, there is no database access and the source is not an XY
    ''' event layer. A table sorted by OID, for left outer joins or when blnSort is True. Otherwise
    ''' a plain display-feature search. Both sorted branches select the whole display table and let
    ''' the filter restrict the sort.
    ''' </summary>
    Friend Function GetFeatureCursor(ByVal objSpatialFilter As ISpatialFilter, ByVal blnSort As Boolean) As IFeatureCursor

      Dim objFeatureLayer As IFeatureLayer = Layer
      If Not (DatagraphSortFieldIndex = -1) And NeedXmlTable(False) And DatabaseAccess = DatabaseAccessEnum.DBAccessNone Then

        Dim objDisplayTable As IDisplayTable = Layer
        Dim objField As IField = AOHelpers.GetField(Layer, DatagraphSortFieldIndex)
        ' A field index with no matching field yields Nothing and skips this branch, falling
        ' through to the OID or plain cursor.
        If Not objField Is Nothing And Not TypeOf (objFeatureLayer.FeatureClass) Is IXYEventSource Then
          ' Only sort if Sort Field has been defined.
          Dim pObjects As ISelectionSet = objDisplayTable.SelectDisplayTable(Nothing, esriSelectionType.esriSelectionTypeHybrid, esriSelectionOption.esriSelectionOptionNormal, Nothing)
          If Not pObjects Is Nothing Then
            Dim objSort As ITableSort = New esri.ArcGIS.Geodatabase.TableSort
            objSort.Fields = objField.Name
            objSort.Ascending(objField.Name) = _blnSortAscending
            objSort.CaseSensitive(objField.Name) = True
            objSort.QueryFilter = objSpatialFilter
            objSort.SelectionSet = pObjects
            objSort.Sort(Nothing)

            ' TableSort returns an ICursor; the cast relies on the sorted rows of a feature
            ' layer's display table being features.
            Return CType(objSort.Rows, IFeatureCursor)
          End If
        End If
      End If

      Dim objGeoFL As IGeoFeatureLayer = Layer
      Dim objRelLayer As IDisplayRelationshipClass = objFeatureLayer
      ' A left outer join can return rows without features in unstable order; sorting by OID gives
      ' them a fixed order.
      If (Not objRelLayer.RelationshipClass Is Nothing AndAlso _
          objRelLayer.JoinType = esriJoinType.esriLeftOuterJoin) Or blnSort Then
        Dim objFClass As IFeatureClass = objGeoFL.DisplayFeatureClass
        Dim pTableSelection As ISelectionSet = CType(Layer, IDisplayTable).SelectDisplayTable(Nothing, esriSelectionType.esriSelectionTypeHybrid, esriSelectionOption.esriSelectionOptionNormal, Nothing)
        If Not pTableSelection Is Nothing Then
          Dim objSort As ITableSort = New esri.ArcGIS.Geodatabase.TableSort
          objSort.Fields = objFClass.OIDFieldName
          objSort.Ascending(objFClass.OIDFieldName) = _blnSortAscending
          objSort.CaseSensitive(objFClass.OIDFieldName) = True
          objSort.QueryFilter = objSpatialFilter
          objSort.SelectionSet = pTableSelection
          objSort.Sort(Nothing)

          Return CType(objSort.Rows, IFeatureCursor)
        End If
      End If
      ' Recycling is requested, so the feature object is reused between NextFeature calls;
      ' GetSVGFromFeatures therefore works on ShapeCopy rather than the shape itself.
      Return objGeoFL.SearchDisplayFeatures(objSpatialFilter, True)
    End Function
    ''' <summary>
    ''' Lookup by ID, which is the layer field index or, for combination fields, the synthetic ID
    ''' from AddCombinationField; Nothing when absent.
    ''' </summary>
    Public Function GetField(ByVal fieldID As Integer) As MVFieldInfo
      Return _lstFields.Find(Function(l) l.ID = fieldID)
    End Function
    ''' <summary>
    ''' Case-insensitive: the field name is tried first, then the alias, so "POP" finds a field
    ''' named "pop" before any field whose alias is "POP".
    ''' </summary>
    Public Function GetField(ByVal fieldName As String) As MVFieldInfo
      Dim objFieldInfo As MVFieldInfo = _lstFields.Find(Function(l) l.Name.ToLower = fieldName.ToLower)
      If objFieldInfo Is Nothing Then
        Return _lstFields.Find(Function(l) l.AliasName.ToLower = fieldName.ToLower)
      Else
        Return objFieldInfo
      End If
    End Function
    Public Function Fields() As ReadOnlyCollection(Of MVFieldInfo)
      Return New ReadOnlyCollection(Of MVFieldInfo)(_lstFields)
    End Function
    Public Function Fields(ByVal intValueType As FieldValueTypeEnum) As ReadOnlyCollection(Of MVFieldInfo)
      Return New ReadOnlyCollection(Of MVFieldInfo)(_lstFields.FindAll(Function(l) l.ValueType = intValueType))
    End Function
    ' Fields whose unique values can form classes (auto combobox): text and whole numbers.
    Public Function GetClassFields() As List(Of MVFieldInfo)
      Return _lstFields.FindAll(Function(l) l.ValueType = FieldValueTypeEnum.ValueTypeString Or l.ValueType = FieldValueTypeEnum.ValueTypeInteger Or l.ValueType = FieldValueTypeEnum.ValueTypeLong)
    End Function
    ''' <summary>
    ''' Base elements come first. When the base returned any element, the feature SVG is nested
    ''' inside the first one; otherwise the feature elements become the list itself. The cursor is
    ''' released afterwards because it is a COM object.
    ''' </summary>
    Friend Overrides Function GetGeometriesAsSvg(ByVal mvProject As MVProject) As List(Of XElement)
      'drawing
      Dim lstSVGElements As List(Of XElement) = MyBase.GetGeometriesAsSvg(mvProject)

      Dim objFeatureLayer As IFeatureLayer = Layer
      Dim objSpatialFilter As ISpatialFilter = DefineSpatialFilter(mvProject, objFeatureLayer)
      mvProject.DrawLayer(objFeatureLayer)
      ' The filter can be Nothing when no clipping and no hidden exclusion apply; the cursor then
      ' returns all display features.
      Dim objFeatureCursor As IFeatureCursor = GetFeatureCursor(objSpatialFilter)

      If Not objFeatureCursor Is Nothing Then
        If lstSVGElements.Count > 0 Then
          lstSVGElements(0).Add(GetSVGFromFeatures(mvProject, objFeatureCursor))
        Else
          lstSVGElements.AddRange(GetSVGFromFeatures(mvProject, objFeatureCursor))
        End If
      End If
      If System.Runtime.InteropServices.Marshal.IsComObject(objFeatureCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objFeatureCursor)
      Return lstSVGElements
    End Function
    ''' <summary>
    ''' Returns the live list filled by the last GetSVGFromFeatures run; that run clears it at its
    ''' start, so callers see only the charts of the latest export.
    ''' </summary>
    Friend Function GetSvgCodeForCharts() As List(Of ArrayList)
      Return _lstGraphicElements
    End Function
    ''' <summary>
    ''' Shared-geometry layers first resolve their owner; a layer whose geometry is drawn by another
    ''' layer returns an empty list and writes nothing.
    ''' </summary>
    Public Overrides Function GetSvgCode(ByVal mvProject As MVProject) As List(Of XElement)

      If Not SharedGeometryType = SharedGeometryEnum.SharedGeomNothing Then
        If mvProject.SharedLayers.IsActivated Then
          InitializeSharedLayerID(mvProject)
          If HasNoOwnGeometry() Then Return New List(Of XElement)
        End If
      End If
      ' Dissolving runs before the base element list is built, because on success it replaces the
      ' layer through ChangeLayer.
      If DoDissolve Then DissolveLayer()
      Dim lstLayerEle As List(Of XElement) = MyBase.GetSvgCode(mvProject)
      DoWorkingText(Name + ": exporting geometries", False)
      ' The element at index 1 of the base list is the drawing group that receives the attributes
      ' and geometries below.
      Dim objDrawLayerEle As XElement = lstLayerEle(1)
      If mvProject.HasChartShadow Then objDrawLayerEle.Add(New XAttribute("filter", "url(#barFilter)"))
      ' GetScalingSymbolAttributes returns an empty string when symbol scaling is off, so the
      ' attribute is always present, possibly empty.
      objDrawLayerEle.Add(New XAttribute(ProjectFactory.ProjectNamespace + "scaleEle", GetScalingSymbolAttributes()))

      ' Points, multipoints and polygons are coloured through fill, polylines through stroke; any
      ' other shape type gets an empty styleprop.
      Select Case ShapeType
        Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, _
          ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryMultipoint, _
          ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon
          objDrawLayerEle.Add(New XAttribute(ProjectFactory.ProjectNamespace + "styleprop", "fill"))
        Case ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline
          objDrawLayerEle.Add(New XAttribute(ProjectFactory.ProjectNamespace + "styleprop", "stroke"))
        Case Else
          objDrawLayerEle.Add(New XAttribute(ProjectFactory.ProjectNamespace + "styleprop", String.Empty))
      End Select

      If HasIdentify Or PointClusterSettings.IsActivated Then AddIdentifyAttributes(objDrawLayerEle)
      If HasMaptips Or IsPartOfDatagraph Or PointClusterSettings.IsActivated Then AddMouseOverOutAttributes(objDrawLayerEle)
      If DatabaseAccess <> DatabaseAccessEnum.DBAccessGeometry Then
        ' Any tiling scheme from an earlier run is dropped, so tiled layers get a new one and
        ' untiled layers have none.
        _objTilingScheme = Nothing
        If DoTile = True Then
          _objTilingScheme = New VectorTilingScheme(mvProject, Me)
        Else
          ' Clustered layers add no feature geometry here; their points are not drawn as
          ' individual SVG shapes.
          If PointClusterSettings.IsActivated = False Then objDrawLayerEle.Add(GetGeometriesAsSvg(mvProject))
        End If
      End If

      If HasIdentify Or PointClusterSettings.IsActivated Then
        'clustering: a:href in svg
        Dim objA As XElement = <a xmlns="http://www.w3.org/2000/svg" focusHighlight="none"><%= objDrawLayerEle %></a>
        ' Wrapping moves the drawing group out of the list: the anchor is appended at the end, so
        ' it no longer sits at index 1.
        lstLayerEle.Remove(objDrawLayerEle)
        lstLayerEle.Add(objA)
      End If
      Return lstLayerEle
    End Function
    ''' <summary>
    ''' Reads every row of the display table instead of using DataStatistics. Null values are
    ''' skipped, domain codes become descriptions and subtype codes become names (both then treated
    ''' as strings), and doubles are formatted with the field's number format when one exists. A
    ''' single hyperlink-like string aborts with an empty list, since link fields are not used for
    ''' classes.
    ''' </summary>
    Private Function GetUniqueValues_WithoutDataStatistics(ByVal intFieldIndex As Integer, ByRef fieldType As esriFieldType) As List(Of String)
      Dim objReturnList As List(Of String)

      If intFieldIndex = -1 Then Return New List(Of String)
      Dim objField As IField = AOHelpers.GetField(Layer, intFieldIndex)
      If objField Is Nothing Then Return New List(Of String)

      fieldType = objField.Type

      Dim objCursor As ICursor = CType(Layer, IDisplayTable).SearchDisplayTable(Nothing, True)
      Dim objRow As IRow = Nothing
      Dim strValue As String
      Dim dblValue As Double

      Dim objDict As New HashSet(Of String)
      If Not objCursor Is Nothing Then
        objRow = objCursor.NextRow()
        While Not objRow Is Nothing
          ' GetDomainValue runs before the type switch, and fieldType flips to string once a
          ' domain is present, so the ByRef fieldType tells the caller how the values were
          ' formatted.
          Dim objFieldValue As Object = AOHelpers.GetDomainValue(objField, objRow.Value(intFieldIndex))
          If Not IsDBNull(objFieldValue) Then
            If Not objField.Domain Is Nothing Then fieldType = esriFieldType.esriFieldTypeString
            If _intSubtypeFieldID <> -1 AndAlso _intSubtypeFieldID = intFieldIndex Then
              objFieldValue = _objSubTypes.SubtypeName(objFieldValue)
              fieldType = esriFieldType.esriFieldTypeString
            End If
            Select Case fieldType
              Case esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeSingle
                dblValue = ConvertHelpers.StringToDouble(objFieldValue.ToString)
                Dim strView As String = MVFieldInfo.GetFormatString(AOHelpers.GetFieldInfo(Layer, intFieldIndex))
                If Not String.IsNullOrEmpty(strView) Then
                  objDict.Add(dblValue.ToXmlString(strView))
                Else
                  objDict.Add(dblValue.ToXmlString(False))
                End If
              Case esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeSmallInteger
                objDict.Add(objFieldValue.ToString)
              Case esriFieldType.esriFieldTypeString
                Dim objValue As String = objFieldValue.ToString.Trim
                objValue = StringHelpers.RemoveDoubleBlanks(objValue)
                ' One link value is enough to discard the field; the cursor is released before
                ' leaving because the normal release at the end is skipped.
                If MVFieldInfo.IsHyperlinkField(objValue) = True Then
                  If System.Runtime.InteropServices.Marshal.IsComObject(objCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objCursor)
                  Return New List(Of String)
                End If
                objDict.Add(objValue)
              Case esriFieldType.esriFieldTypeDate
                Dim objValue As String = StringHelpers.DateToString(objFieldValue)
                objDict.Add(objValue)
              Case Else
                objDict.Add(objFieldValue.ToString)
            End Select
          End If
          objRow = objCursor.NextRow()
        End While
      End If
      If System.Runtime.InteropServices.Marshal.IsComObject(objCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objCursor)

      objCursor = Nothing
      ' The values are de-duplicated and then sorted with CompareValues, so numeric strings sort
      ' by value, for example "9" before "10".
      Dim lstValues As List(Of String) = objDict.Distinct.ToList
      lstValues.Sort(AddressOf CompareValues)
      Return lstValues
    End Function
    ''' <summary>
    ''' Returns the distinct values of a field as display strings, sorted by CompareValues. Index -1
    ''' or an unknown field returns an empty list without touching fieldType. On ArcGIS 10.1 the
    ''' row-by-row reader is used; elsewhere DataStatistics supplies the unique values, and doubles
    ''' are formatted without the field's format string.
    ''' </summary>
    Public Function GetUniqueValues(ByVal intFieldIndex As Integer, ByRef fieldType As esriFieldType) As List(Of String)
      Dim objReturnList As List(Of String)

      If intFieldIndex = -1 Then Return New List(Of String)

      ' Check whether version of AO is equal 10.1
      ' In version 10.1 the is a bug when using the DataStatistics
      Dim arcVersion = AOHelpers.GetArcGISVersion()
      If arcVersion.Major = 10 And arcVersion.Minor = 1 Then
        objReturnList = GetUniqueValues_WithoutDataStatistics(intFieldIndex, fieldType)
      Else
        Dim objField As IField = AOHelpers.GetField(Layer, intFieldIndex)
        If objField Is Nothing Then Return New List(Of String)

        fieldType = objField.Type

        Dim objFieldInfo As IFieldInfo = AOHelpers.GetFieldInfo(Layer, intFieldIndex)
        Dim strFieldFormat As String = MVFieldInfo.GetFormatString(objFieldInfo)
        Dim dblFieldPrecision As Double = 0.0

        Dim intUniqueValueCount As Integer = 0
        Dim objCursor As ICursor = CType(Layer, IDisplayTable).SearchDisplayTable(Nothing, True)
        Dim objValues As System.Collections.IEnumerator = Nothing
        If Not objCursor Is Nothing Then
          Dim objDataStatistics As New DataStatisticsClass

          With objDataStatistics
            .Field = objField.Name
            .Cursor = objCursor
            objValues = .UniqueValues
            intUniqueValueCount = .UniqueValueCount
          End With
        End If

        Dim lstValues As New List(Of String)
        If Not objValues Is Nothing Then
          objValues.Reset()
          Dim strValue As String = String.Empty
          Dim vValue As Object
          ' The enumerator is advanced exactly UniqueValueCount times, reading Current after each
          ' MoveNext.
          For intIndex As Integer = 0 To intUniqueValueCount - 1
            objValues.MoveNext()
            vValue = AOHelpers.GetDomainValue(objField, objValues.Current)
            If Not objField.Domain Is Nothing Then fieldType = esriFieldType.esriFieldTypeString
            If _intSubtypeFieldID <> -1 AndAlso _intSubtypeFieldID = intFieldIndex Then
              vValue = _objSubTypes.SubtypeName(vValue)
              fieldType = esriFieldType.esriFieldTypeString
            End If
            strValue = String.Empty
            Select Case fieldType
              Case esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeSingle
                strValue = ConvertHelpers.StringToDouble(vValue.ToString).ToXmlString(False)
              Case esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeSmallInteger
                strValue = vValue.ToString
              Case esriFieldType.esriFieldTypeString
                strValue = vValue.ToString.Trim
                strValue = StringHelpers.RemoveDoubleBlanks(strValue)
                ' As in the row-by-row reader, one link-like string discards the whole field and
                ' the cursor is released before returning.
                If MVFieldInfo.IsHyperlinkField(strValue) = True Then
                  If System.Runtime.InteropServices.Marshal.IsComObject(objCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objCursor)
                  Return New List(Of String)
                End If
              Case esriFieldType.esriFieldTypeDate
                strValue = StringHelpers.DateToString(vValue)
              Case Else
                strValue = vValue.ToString
            End Select
            ' Empty strings are not added, and Contains keeps a value that formats identically
            ' twice from appearing twice.
            If Not String.IsNullOrEmpty(strValue) AndAlso Not lstValues.Contains(strValue) Then lstValues.Add(strValue)
          Next
        End If

        If System.Runtime.InteropServices.Marshal.IsComObject(objCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objCursor)
        objCursor = Nothing

        lstValues.Sort(AddressOf CompareValues)
        objReturnList = lstValues
      End If

      Return objReturnList
    End Function
    ''' <summary>
    ''' checks exclusion settings 
    ''' </summary>
    Friend Sub MakeExclusionSettings(ByVal objDataExclusion As IDataExclusion)
      ' The clause is always stored, the symbol only when the exclusion class is shown. With a
      ' symbol and a clause, the OIDs of all matching features are collected so they can be drawn
      ' with the exclusion symbol; without a symbol they are filtered out later by
      ' DefineSpatialFilter. A failing query leaves the OID set empty.
      If objDataExclusion.ShowExclusionClass = False Then
        _strExclusionClause = objDataExclusion.ExclusionClause
      Else
        _objExclusionSymbol = objDataExclusion.ExclusionSymbol
        _strExclusionClause = objDataExclusion.ExclusionClause
      End If
      ' Runs even when no symbol was taken, so the legend's exclusion symbol is then cleared, or
      ' keeps one stored earlier in _objExclusionSymbol.
      Legend.ExclusionSymbol = _objExclusionSymbol
      If Not _objExclusionSymbol Is Nothing AndAlso Not String.IsNullOrEmpty(_strExclusionClause) Then
        Dim objQueryFilter As IQueryFilter = New QueryFilterClass
        objQueryFilter.WhereClause = _strExclusionClause
        Dim objFeatureCursor As IFeatureCursor = Nothing
        Try
          objFeatureCursor = CType(Layer, IGeoFeatureLayer).SearchDisplayFeatures(objQueryFilter, True)
        Catch ex As Exception

        End Try
        ' The set is rebuilt from scratch, so OIDs from an earlier clause do not survive.
        _lstExclusionFieldIds = New Dictionary(Of Integer, Integer)
        If Not objFeatureCursor Is Nothing Then
          Dim objFeature As IFeature = Nothing
          objFeature = objFeatureCursor.NextFeature
          While Not objFeature Is Nothing
            If objFeature.HasOID Then _lstExclusionFieldIds.Add(objFeature.OID, objFeature.OID)
            objFeature = Nothing
            objFeature = objFeatureCursor.NextFeature
          End While
          objQueryFilter = Nothing
          If System.Runtime.InteropServices.Marshal.IsComObject(objFeatureCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objFeatureCursor)
        End If
      End If
    End Sub
    ''' <summary>
    ''' A layer drawing no geometry of its own contributes no JavaScript settings at all.
    ''' </summary>
    Friend Overrides Function GetJSSettings() As String
      If HasNoOwnGeometry() Then Return String.Empty
      Return MyBase.GetJSSettings
    End Function
    ''' <summary>
    ''' Each option is appended with a leading comma and the first comma is cut off at the end. For
    ''' example, a combobox-shared, untiled feature layer without database access yields
    ''' "InLegend:false,TurnedOn:false,Visible:false". Layers without their own geometry return an
    ''' empty string.
    ''' </summary>
    Protected Overrides Function GetJSSettingsAsList() As String
      If HasNoOwnGeometry() Then Return String.Empty

      Dim blnDefineClientDatabase As Boolean = False
      Dim fieldTypeAggr As FieldTypeAggr = FieldTypeAggr.FieldTypeAll

      Dim strName As String = Name
      Dim strLegendTableName As String

      Dim sbLayerSettings As New System.Text.StringBuilder

      ' Sharing: geometries as combobox/slider: remove: visible, turnedOn, inLegend, scalefactor
      If SharedGeometryType = SharedGeometryEnum.SharedGeomAsCombobox Or _
            SharedGeometryType = SharedGeometryEnum.SharedGeomGroupCombobox Or _
            SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider Then
        ' Shared combobox and slider layers only provide geometry for other controls, so they are
        ' always hidden and kept out of the legend.
        sbLayerSettings.Append(",InLegend:false")
        sbLayerSettings.Append(",TurnedOn:false")
        sbLayerSettings.Append(",Visible:false")
      Else
        'InLegend
        If IsLayerPartOfLegend = False Then sbLayerSettings.Append(",InLegend:false")
        'TurnedOn
        If Not Legend Is Nothing AndAlso Legend.IsTurnedOn = False Then sbLayerSettings.Append(",TurnedOn:false")
        'Visible
        If IsLayerVisible = False Then sbLayerSettings.Append(",Visible:false")
      End If
      'DatabaseAccess
      If DatabaseAccess <> DatabaseAccessEnum.DBAccessNone Then sbLayerSettings.Append(",XMLAccess:false")
      ' Database layers take precedence; the other types apply only without database geometry or
      ' map rendering: cluster or special layer types when untiled, "TileLayer" when tiled. Tiled
      ' layers with DBAccessAttributes are also reported as tile layers.
      If DatabaseAccess = DatabaseAccessEnum.DBAccessGeometry Or DatabaseAccess = DatabaseAccessEnum.DBAccessMapRendering Then
        sbLayerSettings.Append(",Layertype:""DBLayer""")

      ElseIf DoTile = False Then
        If PointClusterSettings.IsActivated Then
          sbLayerSettings.Append(",Layertype:""ClusterLayer""")
          ' The count classes of DefineClusterSettings: an image class names its symbol (Source),
          ' a circle class its Color and Style.
          sbLayerSettings.Append(",Clusters:[" & String.Join(",", PointClusterSettings.PointClusters.Select(Function(c) String.Format("{{Min:{0},Max:{1},Width:{2},Height:{3},R:{4},Color:""{5}"",Source:""{6}"",Style:""{7}"",ClickEvent:""{8}"",Type:""{9}""}}", c.Min, c.Max, c.Width, c.Height, c.R, c.Color, c.Source, c.Style, c.ClickEvent, c.Type))) & "]")
        ElseIf LayerType <> LayerTypeEnum.LayerTypeFeature Then
          sbLayerSettings.Append(",Layertype:""" & StringHelpers.GetLayerTypeAsText(LayerType) & """")
        End If
      Else
        sbLayerSettings.Append(",Layertype:""TileLayer""")
      End If
      ' Any database access adds the table name and the pointer field from the project's database
      ' settings.
      If Not DatabaseAccess = DatabaseAccessEnum.DBAccessNone Then
        Dim objMVProject As MVProject = ProjectFactory.GetProject()
        sbLayerSettings.Append(",Data:{Table:" & """" & objMVProject.DatabaseSettings.TableName(Me) & """," & _
                               "Pointer:" & """" & objMVProject.DatabaseSettings.DestinationFieldName(Me) & """}")
      End If

      'Text-Graphics-Layer
      If MyBase.HasGraphicsLayer Then
        ' The names "txt0", "txt1", ... match the "txt" suffixes CreateGraphicLayer gives graphics
        ' layers; with two layers the result is TxtIds:"txt0,txt1", the trailing comma cut off by
        ' ToString(0, Length - 1).
        Dim strLayerNames As New System.Text.StringBuilder
        For intIndex As Integer = 0 To GraphicsLayerCount - 1
          strLayerNames.Append(String.Format("txt{0},", intIndex))
        Next
        sbLayerSettings.Append(",TxtIds:" & """" & strLayerNames.ToString(0, strLayerNames.Length - 1) & """")
      End If

      ' Every option starts with a comma, so Substring(1) drops the first one.
      If sbLayerSettings.Length > 0 Then
        Return sbLayerSettings.ToString.Substring(1)
      Else
        Return String.Empty
      End If
    End Function
    ''' <summary>
    ''' Untiled layers and layers without their own geometry save nothing and return False. With
    ''' blnGraphics every graphics layer is saved even after one fails, and the result is False if
    ''' any failed; otherwise the vector tiling scheme created by GetSvgCode saves the tiles.
    ''' </summary>
    Friend Overrides Function SaveTiles(ByVal mvProject As MVProject, ByVal blnGraphics As Boolean) As Boolean
      If DoTile = False Then Return False
      If HasNoOwnGeometry() Then Return False
      If blnGraphics = True Then
        Dim blnSaved As Boolean
        Dim blnSucceed As Boolean = True
        For Each objGraphicsLayer As MVGraphicsLayer In _lstGraphicLayers
          blnSaved = objGraphicsLayer.SaveTiles(mvProject, True)
          If Not blnSaved Then blnSucceed = False
        Next
        Return blnSucceed
      Else
        Return CType(_objTilingScheme, VectorTilingScheme).SaveTiledLayer
      End If
    End Function
    ''' <summary>
    ''' Returns True when a shared layer has nothing of its own to save or when an XML attribute
    ''' table was written, and False when only the layer description was saved.
    ''' </summary>
    Friend Overridable Function SaveAttributes(ByVal mvProject As MVProject) As Boolean

      If Not SharedGeometryType = SharedGeometryEnum.SharedGeomNothing Then
        If mvProject.SharedLayers.IsActivated Then
          InitializeSharedLayerID(mvProject)
          If HasNoOwnGeometry() Then Return True
        End If
      End If

      ' The Excel export depends on the table option and the main template, not on NeedXmlTable,
      ' so it can run for layers that write no XML table.
      If HasTable = True And mvProject.MainTemplate.ExcelExport Then WriteExcelTable()

      If NeedXmlTable(False) Then
        Dim objXmlTable As XMLExport = New XMLExport(mvProject)
        ' Without a table the datagraph decides the row order: the first active graph supplies the
        ' sort field, and GetFeatureCursor then sorts by it.
        If HasTable = False And IsPartOfDatagraph Then DatagraphSortFieldIndex = Datagraphs.Item(0).GetSortFieldIndex(_blnSortAscending)
        ' For tiled layers the table is only opened here and kept in _objXmlTable;
        ' GetSVGFromFeatures writes one row per feature with its tile numbers and closes the
        ' table. Untiled layers are saved in one go.
        If MyBase.DoTile Then
          objXmlTable.Save(Me, Nothing, False)
          _objXmlTable = objXmlTable
          'save selected tiles
        Else
          objXmlTable.Save(Me, Nothing, True)
        End If
        Return True
      End If
      XMLExport.SaveLayerDescription(Me)
      Return False
    End Function
    ''' <summary>
    ''' Uses the TableToExcel geoprocessing tool with the layer's name as input and writes
    ''' "&lt;ID&gt;.xls" into the embedded-files folder. Runs only when the reported ArcGIS version
    ''' passes the major/minor check and there is no database access.
    ''' </summary>
    Friend Sub WriteExcelTable()
      If AOHelpers.GetArcGISVersion().Major >= 10 AndAlso AOHelpers.GetArcGISVersion().Minor >= 2 AndAlso DatabaseAccess = DatabaseAccessEnum.DBAccessNone Then
        ' Create excel table for current layer
        DoWorkingText(Name + ": exporting excel table", False)
        Dim m_pFeatureGeoprocessor As IGeoProcessor = New GeoProcessorClass

        Dim strExcelTablePath As String = System.IO.Path.Combine(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathEmbfiles), ID + ".xls")

        ' An existing file is kept; the table is not exported again.
        If (System.IO.File.Exists(strExcelTablePath) = False) Then
          Try
            m_pFeatureGeoprocessor.AddOutputsToMap = False
            m_pFeatureGeoprocessor.OverwriteOutput = True
            Dim arr As IVariantArray = New VarArrayClass
            arr.Add(Me.Layer.Name)
            arr.Add(strExcelTablePath)
            m_pFeatureGeoprocessor.Execute("TableToExcel_conversion", arr, Nothing)
          Catch ex As Exception
            If Not m_pFeatureGeoprocessor Is Nothing AndAlso _
                m_pFeatureGeoprocessor.MessageCount > 0 Then
              Dim message As String = String.Empty
              If My.Settings.Diagnostic Then
                For i As Integer = 0 To m_pFeatureGeoprocessor.MessageCount - 1
                  message = message + vbCrLf + m_pFeatureGeoprocessor.GetMessage(i)
                Next
                TraceFunctions.TraceInformation("exporting excel file fails: " & message)
              End If
              ' GetMessages(2) returns only error-severity messages, which are shown to the user;
              ' the full message list goes to the trace only in diagnostic mode.
              message = m_pFeatureGeoprocessor.GetMessages(2)
              DoWorkingText("exporting excel file fails: " + message, False)
            Else
              DoWorkingText("exporting excel file fails", False)
            End If
          Finally
            If System.Runtime.InteropServices.Marshal.IsComObject(m_pFeatureGeoprocessor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(m_pFeatureGeoprocessor)
            m_pFeatureGeoprocessor = Nothing
          End Try
        End If
      End If
    End Sub
    ''' <summary>
    ''' The transparency field holds a percentage. The value is clamped to 0..100 and turned into
    ''' opacity 1 - v/100: 25 gives 0.75, 150 is clamped to 100 and gives 0, and a null value counts
    ''' as 0 and gives full opacity. An empty field name leaves the record unchanged.
    ''' </summary>
    Private Sub AddTransparency(ByVal objSVGRecord As MVRecord, ByVal objLayerFields As ILayerFields, ByVal objFeature As IFeature, _
                                ByVal objTransparencyRenderer As ITransparencyRenderer)
      Dim strField As String = objTransparencyRenderer.TransparencyField
      If Not String.IsNullOrEmpty(strField) Then
        Dim intIndex As Integer = objLayerFields.FindField(strField)
        objSVGRecord.UseTransparency = True
        Dim dblValue As Double
        If Not IsDBNull(objFeature.Value(intIndex)) Then dblValue = CDbl(objFeature.Value(intIndex))
        dblValue = Math.Min(dblValue, 100)
        dblValue = Math.Max(dblValue, 0)
        objSVGRecord.Opacity = 1 - (dblValue / 100)
      End If
    End Sub
    ''' <summary>
    ''' Turns the cursor's features into MVRecords. Empty or clipped-away geometries, invalid
    ''' simplified records and zero proportional values are skipped, and records get legend entry,
    ''' maptip, hyperlink and chart data. Tiled layers write records into tiles (and rows into an
    ''' open XML table); untiled ones return SVG elements. Chart records go to _lstGraphicElements.
    ''' </summary>
    Private Function GetSVGFromFeatures(ByVal objProject As MVProject, ByVal objFeatureCursor As IFeatureCursor) As List(Of XElement)
      Dim lstSvgCode As New List(Of XElement)
      Dim objGeoFL As IFeatureLayer = Layer
      Dim objLayerFields As ILayerFields = Layer
      Dim objFeatureRenderer As IFeatureRenderer = GetFeatureRenderer()

      'HyperlinkBase
      Dim strHyperlinkBase As String = objProject.HyperlinkBase

      'creates for each file once a file-system link
      Dim lstHyperlinkCopies As New Dictionary(Of String, String)
      ' Per-layer link folder "<links>/<ID>"; GetHyperlinkText creates it only when a local file
      ' is actually copied.
      Dim strLayerLinkFolder As String = IO.Path.Combine(ExportFactory.GetProjectPath(ExportPathEnum.ExportPathLinks), ID)

      ' The total is only used for the progress percentage; it is cached after the first call, so
      ' it does not shrink when features are skipped.
      Dim intFeatureCount As Integer = Me.FeatureCount(Nothing)

      'record
      DoProgressStep(String.Concat(Name, ": exporting geometries"), 0)
      ' Starts at -1 and is incremented only for kept features, so the first exported feature gets
      ' 0.
      Dim intCount As Integer = -1
      Dim strRecordID As String = intCount.ToString
      Dim objFeature As IFeature = objFeatureCursor.NextFeature
      Dim lstLegEntries As List(Of MVLegendEntry) = Nothing

      ' Chart entries from a previous export are discarded before the new run adds its own.
      _lstGraphicElements.Clear()

      While Not objFeature Is Nothing
        ' ShapeCopy is needed because the recycling cursor reuses the feature object and because
        ' the geometry is projected and clipped in place below.
        Dim objGeometry As IGeometry = objFeature.ShapeCopy

        If objGeometry Is Nothing OrElse objGeometry.IsEmpty Then
          objFeature = objFeatureCursor.NextFeature
          Continue While
        End If
        objGeometry.Project(objProject.SpatialReference)
        ' Clipping can empty a geometry, which is why IsEmpty is checked a second time below.
        If NeedsClipping And Not objGeometry.IsEmpty Then
          Dim clipGeometry = objProject.ArcGisHook.FocusMap.ClipGeometry
          If clipGeometry IsNot Nothing Then
            CorrectGeometry(objGeometry, clipGeometry)
          End If
        End If
        'Nothing or empty geometries are ignored
        If objGeometry.IsEmpty Then
          objFeature = objFeatureCursor.NextFeature
          Continue While
        End If

        intCount += 1
        ' With database access the record ID comes from the configured source field so the client
        ' can join to the database. Otherwise the chosen OID column is used, or the feature OID
        ' when none was chosen, and as a last resort the running counter.
        If DatabaseAccess <> DatabaseAccessEnum.DBAccessNone Then
          Dim key As Integer = ProjectFactory.GetProject.DatabaseSettings.SourceFieldIndex(Me)
          If key <> -1 Then strRecordID = CType(objFeature.Value(key), Object).ToString
        Else
          If Me.OidFieldIndex = -1 And objFeature.HasOID = True Then
            strRecordID = objFeature.OID.ToString
          ElseIf Me.OidFieldIndex <> -1 Then
            strRecordID = CType(objFeature.Value(Me.OidFieldIndex), Object).ToString
          Else
            strRecordID = intCount.ToString
          End If
        End If
        ' Percentage of the cached total: with 200 features, counter value 50 reports 25.
        DoProgressStep(String.Concat(Name, ": exporting geometries"), CInt(intCount * 100 / intFeatureCount))
        ' Record IDs are the layer ID, "rec" and the key: layer "L3" and OID 17 give "L3rec17".
        Dim strRecID As String = String.Format("{0}rec{1}", Me.ID, strRecordID)
        Dim objSvgRecord = New MVRecord(strRecID, objGeometry)

        objSvgRecord.WindowToMapSizeRatio = objProject.GetWindowToMapSizeRatio
        objSvgRecord.ReferenceScaleRatio = Me.ReferenceScaleRatio
        objSvgRecord.HasTable = Me.HasTable

        ' Simplification runs before the validity check, so a shape simplified away is dropped
        ' here.
        If Not GeoSimplificationMode = GeoSimplificationEnum.GeoSimplificationNone Then _
              objSvgRecord.SimplifyGeometry(GeoSimplificationMode, GeoSimplificationValue)

        If objSvgRecord.GeometryIsValid = False Then
          objFeature = objFeatureCursor.NextFeature
          Continue While
        End If
        '--------transparent
        If TypeOf (objFeatureRenderer) Is ITransparencyRenderer Then
          AddTransparency(objSvgRecord, objLayerFields, objFeature, objFeatureRenderer)
        End If

        '--------proportional circle symbol
        If TypeOf (objFeatureRenderer) Is IProportionalSymbolRenderer Then
          objSvgRecord.GraphicShapeType = Legend.GraphicShapeType
          objSvgRecord.ProportionalValue = GetProportionalValue(objFeature, objLayerFields, _
                                      objFeatureRenderer, objProject.MapUnits)
          'proportional values can contain the value zero. in svg, no symbol should be visible
          If objSvgRecord.ProportionalValue = 0 Then
            objFeature = objFeatureCursor.NextFeature
            Continue While
          End If
        End If

        '--------chart symbol
        If TypeOf (objFeatureRenderer) Is IChartRenderer Then
          'chart symbols -> graphics layer
          Dim lstChartValues As New List(Of String)
          Dim lstChartNormalizeValues As New List(Of Double)
          GetChartValues(objFeature, objLayerFields, objFeatureRenderer, _
                              lstChartValues, lstChartNormalizeValues)
          objSvgRecord.UseChartOverposter = CType(objFeatureRenderer, IChartRenderer).UseOverposter
          objSvgRecord.ChartValues = lstChartValues
          objSvgRecord.ChartNormalizeValues = lstChartNormalizeValues
        End If

        ' Only point and multipoint features take a rotation, and not when the renderer also
        ' scales symbols proportionally.
        Select Case objGeometry.GeometryType
          Case esriGeometryType.esriGeometryPoint, esriGeometryType.esriGeometryMultipoint
            If TypeOf (objFeatureRenderer) Is IRotationRenderer And Not (TypeOf (objFeatureRenderer) Is IProportionalSymbolRenderer) Then
              objSvgRecord.RotationAngle = GetRotationAngle(CType(objFeatureRenderer, IRotationRenderer), objFeature)
            End If
        End Select

        If MyBase.Legend.HasEntries Then
          ' A simple renderer gives every feature the same entries, so they are looked up once and
          ' reused; all other renderers are looked up per feature.
          If Not TypeOf (objFeatureRenderer) Is ISimpleRenderer Or lstLegEntries Is Nothing Then
            lstLegEntries = GetLegendEntries(objFeatureRenderer, objFeature)
          End If
          ' Position 0 is the main entry: background, exclusion, a Nothing placeholder for charts,
          ' or the renderer's own symbol entry.
          If lstLegEntries.Count > 0 Then objSvgRecord.LegendEntry = lstLegEntries.Item(0)
        End If

        'list of maptips is created for every layer. minimizes processing time
        Dim strMaptip As String = String.Empty
        If HasMaptips Then strMaptip = GetMaptipText(objGeoFL, objFeature)

        '-------chart symbols 
        Dim objChartRecord As MVRecord = Nothing
        ' Two entries mean a base entry plus a chart or second entry; the second drives a separate
        ' chart record, which gets the maptip only when UseMaptipForCharts is set.
        If Not lstLegEntries Is Nothing AndAlso lstLegEntries.Count = 2 Then
          Dim chartMaptip As String = String.Empty
          If UseMaptipForCharts Then chartMaptip = strMaptip
          objChartRecord = objSvgRecord.GetChartRecord(lstLegEntries.Item(1), chartMaptip)
          objChartRecord.ChartsScaleFactor = Me.ChartsScaleFactor
        End If

        If HasMaptips Then objSvgRecord.MaptipText = strMaptip

        If UseArcMapAttributeHyperlink Then
          If objProject.IsInDemoMode Then
            ' Int(6 * Rnd()) yields 0 to 5, so in demo mode about one feature in six gets the
            ' project link resource instead of its own hyperlink.
            If CInt(Int(6 * Rnd() + 0)) = 1 Then
              objSvgRecord.HyperlinkText = My.Resources.Strings.MVProject_URI
            Else
              objSvgRecord.HyperlinkText = GetHyperlinkText(objFeature, strHyperlinkBase, lstHyperlinkCopies, strLayerLinkFolder)
            End If
          Else
            objSvgRecord.HyperlinkText = GetHyperlinkText(objFeature, strHyperlinkBase, lstHyperlinkCopies, strLayerLinkFolder)
          End If
        End If

        ' Tiled records go into the current tiles, and when SaveAttributes opened an XML table the
        ' row is exported with the tile numbers just used.
        If DoTile Then
          _objTilingScheme.WriteGeometryIntoTile(objGeometry, objSvgRecord)
          If _objXmlTable IsNot Nothing Then _objXmlTable.ExportRow(objFeature, objGeometry.Envelope, CType(_objTilingScheme, VectorTilingScheme).TileNumbersList)
        Else
          lstSvgCode.AddRange(objSvgRecord.GetSVGCode)
        End If

        If Not objChartRecord Is Nothing Then
          Dim tileNumbersListAsString As String = String.Empty
          ' The chart record carries the tile numbers of the feature just tiled so the client can
          ' place the chart in the same tiles; untiled charts get an empty list.
          If Not _objTilingScheme Is Nothing And DoTile Then tileNumbersListAsString = CType(_objTilingScheme, VectorTilingScheme).TileNumbersListAsString
          Dim objGEleArray As List(Of XElement) = objChartRecord.GetSVGCode(tileNumbersListAsString)

          If objGEleArray.Count > 0 Then
            ' Chart elements are kept with the feature's point, not added to the layer SVG;
            ' GetSvgCodeForCharts hands them out later.
            Dim objGraphicEntry As New ArrayList
            objGraphicEntry.Add(AOHelpers.GetPointFromGeometry(objGeometry))
            objGraphicEntry.Add(objGEleArray)
            _lstGraphicElements.Add(objGraphicEntry)
          End If
        End If

        objFeature = objFeatureCursor.NextFeature
        objSvgRecord = Nothing
      End While
      DoProgressStep(String.Empty, 0)

      'XML-Attributes Table will be written out 2 times. 
      'first time:only header information (start-tag),  
      'secound time: only footer information (close-tag).
      If Not _objXmlTable Is Nothing Then
        _objXmlTable.ExportTable(XMLTableExport.WriteStartStop.WriteStop)
        ' The table is released after closing, so a later export writes no rows unless
        ' SaveAttributes opens a new one.
        _objXmlTable = Nothing
      End If
      Return lstSvgCode
    End Function
    ''' <summary>
    ''' The new graphics layer's ID is the layer ID plus "txt" and the count before adding: layer
    ''' "L3" with one graphics layer already attached gets "L3txt1".
    ''' </summary>
    Friend Sub CreateGraphicLayer(ByVal layerType As LayerTypeEnum)
      Dim strID As String = String.Format("{0}txt{1}", ID, GraphicsLayerCount)
      Dim objGraphicsLayer As MVGraphicsLayer = New MVGraphicsLayer(Me, layerType, strID)
      AddGraphicsLayer(objGraphicsLayer)
    End Sub
    Private Function GetHyperlinkText(ByVal objFeature As IFeature, ByVal strHyperlinkBase As String, ByVal lstHyperlinkCopies As Dictionary(Of String, String), _
                            ByVal strLayerLinkFolder As String) As String
      'every feature will get an hyperlink absolute path, 
      'if this path is not within the project, a copy of the file is made.
      Dim strHyperlinkText As String = AOHelpers.GetHyperlinkText(objFeature, strHyperlinkBase, HyperlinkFieldIndex)

      If Not String.IsNullOrEmpty(strHyperlinkText) AndAlso _
          ((strHyperlinkText.Contains(":") Or strHyperlinkText.StartsWith("\\")) And _
          File.Exists(strHyperlinkText)) Then
        Dim fullname As String = IO.Path.GetFullPath(strHyperlinkText)

        If Not lstHyperlinkCopies.ContainsKey(fullname) Then
          If Not IO.Directory.Exists(IO.Path.GetDirectoryName(strLayerLinkFolder)) Then _
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(strLayerLinkFolder))
          If Not IO.Directory.Exists(strLayerLinkFolder) Then IO.Directory.CreateDirectory(strLayerLinkFolder)
          Dim strCopiedHyperlink As String = "links/" + ID + "/" + IOHelpers.CopyFileWithUniqueFilename(fullname, _
                   strLayerLinkFolder, "file")
          lstHyperlinkCopies.Add(fullname, strCopiedHyperlink)
          strHyperlinkText = strCopiedHyperlink
        Else
          strHyperlinkText = lstHyperlinkCopies.Item(fullname)
        End If
      End If
      Return strHyperlinkText
    End Function
    Private Function GetMaptipText(ByVal objFeatureLayer As IFeatureLayer, ByVal objFeature As IFeature) As String
      If objFeature Is Nothing Then Return String.Empty
      'get expression (in ArcGIS 934> only in ArcGIS93 if introduced via script.
      Dim objDisplayString As IDisplayString = TryCast(objFeatureLayer, IDisplayString)

      If objDisplayString Is Nothing Then
        'ArcGIS 934> only in ArcGIS93 if introduced via script.
        If AOHelpers.GetArcGISVersion.Major = 9 Then
          ' Static keeps one helper per layer instance, so the ArcGIS 9 display-string helper is
          ' built only on the first maptip request.
          Static maptipHelper As IDisplayString = Nothing
          If maptipHelper Is Nothing Then maptipHelper = New DisplayStringArcGIS9(Layer)
          Return GetTooltipTextFromExpression(maptipHelper.FindDisplayString(objFeature))
        Else
          Return String.Empty
        End If
      Else
        If Not objDisplayString.ExpressionProperties Is Nothing Then
          Try
            Return GetTooltipTextFromExpression(objDisplayString.FindDisplayString(objFeature))
          Catch ex As Exception
            Return String.Empty
            'geometry has no ID because of weak simplification
          End Try
        Else
          Return String.Empty
        End If
      End If
    End Function
    ''' <summary>
    ''' Removes one leading and one trailing CRLF, turns the remaining CRLFs into "&lt;br&gt;" and
    ''' drops apostrophes: "A" CRLF "B" CRLF becomes "A&lt;br&gt;B".
    ''' </summary>
    Private Function GetTooltipTextFromExpression(ByVal strExpressionText As String) As String
      'In older versions of ArcGIS the end of the label is containing a line break at the end
      If strExpressionText.EndsWith(vbCrLf) Then strExpressionText = strExpressionText.Substring(0, strExpressionText.Length - vbCrLf.Length)
      If strExpressionText.StartsWith(vbCrLf) Then strExpressionText = strExpressionText.Substring(vbCrLf.Length)
      strExpressionText = strExpressionText.Replace(vbCrLf, "<br>")
      strExpressionText = strExpressionText.Replace("'", String.Empty)
      Return strExpressionText
    End Function

    ''' <summary>
    ''' Geographic rotation is negated and arithmetic rotation is shifted by -90: a geographic 30
    ''' gives -30, an arithmetic 30 gives -60. A missing field, an unknown field name or a null
    ''' value gives 0.
    ''' </summary>
    Private Function GetRotationAngle(ByVal objRotationRenderer As IRotationRenderer, _
                                      ByVal objFeature As IFeature) As Double
      'rotation symbol in ArcMap at north is 0 degree. in HTML 5 the symbol is defined at 90 degree
      Dim strRotationField As String = objRotationRenderer.RotationField
      If Not String.IsNullOrEmpty(strRotationField) Then
        Dim intIndex As Integer = objFeature.Fields.FindField(strRotationField)
        If Not intIndex = -1 Then
          If IsDBNull(objFeature.Value(intIndex)) Then Return 0
          Dim dblValue As Double = CDbl(objFeature.Value(intIndex))
          If objRotationRenderer.RotationType = esriSymbolRotationType.esriRotateSymbolGeographic Then
            Return (dblValue * -1)
          Else
            Return (dblValue - 90)
          End If
        End If
      End If
      Return 0
    End Function
    ''' <summary>
    ''' Reads the size value, applies field or log normalisation, then converts units by the
    ''' renderer's value representation. Value 50 with norm field 200 gives 0.25, and a norm value
    ''' of 0 gives 0. Log normalisation turns 1000 into 3, and 0 stays 0. For area the unit factor
    ''' is squared, so a factor of 2 multiplies the value by 4.
    ''' </summary>
    Private Overloads Function GetProportionalValue(ByVal objFeature As IFeature, ByVal objLayerFields As ILayerFields, _
                            ByVal objProportionalSymbolRenderer As IProportionalSymbolRenderer, ByVal intMapUnits As esriUnits) As Double
      'value and normalize field can contain "0"
      Dim dblValue As Double = 0
      Dim intIndex As Integer = objLayerFields.FindField(objProportionalSymbolRenderer.Field)
      If intIndex > -1 Then
        If Not IsDBNull(objFeature.Value(intIndex)) Then dblValue = CDbl(objFeature.Value(intIndex))
      End If
      Dim objDataNormalization As IDataNormalization = CType(objProportionalSymbolRenderer, IDataNormalization)
      If objDataNormalization.NormalizationType = esriDataNormalization.esriNormalizeByField Then
        'field could be out of the legend
        intIndex = objLayerFields.FindField(objProportionalSymbolRenderer.NormField)
        If intIndex > -1 Then
          If Not IsDBNull(objFeature.Value(intIndex)) Then
            If CDbl(objFeature.Value(intIndex)) <> 0 Then
              dblValue = dblValue / CDbl(objFeature.Value(intIndex))
            Else
              dblValue = 0
            End If
          End If
        End If
      ElseIf objDataNormalization.NormalizationType = esriDataNormalization.esriNormalizeByLog AndAlso dblValue <> 0 Then
        dblValue = Math.Log(dblValue) / Math.Log(10)
      End If

      If objProportionalSymbolRenderer.ValueRepresentation = esriValueRepresentations.esriValueRepArea Then
        Return AOHelpers.ConvertUnits(objProportionalSymbolRenderer.ValueUnit, intMapUnits) *
               AOHelpers.ConvertUnits(objProportionalSymbolRenderer.ValueUnit, intMapUnits) * dblValue
      ElseIf objProportionalSymbolRenderer.ValueRepresentation = esriValueRepresentations.esriValueRepRadius Then
        Return AOHelpers.ConvertUnits(objProportionalSymbolRenderer.ValueUnit, intMapUnits) * dblValue
      ElseIf objProportionalSymbolRenderer.ValueRepresentation = esriValueRepresentations.esriValueRepDistance Then
        Return AOHelpers.ConvertUnits(objProportionalSymbolRenderer.ValueUnit, intMapUnits) * dblValue
      ElseIf objProportionalSymbolRenderer.ValueRepresentation = esriValueRepresentations.esriValueRepDiameter Then
        Return AOHelpers.ConvertUnits(objProportionalSymbolRenderer.ValueUnit, intMapUnits) * dblValue
      Else
        Return dblValue
      End If
    End Function

    ''' <summary>
    ''' Fills two lists. lstChartValues gets "alias: value" per renderer field, or an empty string
    ''' for nulls. lstChartNormalizeValues gets the value divided by the normalisation field, or the
    ''' percentage of the column total for bar and stacked charts; without normalisation the raw
    ''' values are used. Fields that cannot be found or have no symbol in the chart symbol array are
    ''' skipped.
    ''' </summary>
    Private Sub GetChartValues(ByVal objFeature As IFeature, ByVal objLayerFields As ILayerFields, _
                               ByVal objChartRenderer As IChartRenderer, ByVal lstChartValues As List(Of String), _
                               ByVal lstChartNormalizeValues As List(Of Double))

      Dim objDataNormalization As IDataNormalization = CType(objChartRenderer, IDataNormalization)
      Dim objRendererFields As IRendererFields = CType(objChartRenderer, IRendererFields)
      Dim objChartSymbol As IChartSymbol = objChartRenderer.ChartSymbol
      Dim dblFieldValue As Double = 0

      'for stacked bar the normalize field is the sum of all values
      'in other cases the value of the normalize field is returned
      Dim lstSum As New List(Of Double)
      Dim lstSumValue As List(Of Double) = New List(Of Double)
      ' Column totals are computed only for percent-of-total normalisation, with one total per
      ' renderer field in the same order as the loop below.
      If objDataNormalization.NormalizationType = esriDataNormalization.esriNormalizeByPercentOfTotal Then lstSumValue = GetPercentMaxValues(objChartRenderer)

      For intIndex As Integer = 0 To objRendererFields.FieldCount - 1
        Dim intFieldIndex As Integer = objLayerFields.FindField(objRendererFields.Field(intIndex))

        If intFieldIndex > -1 Then
          Try
            ' A missing symbol slot, or an index past the symbol array, skips the field so the
            ' values stay aligned with the drawn chart parts.
            If CType(objChartRenderer.ChartSymbol, ISymbolArray).Symbol(intIndex) Is Nothing Then Continue For
          Catch ex As Exception
            Continue For
          End Try
          'ArcGIS texts before field are allowed e.g. Shape_Area:Bevölkerung-Index
          Dim strAlias As String = AOHelpers.GetFieldAliasName(objLayerFields, intFieldIndex)

          If Not IsDBNull(objFeature.Value(intFieldIndex)) Then
            dblFieldValue = CDbl(objFeature.Value(intFieldIndex))
            lstChartValues.Add(strAlias + ": " + dblFieldValue.ToString)
            lstSum.Add(dblFieldValue)
          Else
            lstChartValues.Add(String.Empty)
            lstSum.Add(Double.NaN)
            dblFieldValue = Double.NaN
          End If

          ' The normalisation field is looked up per renderer field; a zero divisor gives 0 and a
          ' null divisor gives NaN.
          If objDataNormalization.NormalizationType = esriDataNormalization.esriNormalizeByField Then
            intFieldIndex = objLayerFields.FindField(objDataNormalization.NormalizationField)
            If intFieldIndex > -1 Then
              If Not IsDBNull(objFeature.Value(intFieldIndex)) Then
                If CDbl(objFeature.Value(intFieldIndex)) <> 0 Then
                  dblFieldValue = dblFieldValue / CDbl(objFeature.Value(intFieldIndex))
                Else
                  dblFieldValue = 0
                End If
                lstChartNormalizeValues.Add(dblFieldValue)
              Else
                lstChartNormalizeValues.Add(Double.NaN)
              End If
            End If
          End If

          ' Percent of total: value 25 in a column whose total is 200 gives 12.5, and a column
          ' total of 0 gives 0. A null value stays NaN.
          If (TypeOf (objChartSymbol) Is IBarChartSymbol Or TypeOf (objChartSymbol) Is IStackedChartSymbol) AndAlso _
              objDataNormalization.NormalizationType = esriDataNormalization.esriNormalizeByPercentOfTotal Then
            If lstSumValue(intIndex) <> 0 Then
              dblFieldValue = dblFieldValue / lstSumValue(intIndex) * 100
            Else
              dblFieldValue = 0
            End If
            lstChartNormalizeValues.Add(dblFieldValue)
          End If
        End If
      Next

      'renderer fields is not equal chart renderer fields
      If lstChartNormalizeValues.Count = 0 Then lstChartNormalizeValues.AddRange(lstSum)
      ' The raw values have already been copied when no normalisation applied, so the helper list
      ' is no longer needed.
      lstSum.Clear()
    End Sub

    ''' <summary>
    ''' Bar and stacked charts with percent-of-total normalisation get the sum of each renderer
    ''' field over all features not matched by the exclusion clause, one cursor per field, each
    ''' released afterwards. Any other case returns an empty list.
    ''' </summary>
    Private Function GetPercentMaxValues(ByVal objChartRenderer As IChartRenderer) As List(Of Double)
      Dim lstSumValue As List(Of Double) = New List(Of Double)
      Dim objChartSymbol As IChartSymbol = objChartRenderer.ChartSymbol
      If TypeOf (objChartSymbol) Is IBarChartSymbol Or TypeOf (objChartSymbol) Is IStackedChartSymbol Then

        Dim objDataNormalization As IDataNormalization = CType(objChartRenderer, IDataNormalization)
        Dim objRendererFields As IRendererFields = CType(objChartRenderer, IRendererFields)

        If objDataNormalization.NormalizationType = esriDataNormalization.esriNormalizeByPercentOfTotal Then
          Dim objQueryFilter As IQueryFilter = New QueryFilterClass
          If Not String.IsNullOrEmpty(_strExclusionClause) Then objQueryFilter.WhereClause = "NOT (" + _strExclusionClause + ")"
          For intIndex As Integer = 0 To objRendererFields.FieldCount - 1
            Dim objDataStatistics As New DataStatisticsClass
            Dim objFeatureCursor As IFeatureCursor = CType(Layer, IFeatureLayer).Search(objQueryFilter, True)
            With objDataStatistics
              .Field = objRendererFields.Field(intIndex)
              .Cursor = objFeatureCursor
              Dim objStatisticsResults As IStatisticsResults = .Statistics
              lstSumValue.Add(objStatisticsResults.Sum)
              objStatisticsResults = Nothing
            End With
            If System.Runtime.InteropServices.Marshal.IsComObject(objFeatureCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(objFeatureCursor)
            objFeatureCursor = Nothing
          Next
        End If
      End If
      Return lstSumValue
    End Function

    ''' <summary>
    ''' Starts from the project's spatial filter only when the layer needs clipping. A clause
    ''' without a symbol adds "NOT (clause)", creating a filter if needed; for a clause "POP &lt; 0"
    ''' the where clause becomes "NOT (POP &lt; 0)". Any filter then requests output in the
    ''' project's spatial reference, so features arrive already projected.
    ''' </summary>
    Private Function DefineSpatialFilter(ByVal mvProject As MVProject, ByVal objFLayer As IFeatureLayer) As ISpatialFilter
      Dim objSpatialFilter As ISpatialFilter = Nothing

      If NeedsClipping = True Then objSpatialFilter = mvProject.SpatialFilter

      If Not String.IsNullOrEmpty(_strExclusionClause) And _objExclusionSymbol Is Nothing Then
        If objSpatialFilter Is Nothing Then objSpatialFilter = New SpatialFilterClass
        objSpatialFilter.WhereClause = "NOT (" + _strExclusionClause + ")"
      End If

      If Not objSpatialFilter Is Nothing Then
        objSpatialFilter.OutputSpatialReference(objFLayer.FeatureClass.ShapeFieldName) = mvProject.SpatialReference
        objSpatialFilter.GeometryField = objFLayer.FeatureClass.ShapeFieldName
      End If
      Return objSpatialFilter
    End Function

    ''' <summary>
    ''' Builds the entries in a fixed order that GetSVGFromFeatures relies on. Position 0 holds the
    ''' background (or exclusion) entry when the legend has a background, or a Nothing placeholder
    ''' for chart renderers. The renderer-specific entry follows. Excluded features get no renderer
    ''' entry for proportional, bivariate and chart renderers.
    ''' </summary>
    Private Function GetLegendEntries(ByVal objFeatureRenderer As IFeatureRenderer, ByVal objFeature As IFeature) As List(Of MVLegendEntry)
      'entry None Value.
      Dim lstLegendEntries As New List(Of MVLegendEntry)
      Dim blnIsNoneValue = False
      Dim blnIsExclusionValue = False
      If Not Legend.BackgroundLegendEntry Is Nothing Then
        ' Features collected by MakeExclusionSettings get the exclusion symbol's entry instead of
        ' the background entry.
        If objFeature.HasOID AndAlso _lstExclusionFieldIds.ContainsKey(objFeature.OID) Then
          lstLegendEntries.Add(Legend.SearchLegendEntry(_objExclusionSymbol, True))
          blnIsExclusionValue = True
        Else
          lstLegendEntries.Add(Legend.BackgroundLegendEntry)
        End If
        blnIsNoneValue = True
      End If

      'entry for chart renderer. color grey in legend editor
      If TypeOf (objFeatureRenderer) Is IChartRenderer And blnIsNoneValue = False Then
        ' The Nothing placeholder keeps the chart entry at position 1, so GetSVGFromFeatures sees
        ' two entries and builds a chart record.
        lstLegendEntries.Add(Nothing)
        blnIsNoneValue = True
      End If

      Dim objSymbol As ISymbol
      'IValueRepresentation -> interface of Proportional Symbol
      If TypeOf (objFeatureRenderer) Is IProportionalSymbolRenderer Then
        If blnIsExclusionValue = False Then
          ' Proportional symbols with unknown units use the feature's own symbol; symbols with
          ' real units all share the entry found for Nothing.
          If CType(objFeatureRenderer, IProportionalSymbolRenderer).ValueUnit = esriUnits.esriUnknownUnits Then
            objSymbol = objFeatureRenderer.SymbolByFeature(objFeature)
            If Not objSymbol Is Nothing Then lstLegendEntries.Add(Legend.SearchLegendEntry(objSymbol, False))
          Else
            lstLegendEntries.Add(Legend.SearchLegendEntry(Nothing, False))
          End If
        End If

      ElseIf TypeOf (objFeatureRenderer) Is IBivariateRenderer Then
        If blnIsExclusionValue = False Then
          ' A bivariate renderer that supports lookup is resolved like a lookup renderer, with
          ' markers allowed on polygons; otherwise both the base symbol and a marker symbol from
          ' the variation renderer are added.
          If TypeOf (objFeatureRenderer) Is ILookupSymbol Then
            lstLegendEntries.Add(FindLookupSymbol(objFeature, objFeatureRenderer, True))
          Else
            Dim objGeometryField As IFeatureRenderer = CType(objFeatureRenderer, IBivariateRenderer).VariationRenderer
            objSymbol = objFeatureRenderer.SymbolByFeature(objFeature)
            If Not objSymbol Is Nothing Then lstLegendEntries.Add(Legend.SearchLegendEntry(objSymbol, False))
            objSymbol = objGeometryField.SymbolByFeature(objFeature)
            If Not objSymbol Is Nothing Then
              If TypeOf (objSymbol) Is IMarkerSymbol Then
                lstLegendEntries.Add(Legend.SearchLegendEntry(objSymbol, False))
              End If
            End If
          End If
        End If

        'ChartRenderer
      ElseIf TypeOf (objFeatureRenderer) Is IChartRenderer Then
        'add legend entry for chart symbol
        If blnIsExclusionValue = False Then
          Dim objChartRenderer As IChartRenderer = objFeatureRenderer
          objSymbol = CType(objChartRenderer.ChartSymbol, ISymbol)
          Dim objDataNormalization As IDataNormalization = CType(objChartRenderer, IDataNormalization)
          ' Bar and stacked charts get the feature's own symbol entry only when normalised by
          ' total or by field; otherwise a shared entry.
          If TypeOf (objSymbol) Is IBarChartSymbol Or TypeOf (objSymbol) Is IStackedChartSymbol Then
            'bar chart:-> no legend entry, except renderer field
            If objDataNormalization.NormalizationType = esriDataNormalization.esriNormalizeByPercentOfTotal Or _
              objDataNormalization.NormalizationType = esriDataNormalization.esriNormalizeByField Then
              objSymbol = objFeatureRenderer.SymbolByFeature(objFeature)
              If Not objSymbol Is Nothing Then lstLegendEntries.Add(Legend.SearchLegendEntry(objSymbol, False))
            Else
              lstLegendEntries.Add(Legend.SearchLegendEntry(Nothing, False))
            End If

            'pie chart: proportional by sum or field value + no field = one color, otherwise different color and field value    
          ElseIf TypeOf (CType(objSymbol, Object)) Is IPieChartSymbol Then
            ' Pie charts sized by sum or by a proportional field use the feature's symbol; other
            ' pies share one entry.
            Dim objPieChartRenderer As IPieChartRenderer = objChartRenderer
            If objPieChartRenderer.ProportionalBySum Or Not String.IsNullOrEmpty(objPieChartRenderer.ProportionalField) Then
              objSymbol = objFeatureRenderer.SymbolByFeature(objFeature)
              If Not objSymbol Is Nothing Then lstLegendEntries.Add(Legend.SearchLegendEntry(objSymbol, False))
            Else
              lstLegendEntries.Add(Legend.SearchLegendEntry(Nothing, False))
            End If
          End If
        End If

      ElseIf TypeOf (objFeatureRenderer) Is ILookupSymbol Then
        ' Lookup renderers are resolved by FindLookupSymbol; blnIsNoneValue is passed as the
        ' bivariate flag, so marker entries are accepted for polygons when a background entry
        ' exists.
        lstLegendEntries.Add(FindLookupSymbol(objFeature, objFeatureRenderer, blnIsNoneValue))
      End If
      Return lstLegendEntries
    End Function

    ''' <remarks>Einstellung für einzelnes Symbol für einzelnen Feature eines Layers</remarks>
    Friend Function FindLookupSymbol(ByVal objFeature As IFeature) As MVLegendEntry
      ' Uses the layer's current renderer and disallows marker entries for polygons.
      Return FindLookupSymbol(objFeature, GetFeatureRenderer(), False)
    End Function
    ''' <summary>
    ''' symbol of feature is searched inside Legend, legend entries are returned. The returned legendentry should
    ''' correspond to geometry format e.g. polygon can't have a symbol with point geometry
    ''' </summary>
    Private Function FindLookupSymbol(ByVal objFeature As IFeature, ByVal objFeatureRenderer As IFeatureRenderer, ByVal blnBiVariat As Boolean) As MVLegendEntry
      ' Excluded features use the exclusion symbol directly. Other features ask the renderer and
      ' always call ResetLookupSymbol afterwards, even when the lookup fails. A symbol found in
      ' the legend is returned only when its shape type fits the feature geometry; without a
      ' symbol, shared-geometry layers get an empty entry for their shape type and other layers
      ' Nothing.
      If objFeature Is Nothing Then Return Nothing
      Dim objSymbol As ISymbol = Nothing
      If objFeature.HasOID AndAlso _lstExclusionFieldIds.ContainsKey(objFeature.OID) Then objSymbol = _objExclusionSymbol
      Dim objLookupSymbol As ILookupSymbol = CType(objFeatureRenderer, ILookupSymbol)

      If objSymbol Is Nothing Then
        Try
          objSymbol = objLookupSymbol.LookupSymbol(True, objFeature)
        Catch ex As Exception

        Finally
          objLookupSymbol.ResetLookupSymbol(objSymbol)
        End Try
      End If
      'the GraduatedSymbol has a None value. SearchlookupSymbol returns nothing
      If Not objSymbol Is Nothing Then
        Dim objLegEntry As MVLegendEntry = MyBase.Legend.SearchLegendEntry(objSymbol, False)
        If CheckSymbolCompatibility(objFeature, objLegEntry, blnBiVariat) Then
          Return objLegEntry
        Else
          Return Nothing
        End If
      ElseIf SharedGeometryType <> SharedGeometryEnum.SharedGeomNothing Then
        Return MyBase.Legend.GetEmptyLegendEntry(ShapeType)
      Else
        'sometimes there could be existing a symbol with 0 features
        Return Nothing
      End If
    End Function
    ''' <summary>
    ''' checks geometry, raster sign is omitted
    ''' </summary>
    Private Function CheckSymbolCompatibility(ByVal objFeature As IFeature, ByVal objLegendEntry As MVLegendEntry, _
                                              ByVal blnBiVariat As Boolean) As Boolean
      ' Polygons accept polygon entries, and marker entries only for bivariate renderers;
      ' polylines accept single and multi lines; points and multipoints accept any marker type.
      ' Other geometries, a Nothing feature or a Nothing entry give False.
      If objFeature Is Nothing Then Return False
      If objLegendEntry Is Nothing Then Return False
      Select Case objFeature.Shape.GeometryType
        Case esriGeometryType.esriGeometryPolygon
          If objLegendEntry.ShapeType = ShapeTypeEnum.ShapeTypePolygon Then Return True
          If blnBiVariat And _
            (objLegendEntry.ShapeType = ShapeTypeEnum.ShapeTypeCircleMarker Or _
            objLegendEntry.ShapeType = ShapeTypeEnum.ShapeTypeTextMarker Or _
            objLegendEntry.ShapeType = ShapeTypeEnum.ShapeTypeRectMarker Or _
            objLegendEntry.ShapeType = ShapeTypeEnum.ShapeTypeDiamondMarker Or _
            objLegendEntry.ShapeType = ShapeTypeEnum.ShapeTypeUseMarker Or _
            objLegendEntry.ShapeType = ShapeTypeEnum.ShapeTypeImageMarker) Then _
            Return True
        Case esriGeometryType.esriGeometryPolyline
          If objLegendEntry.ShapeType = ShapeTypeEnum.ShapeTypeSingleLine Or _
            objLegendEntry.ShapeType = ShapeTypeEnum.ShapeTypeMultiLine Then Return True
        Case esriGeometryType.esriGeometryPoint, esriGeometryType.esriGeometryMultipoint
          If objLegendEntry.ShapeType = ShapeTypeEnum.ShapeTypeCircleMarker Or _
            objLegendEntry.ShapeType = ShapeTypeEnum.ShapeTypeTextMarker Or _
            objLegendEntry.ShapeType = ShapeTypeEnum.ShapeTypeRectMarker Or _
            objLegendEntry.ShapeType = ShapeTypeEnum.ShapeTypeDiamondMarker Or _
            objLegendEntry.ShapeType = ShapeTypeEnum.ShapeTypeUseMarker Or _
            objLegendEntry.ShapeType = ShapeTypeEnum.ShapeTypeImageMarker Then Return True
      End Select
      Return False
    End Function
    ''' <summary>
    ''' Clustered layers call the cluster handler on mouse-up. Otherwise identify opens the list
    ''' view or, for charts, passes the chart type, the value fields converted to XML field numbers
    ''' and the escaped axis labels. Both cases show a pointer cursor.
    ''' </summary>
    Private Sub AddIdentifyAttributes(ByVal objGEle As XElement)
      objGEle.Add(New XAttribute("focusHighlight", "none"))
      Dim strAppendChartXML As String
      If PointClusterSettings.IsActivated Then
        strAppendChartXML = "parent.mv_cluster(evt);"
        objGEle.Add(New XAttribute("onmouseup", strAppendChartXML))
      Else
        If IdentifySettings.IdentifyType = IdentifyTypeEnum.IdentifyAsTable Then
          strAppendChartXML = "parent.mv_identify(evt,'list');"
        Else
          ' For chart.html: the chart type, the value fields as columns of the layer's table (f1,f3)
          ' and the left and bottom axis labels.
          With IdentifySettings
            strAppendChartXML = String.Format("parent.mv_identify(evt,'chart','{0}','{1}','{2}','{3}');", .ChartTypeAsText, String.Join(",", .ChartValueFieldIDs.Select(Function(id) XMLExport.GetXmlFieldNumber(Fields(), id))), MVRecord.JsStringContent(.LeftAxisLabel), MVRecord.JsStringContent(.BottomAxisLabel))
          End With
        End If
        objGEle.Add(New XAttribute("onmouseup", strAppendChartXML))
      End If
      'If identify is activated cursor = pointer
      objGEle.Add(New XAttribute("cursor", "pointer"))
    End Sub
    ''' <summary>
    ''' onmouseover is added only to highlight linked diagrams; onmouseout closes the maptip and/or
    ''' removes that highlight. Attributes are added only when at least one handler applies, so a
    ''' layer with neither feature gets no mouse attributes.
    ''' </summary>
    Private Sub AddMouseOverOutAttributes(ByVal objGEle As XElement)
      'mouseover event
      Dim strOnMouse As New StringBuilder
      Dim strAppendXML As String

      ' Diagram highlighting also needs the MapToDiagram application setting.
      If IsPartOfDatagraph AndAlso My.Settings.MapToDiagram Then strOnMouse.Append("parent.mv_hiliteGraphFromMap(evt);")

      If strOnMouse.Length > 0 Then
        strAppendXML = strOnMouse.ToString
        objGEle.Add(New XAttribute("onmouseover", strAppendXML))
      End If

      'mouseout event
      strOnMouse = New StringBuilder
      'maptip for every geometry. Only one maptip needed.
      If HasMaptips Then
        strOnMouse.Append("parent.mv_mapTipOut();")
      End If

      If IsPartOfDatagraph AndAlso My.Settings.MapToDiagram Then strOnMouse.Append("parent.mv_hiliteGraphFromMapOut(evt);")

      If strOnMouse.Length > 0 Then
        strAppendXML = strOnMouse.ToString
        objGEle.Add(New XAttribute("onmouseout", strAppendXML))
      End If
    End Sub
    ''' <summary>
    ''' Builds the comma list of SVG element kinds the client scales. Multipoints list their text,
    ''' tspan, circle, rect and image kinds; polylines use fixed sets; other shapes list every key
    ''' except None, without the "ScaleSymbol" prefix, in lower case, so Circle and Rect give
    ''' "circle,rect". An empty string means no scaling.
    ''' </summary>
    Private Function GetScalingSymbolAttributes() As String
      If MyBase.Legend Is Nothing Then Return String.Empty
      Dim strAppendXML As String = String.Empty
      If DoScaleSymbol = True And MyBase.Legend.ScaleSymbolTypes.Count > 0 Then

        With MyBase.Legend.ScaleSymbolTypes
          Select Case ShapeType
            Case esriGeometryType.esriGeometryMultipoint
              If .ContainsKey(ScaleSymbolTypeEnum.ScaleSymbolText) Then strAppendXML += ",gText"
              If .ContainsKey(ScaleSymbolTypeEnum.ScaleSymbolTspan) Then strAppendXML += ",tspan"
              If .ContainsKey(ScaleSymbolTypeEnum.ScaleSymbolCircle) Then strAppendXML += ",gCircle"
              If .ContainsKey(ScaleSymbolTypeEnum.ScaleSymbolRect) Then strAppendXML += ",gRect"
              If .ContainsKey(ScaleSymbolTypeEnum.ScaleSymbolImage) Then strAppendXML += ",image"
              ' Removes the leading comma left by the appends above.
              strAppendXML = Right(strAppendXML, strAppendXML.Length - 1)
            Case esriGeometryType.esriGeometryPolyline
              If .ContainsKey(ScaleSymbolTypeEnum.ScaleSymbolGPath) And .ContainsKey(ScaleSymbolTypeEnum.ScaleSymbolPath) Then
                strAppendXML = "gPath,use,pCL"
              ElseIf .ContainsKey(ScaleSymbolTypeEnum.ScaleSymbolGPath) Then
                strAppendXML = "gPath,use"
              Else
                strAppendXML = "path"
              End If
            Case Else
              Dim strSymbolList As New StringBuilder
              For Each objKey As ScaleSymbolTypeEnum In .Keys
                Dim strKey As String
                If Not objKey = ScaleSymbolTypeEnum.ScaleSymbolNone Then
                  strKey = System.Enum.GetName(GetType(ScaleSymbolTypeEnum), objKey)
                  strKey = strKey.Replace("ScaleSymbol", String.Empty)
                  strSymbolList.Append("," + strKey.ToLower)
                End If
              Next
              If strSymbolList.Length > 0 Then strAppendXML = strSymbolList.ToString.Substring(1)
          End Select
        End With
      End If
      Return strAppendXML
    End Function
    ''' <summary>
    ''' The raster field is taken out of the list and kept in RasterField, so the field list holds
    ''' only attribute fields.
    ''' </summary>
    Private Sub DefineFieldList()
      _lstFields = GetFieldList(FieldTypeAggr.FieldTypeAll)
      RasterField = _lstFields.Find(Function(l) l.ValueType = FieldValueTypeEnum.ValueTypeRaster)
      If Not RasterField Is Nothing Then _lstFields.Remove(RasterField)
    End Sub
    Private Function GetFieldList() As List(Of MVFieldInfo)
      Return GetFieldList(FieldTypeAggr.FieldTypeAll)
    End Function
    ''' <summary>
    ''' Walks the fields in the layer's display order and keeps visible ones. Blob and geometry
    ''' fields are skipped, and a subtype field is treated as text and flagged. The aggregate
    ''' filters by number or text type. FieldTypeOID also adds integer and OID fields whatever their
    ''' visibility. Fields that fail are reported as validation messages instead of aborting.
    ''' </summary>
    Private Function GetFieldList(ByVal intSearchFieldType As FieldTypeAggr) As List(Of MVFieldInfo)

      Dim objLayer As ILayer = Layer
      Dim intSubTypeFieldIndex As Integer = -1
      Dim strExpression As String = String.Empty
      If TypeOf (objLayer) Is IFeatureLayer Then
        Dim objDescr As IFeatureLayer = objLayer
        If Not objDescr.FeatureClass Is Nothing AndAlso TypeOf (objDescr.FeatureClass) Is ISubtypes Then
          Dim objSubTypes As ISubtypes = objDescr.FeatureClass
          If objSubTypes.HasSubtype Then
            intSubTypeFieldIndex = objSubTypes.SubtypeFieldIndex
          End If
        End If
        strExpression = objDescr.DisplayField
      End If

      Dim lstFields As New List(Of MVFieldInfo)
      Dim objLFields As ILayerFields = objLayer
      If objLFields.FieldCount = 0 Then Return lstFields

      Dim objOrderedLayerFields As ESRI.ArcGIS.Carto.IOrderedLayerFields = TryCast(objLayer, ESRI.ArcGIS.Carto.IOrderedLayerFields)
      ' On ArcGIS 9 a layer without ordered fields gets a helper built from the ArcGIS hook.
      If objOrderedLayerFields Is Nothing AndAlso AOHelpers.GetArcGISVersion.Major = 9 Then
        objOrderedLayerFields = New OrderedLayerFieldsArcGIS9(objLayer, ProjectFactory.GetProject.ArcGisHook)
      End If

      For intIndex As Integer = 0 To objOrderedLayerFields.FieldInfos.Count - 1
        Dim objFieldInfo As IFieldInfo = objOrderedLayerFields.FieldInfos.FieldInfo(intIndex)
        ' Field infos are matched to layer fields by name; names the layer cannot resolve are
        ' skipped.
        Dim intLayerFieldIndex As Integer = objLFields.FindField(objOrderedLayerFields.FieldInfos.FieldName(intIndex))
        If intLayerFieldIndex = -1 Then Continue For

        Dim objLayerField As IField = objLFields.Field(intLayerFieldIndex)
        Dim objMVFieldInfo As New MVFieldInfo
        If objLayerField.Type = esriFieldType.esriFieldTypeBlob Then Continue For

        Dim strAlias As String = AOHelpers.GetFieldAliasName(objLFields, intLayerFieldIndex)

        Dim intFieldType As esriFieldType = objLayerField.Type

        ' Subtype codes are shown as names, so the field is typed as string before the geometry
        ' check and value typing.
        If intSubTypeFieldIndex > -1 And intSubTypeFieldIndex = intLayerFieldIndex Then
          intFieldType = esriFieldType.esriFieldTypeString
          objMVFieldInfo.IsSubtype = True
        End If
        If intFieldType = esriFieldType.esriFieldTypeGeometry Then Continue For
        Try
          'different with ArcGIS10 -> can't set visible if maptips are charged to database
          If objFieldInfo.Visible Then
            objMVFieldInfo.ID = intLayerFieldIndex
            objMVFieldInfo.AliasName = strAlias
            objMVFieldInfo.Name = objLayerField.Name
            objMVFieldInfo.Length = objLayerField.Length

            'HyperlinkFieldIndex is identical with defined field as hyperlink in layer properties.
            If HyperlinkFieldIndex = intLayerFieldIndex Then
              objMVFieldInfo.SetValueType(FieldValueTypeEnum.ValueTypeLink)
            Else
              objMVFieldInfo.SetValueType(intFieldType, objFieldInfo)
            End If
            'with arcgis10, the maptips will be cast to the database and can't set to visible (false) after.
            'This is the reason, that formatstring is now related to aliasName and not in fieldinfo.Visible 
            'property (bool) ->string is containing the format information.
            If intFieldType = esriFieldType.esriFieldTypeOID Then
              objMVFieldInfo.IsVisible = objFieldInfo.Visible
            End If


            If Not objLayerField.Domain Is Nothing Then
              objMVFieldInfo.IsDomain = True
              objMVFieldInfo.SetDomainValueType(objLayerField.Domain.FieldType)
            End If
            Select Case intSearchFieldType
              Case FieldTypeAggr.FieldTypeNumber
                If intFieldType = esriFieldType.esriFieldTypeSmallInteger Or _
                    intFieldType = esriFieldType.esriFieldTypeInteger Or _
                    intFieldType = esriFieldType.esriFieldTypeSingle Or _
                    intFieldType = esriFieldType.esriFieldTypeDouble Then

                  lstFields.Add(objMVFieldInfo)
                End If
              Case FieldTypeAggr.FieldTypeText
                If intFieldType = esriFieldType.esriFieldTypeString Then
                  lstFields.Add(objMVFieldInfo)
                End If
              Case Else
                lstFields.Add(objMVFieldInfo)
            End Select

          End If
          ' This runs outside the visibility check, so with FieldTypeOID hidden integer and OID
          ' fields are collected too.
          If intSearchFieldType = FieldTypeAggr.FieldTypeOID AndAlso _
                (intFieldType = esriFieldType.esriFieldTypeSmallInteger Or _
                 intFieldType = esriFieldType.esriFieldTypeInteger Or _
                 intFieldType = esriFieldType.esriFieldTypeOID) Then
            lstFields.Add(objMVFieldInfo)
          End If
        Catch ex As Exception
          ' Reported errors name the field alias; the loop continues with the next field.
          ValidationMessages.Add(New ValidationMessage() With {
                      .ValidationType = ValidationTypeEnum.ValidationError,
                      .Message = String.Format("{0} {1} {2}", My.Resources.Strings.MVLayer_Field, strAlias, My.Resources.Strings.MVLayer_Twice)
                  })
          'field is in legend twice
          'maptip will be displayed twice. As solution, field will be handled as a field in Identify field only
        End Try
      Next

      Return lstFields
    End Function
    ''' <summary>
    ''' Uses the layer's display field when it is a plain field reference (an expression equal to
    ''' "[field]") and the field is visible. Otherwise it takes the first visible text field, and as
    ''' a last resort the OID column. Writes only slot 0 of DisplayFieldIndex.
    ''' </summary>
    Private Sub InitializeDisplayField()
      Dim strFieldName As String = CType(Layer, IFeatureLayer).DisplayField

      Dim objDisplayString As IDisplayString
      Dim blnDisplayStringTypeExpression As Boolean = False

      'GDB-tables and XY-displaystring are not supported
      objDisplayString = TryCast(Layer, IDisplayString)
      If objDisplayString Is Nothing Then
        blnDisplayStringTypeExpression = False
      Else
        'in ArcGIS only one fieldname in expression is supported.
        Dim pExpressionProp As IDisplayExpressionProperties = objDisplayString.ExpressionProperties
        If Not pExpressionProp Is Nothing Then
          ' Any expression other than the bare bracketed field name, such as a concatenation,
          ' counts as an expression and is not used as the display field.
          If pExpressionProp.Expression <> "[" & strFieldName & "]" Then blnDisplayStringTypeExpression = True
        End If
      End If

      Try
        ' An unknown field name makes FindField return -1 and FieldInfo throw; the exception is
        ' swallowed and the fallbacks below apply.
        Dim pLayerFields As ILayerFields = Layer
        If Not String.IsNullOrEmpty(strFieldName) And blnDisplayStringTypeExpression = False AndAlso _
            pLayerFields.FieldInfo(pLayerFields.FindField(strFieldName)).Visible = True Then
          DisplayFieldIndex(0) = CType(Layer, ILayerFields).FindField(strFieldName)
          Exit Sub
        End If
      Catch ex As Exception
      End Try

      ' The first field in display order that is visible text becomes the display field.
      Dim lstTextVisibleFields As List(Of MVFieldInfo) = GetFieldList(FieldTypeAggr.FieldTypeText)

      If lstTextVisibleFields.Count > 0 Then
        DisplayFieldIndex(0) = lstTextVisibleFields.Item(0).ID
      Else
        DisplayFieldIndex(0) = OidFieldIndex
      End If
    End Sub
    ''' <summary>
    ''' Layers that the project does not list as sharing geometry get an empty ID, which makes
    ''' HasNoOwnGeometry False and ShareGeometryWithOtherLayers False.
    ''' </summary>
    Private Sub InitializeSharedLayerID(ByVal objProject As MVProject)
      If objProject.SharedLayers.IsLayerWithSharedGeometry(Me) Then
        _strSharedLayerID = objProject.SharedLayers.GetSharedLayerIDForLayer(Me)
      Else
        _strSharedLayerID = String.Empty
      End If
    End Sub
    ''' <summary>
    ''' True only when sharing applies and the shared layer ID names another layer: the geometry is
    ''' drawn by that owner and this layer skips SVG, tiles, JavaScript settings and attributes.
    ''' Unique-feature sharing and layers that cannot share always keep their own geometry.
    ''' </summary>
    Private Function HasNoOwnGeometry() As Boolean
      If SharedGeometryType = SharedGeometryEnum.SharedGeomNothing Then Return False
      If SharedGeometryType = SharedGeometryEnum.SharedGeomUniqueFeatures Then Return False
      If SharedLayersTool.CanShareGeometry(Me) = False Then Return False

      If Not String.IsNullOrEmpty(_strSharedLayerID) And _
         _strSharedLayerID <> ID Then Return True
      Return False
    End Function
    ''' <summary>
    ''' Dissolves the layer by its legend renderer fields into a new feature class in a temporary
    ''' file geodatabase and replaces the layer with it on success. Failures are only reported, and
    ''' the original layer stays in use.
    ''' </summary>
    Friend Sub DissolveLayer()
      If Not DoDissolve Then Exit Sub
      DoWorkingText(Name + ": start dissolving", False)
      Dim m_pFeatureGeoprocessor As IGeoProcessor = New GeoProcessorClass
      Try
        DoWorkingText(Name + ": dissolving...", False)
        AOHelpers.CreateFgdb(Helpers.Constants.TempFgdbName, "Temp.gdb")
        ' The GUID in "N" format adds 32 hex digits without hyphens, giving each run a unique,
        ' valid feature class name.
        Dim strTempFGDBPath As String = IO.Path.Combine(Helpers.Constants.TempFgdbName, "Temp.gdb", "Dissolve" + Guid.NewGuid().ToString("N"))
        m_pFeatureGeoprocessor.AddOutputsToMap = False
        m_pFeatureGeoprocessor.OverwriteOutput = True
        Dim arr As IVariantArray = New VarArrayClass
        arr.Add(Layer)
        arr.Add(strTempFGDBPath)
        ' Grouping by the renderer fields keeps one merged polygon per legend class, so colouring
        ' survives the dissolve.
        arr.Add(Legend.RendererFields)

        Dim objGpResult As IGeoProcessorResult = m_pFeatureGeoprocessor.Execute("Dissolve_management", arr, Nothing)
        If objGpResult.Status = esriJobStatus.esriJobSucceeded Then
          ' ChangeLayer swaps the exported layer, so later steps read the dissolved features.
          ChangeLayer(AOHelpers.CreateFeatureClassFromFgdb(strTempFGDBPath))
        End If
      Catch ex As Exception
        If Not m_pFeatureGeoprocessor Is Nothing AndAlso _
            m_pFeatureGeoprocessor.MessageCount > 0 Then
          Dim message As String = String.Empty
          If My.Settings.Diagnostic Then
            For i As Integer = 0 To m_pFeatureGeoprocessor.MessageCount - 1
              message = message + vbCrLf + m_pFeatureGeoprocessor.GetMessage(i)
            Next
            TraceFunctions.TraceInformation("Dissolving fails: " & message)
          End If
          ' Only error-severity messages reach the user; the full list goes to the trace in
          ' diagnostic mode.
          message = m_pFeatureGeoprocessor.GetMessages(2)
          DoWorkingText("Dissolving fails: " + message, False)
        Else
          DoWorkingText("Dissolving fails", False)
        End If
      Finally
        If System.Runtime.InteropServices.Marshal.IsComObject(m_pFeatureGeoprocessor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(m_pFeatureGeoprocessor)
        m_pFeatureGeoprocessor = Nothing
      End Try

    End Sub

    ''' <summary>
    ''' The renderer is read on each call, so changes made in ArcMap between calls are seen.
    ''' </summary>
    Private Function GetFeatureRenderer() As IFeatureRenderer
      Dim objGeoFeatureLayer As IGeoFeatureLayer = Layer
      Return objGeoFeatureLayer.Renderer
    End Function
    ''' <summary>
    ''' Sort order for unique values. Nothing and numeric strings that parse to NaN come first and
    ''' are equal to each other. Two numeric strings compare by value, so "9" precedes "10".
    ''' Otherwise plain string comparison is used, also when only one side is numeric.
    ''' </summary>
    Private Shared Function CompareValues(ByVal x As String, ByVal y As String) As Integer
      Dim xIsNothing As Boolean = False
      Dim yIsNothing As Boolean = False
      If x Is Nothing Then xIsNothing = True
      If y Is Nothing Then yIsNothing = True
      ' A numeric-looking value that converts to NaN is treated like a missing value.
      If ConvertHelpers.IsNumeric(x) AndAlso Double.IsNaN(ConvertHelpers.StringToDouble(x)) Then xIsNothing = True
      If ConvertHelpers.IsNumeric(y) AndAlso Double.IsNaN(ConvertHelpers.StringToDouble(y)) Then yIsNothing = True

      If xIsNothing Then
        If yIsNothing Then
          Return 0
        Else
          Return -1
        End If
      Else
        If yIsNothing Then
          Return 1
        Else
          'numeric values
          If ConvertHelpers.IsNumeric(x) And ConvertHelpers.IsNumeric(y) Then
            ' Both parse as numbers, so "2.0" and "2" compare equal here.
            Dim dx As Double = ConvertHelpers.StringToDouble(x)
            Dim dy As Double = ConvertHelpers.StringToDouble(y)
            If dx = dy Then
              Return 0
            ElseIf dx > dy Then
              Return 1
            Else
              Return -1
            End If
          Else
            ' Mixed or text values use String.CompareTo, normalised to -1, 0 or 1.
            If x.Equals(y) Then Return 0
            Dim intRes As Integer = x.CompareTo(y)
            If intRes = 0 Then
              Return 0
            ElseIf intRes < 0 Then
              Return -1
            Else
              Return 1
            End If
          End If
        End If
      End If
    End Function
#Region "Serialization"
    ''' <summary>
    ''' Restores field choices by name first; when the name element is missing or names an unknown
    ''' field, the resulting exception falls back to the numeric index element, which is accepted
    ''' only if that field exists. Afterwards it drops zoom fields that no longer exist, downgrades
    ''' unique-feature sharing without definition queries, and restores identify, cluster and
    ''' database settings.
    ''' </summary>
    Friend Overrides Sub DoDeSerialize(ByVal rootEle As XElement)
      Dim intValue As Integer = -1

      Try
        ' An unknown name makes GetField return Nothing and .ID throw, which switches to the index
        ' branch.
        OidFieldIndex = GetField(rootEle.Element("OidFieldName").Value()).ID
      Catch '  compatibility for versions prior 23.01.2014
        Try
          intValue = CInt(rootEle.Element("OidFieldIndex").Value())
          If Not GetField(intValue) Is Nothing Then OidFieldIndex = intValue
        Catch
        End Try
      End Try

      Try
        DisplayFieldIndex(1) = GetField(rootEle.Element("DisplayFieldName").Value()).ID
      Catch '  compatibility for versions prior 23.01.2014
        Try
          intValue = CInt(rootEle.Element("DisplayFieldindex").Value())
          If Not GetField(intValue) Is Nothing Then DisplayFieldIndex(1) = intValue
        Catch
        End Try
      End Try
      Try
        ' Names are added one by one; if a later name is unknown, the names added before it stay
        ' and the catch then tries the single legacy index.
        Dim strStringArray As String() = rootEle.Element("ZoomtoFieldName").Value.ToString.Split(","c)
        For Each strName As String In strStringArray
          If Not ZoomtoFieldIndex.Contains(GetField(strName).ID) Then ZoomtoFieldIndex.Add(GetField(strName).ID)
        Next
      Catch '  compatibility for versions prior 23.01.2014
        Try
          intValue = CInt(rootEle.Element("ZoomtoFieldIndex").Value())
          If Not GetField(intValue) Is Nothing AndAlso Not ZoomtoFieldIndex.Contains(intValue) Then ZoomtoFieldIndex.Add(intValue)
        Catch
        End Try
      End Try
      ' The first name becomes the slider's start field, the second its end field; empty or
      ' unknown names are skipped but still advance the position.
      If Not rootEle.Element("SliderFieldNames") Is Nothing Then
        Dim counter As Integer = 0
        Dim strStringArray As String() = rootEle.Element("SliderFieldNames").Value.Split(","c)
        For Each strName As String In strStringArray
          If Not String.IsNullOrEmpty(strName) Then
            Dim fieldInfo As MVFieldInfo = GetField(strName)
            If Not fieldInfo Is Nothing Then
              If counter = 0 Then SliderFromFieldIndex = fieldInfo.ID
              If counter = 1 Then SliderToFieldIndex = fieldInfo.ID
            End If
          End If
          counter += 1
        Next
      End If
      ' Only the first zoom entry is checked; if it is not a catalogued field, the whole zoom list
      ' is cleared.
      If ZoomtoFieldIndex.Count > 0 AndAlso GetField(ZoomtoFieldIndex(0)) Is Nothing Then ZoomtoFieldIndex.Clear()

      ' Unique-feature sharing without any definition query for this layer has nothing to share
      ' and is switched off.
      If Me.SharedGeometryType = SharedGeometryEnum.SharedGeomUniqueFeatures Then
        If ProjectFactory.GetProject.SharedLayers.GetDefQueryForLayer(Me.ID).Count = 0 Then
          Me.SharedGeometryType = SharedGeometryEnum.SharedGeomNothing
        End If
      End If

      IdentifySettings.DeSerialize(rootEle, Me)
      PointClusterSettings.DeSerialize(rootEle)
      ProjectFactory.GetProject.DatabaseSettings.DeSerialize(rootEle, Me)
    End Sub
    ''' <summary>
    ''' Writes the OID column as an index, the display field and zoom fields by name with index
    ''' fallbacks, slider field names for slider-shared layers, then identify, cluster and (when
    ''' database access is used) database settings.
    ''' </summary>
    Friend Overrides Sub DoSerialize(ByVal xmlWriter As XmlWriter)
      ' The OID is written as an index, which DoDeSerialize reads through its index fallback.
      If OidFieldIndex > -1 Then xmlWriter.WriteElementString("OidFieldIndex", OidFieldIndex.ToString)
      If DisplayFieldIndex(1) > -1 Then
        Try
          ' Slot 1 is written; a field no longer in the list makes GetField return Nothing and the
          ' index is written instead.
          xmlWriter.WriteElementString("DisplayFieldName", GetField(DisplayFieldIndex(1)).Name)
        Catch ex As Exception
          'feature section in legend set to invisible (default)
          xmlWriter.WriteElementString("DisplayFieldIndex", DisplayFieldIndex(1).ToString)
        End Try
      End If
      If ZoomtoFieldIndex.Count > 0 Then
        Try
          Dim objStringBuilder As New System.Text.StringBuilder()
          For Each intIndex As Integer In ZoomtoFieldIndex
            objStringBuilder.Append("," + GetField(intIndex).Name)
          Next
          ' Names are joined with commas; if any index is unknown, only the first zoom index is
          ' written, as a number.
          xmlWriter.WriteElementString("ZoomtoFieldName", objStringBuilder.ToString.Substring(1))
        Catch ex As Exception
          xmlWriter.WriteElementString("ZoomtoFieldIndex", ZoomtoFieldIndex(0).ToString)
        End Try
      End If
      If SharedGeometryType = SharedGeometryEnum.SharedGeomAsSlider Then
        xmlWriter.WriteElementString("SliderFieldNames", GetSliderFieldsAsText())
      End If
      IdentifySettings.Serialize(xmlWriter, Me)
      PointClusterSettings.Serialize(xmlWriter)
      If Not DatabaseAccess = DatabaseAccessEnum.DBAccessNone Then ProjectFactory.GetProject.DatabaseSettings.Serialize(xmlWriter, Me)
    End Sub
    ''' <summary>
    ''' Gives "from,to" field names, the counterpart of the SliderFieldNames element read in
    ''' DoDeSerialize; both indices fall back through the slider getters.
    ''' </summary>
    Private Function GetSliderFieldsAsText() As String
      Dim sbReturn As StringBuilder = New StringBuilder()
      Dim strFieldname As String = GetField(SliderFromFieldIndex).Name
      sbReturn.Append(strFieldname)
      strFieldname = GetField(SliderToFieldIndex).Name
      sbReturn.Append("," + strFieldname)
      Return sbReturn.ToString
    End Function
#End Region
    ''' <summary>
    ''' Selects the filter in GetFieldList: all visible fields, numeric ones, text ones, or
    ''' OID-capable integer fields including hidden ones.
    ''' </summary>
    Private Enum FieldTypeAggr As Integer
      FieldTypeAll
      FieldTypeNumber
      FieldTypeText
      FieldTypeOID
    End Enum
  End Class
End Namespace

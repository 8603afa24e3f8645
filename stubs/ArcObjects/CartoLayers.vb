' Stand-in for ArcObjects (part of the host ArcMap), not the real library: layers, map, elements, labelling.
Imports System.IO
Imports System.Text.RegularExpressions
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GISClient

Namespace ESRI.ArcGIS.Carto

    Public Enum esriHyperlinkType
        esriHyperlinkTypeDocument
        esriHyperlinkTypeURL
    End Enum

    Public Enum esriHTMLPopupStyle
        esriHTMLPopupTable
    End Enum

    Public Enum esriLabelWhichFeatures
        esriAllFeatures
    End Enum

    Public Enum esriSymbolSubstituteType
        esriSymbolSubstituteColor = 1
        esriSymbolSubstituteIndividualDominant
        esriSymbolSubstituteIndividualSubordinate
    End Enum

#Region "Layer interfaces"
    Public Interface ILayer
        Property Name As String
        Property Visible As Boolean
        ReadOnly Property Valid As Boolean
        Property MinimumScale As Double
        Property MaximumScale As Double
        ReadOnly Property AreaOfInterest As IEnvelope
        Property ShowTips As Boolean
        Property SpatialReference As ISpatialReference
        Sub Draw(drawPhase As esriDrawPhase, display As IDisplay, trackCancel As ITrackCancel)
    End Interface

    Public Interface ICompositeLayer
        ReadOnly Property Count As Integer
        ReadOnly Property Layer(index As Integer) As ILayer
    End Interface

    Public Interface IGroupLayer
        Property Expanded As Boolean
        Sub Add(layer As ILayer)
    End Interface

    Public Interface IEnumLayer
        Sub Reset()
        Function [Next]() As ILayer
    End Interface

    Public Interface IFeatureLayer
        Inherits ILayer
        Property FeatureClass As IFeatureClass
        Property DisplayField As String
        Function Search(queryFilter As IQueryFilter, recycling As Boolean) As IFeatureCursor
    End Interface

    Public Interface IFeatureLayer2
        Inherits IFeatureLayer
        ReadOnly Property ShapeType As esriGeometryType
        Property ScaleSymbols As Boolean
    End Interface

    Public Interface IGeoFeatureLayer
        Inherits IFeatureLayer
        Property Renderer As IFeatureRenderer
        Property DisplayAnnotation As Boolean
        Property AnnotationProperties As IAnnotateLayerPropertiesCollection
        ReadOnly Property DisplayFeatureClass As IFeatureClass
        Function SearchDisplayFeatures(queryFilter As IQueryFilter, recycling As Boolean) As IFeatureCursor
    End Interface

    Public Interface ILayerFields
        ReadOnly Property FieldCount As Integer
        ReadOnly Property Field(index As Integer) As IField
        ReadOnly Property FieldInfo(index As Integer) As IFieldInfo
        Function FindField(fieldName As String) As Integer
    End Interface

    Public Interface IFieldInfoSet
        Sub Add(fieldName As String, fieldInfo As IFieldInfo)
        ReadOnly Property Count As Integer
        ReadOnly Property FieldName(index As Integer) As String
        ReadOnly Property FieldInfo(index As Integer) As IFieldInfo
        Function Find(fieldName As String) As IFieldInfo
    End Interface

    Public Interface IOrderedLayerFields
        ReadOnly Property FieldInfos As IFieldInfoSet
        Sub SetFieldOrder(fieldInfoSet As IFieldInfoSet)
    End Interface

    Public Interface IDisplayTable
        ReadOnly Property DisplayTable As ITable
        Function SearchDisplayTable(queryFilter As IQueryFilter, recycling As Boolean) As ICursor
        Function SelectDisplayTable(queryFilter As IQueryFilter, selType As esriSelectionType, selOption As esriSelectionOption, selectionContainer As IWorkspace) As ISelectionSet
    End Interface

    Public Interface IDisplayRelationshipClass
        ReadOnly Property RelationshipClass As IRelationshipClass
        ReadOnly Property JoinType As esriJoinType
    End Interface

    Public Interface IRelationshipClassCollection
        ReadOnly Property RelationshipClasses As IEnumRelationshipClass
    End Interface

    Public Interface IFeatureLayerDefinition2
        Property DefinitionExpression As String
    End Interface

    Public Interface IDataExclusion
        Property ShowExclusionClass As Boolean
        Property ExclusionClause As String
        Property ExclusionSymbol As ISymbol
    End Interface

    Public Interface IDisplayExpressionProperties
        Property Expression As String
    End Interface

    Public Interface IDisplayString
        Property ExpressionProperties As IDisplayExpressionProperties
        Function FindDisplayString(pObject As IObject) As String
    End Interface

    Public Interface IFeatureSelection
        Property SelectionSet As ISelectionSet
    End Interface

    Public Interface IHotlinkContainer
        Property HotlinkField As String
        Property HotlinkType As esriHyperlinkType
    End Interface

    Public Interface IHyperlinkContainer
        ReadOnly Property HyperlinkCount As Integer
    End Interface

    Public Interface IHTMLPopupInfo
        Property HTMLPopupEnabled As Boolean
        Property HTMLPresentationStyle As esriHTMLPopupStyle
        Property HTMLHideFieldNameColumn As Boolean
    End Interface

    Public Interface ILayerGeneralProperties
        Property LayerDescription As String
    End Interface

    Public Interface ILayerEffects
        ReadOnly Property SupportsTransparency As Boolean
        Property Transparency As Short
    End Interface

    Public Interface ILayerExtensions
        ReadOnly Property ExtensionCount As Integer
        ReadOnly Property Extension(index As Integer) As Object
    End Interface

    Public Interface IServerLayerExtension
        ReadOnly Property ServerProperties As IPropertySet
    End Interface

    Public Interface IRasterLayer
        Inherits ILayer
        ReadOnly Property FilePath As String
        ReadOnly Property Raster As IRaster
        Property Renderer As IRasterRenderer
        Sub CreateFromDataset(rasterDataset As IRasterDataset)
        Sub CreateFromRaster(raster As IRaster)
    End Interface

    Public Interface IRasterCatalogTable
        ReadOnly Property Size As Integer
        ReadOnly Property OID(index As Integer) As Integer
        ReadOnly Property RasterDataset(oid As Integer) As IRasterDataset
        ReadOnly Property RasterName(index As Integer) As String
    End Interface

    Public Interface IRasterCatalogLayer
        Inherits ILayer
        ReadOnly Property CatalogTable As IRasterCatalogTable
        Property Renderer As IRasterRenderer
    End Interface

    Public Interface IGdbRasterCatalogLayer
        ReadOnly Property Renderers As IArray
        ReadOnly Property RendererUsage As Boolean()
    End Interface

    Public Interface IRasterLayerExport
        Property RasterLayer As IRasterLayer
        Property SpatialReference As ISpatialReference
        Property Extent As IEnvelope
        Property Force2RGB As Boolean
        Sub SetSize(width As Integer, height As Integer)
        Function Export(workspace As IWorkspace, name As String, format As String) As IRasterDataset
    End Interface

    Public Interface IRasterLayerExport2
        Inherits IRasterLayerExport
        Property StorageDef As IRasterStorageDef
    End Interface

    Public Interface IImageServerLayer
    End Interface

    Public Interface IMosaicLayer
    End Interface

    Public Interface IWMSGroupLayer
        Property Expanded As Boolean
    End Interface

    Public Interface IWMSLayer
        ReadOnly Property WMSLayerDescription As IWMSLayerDescription
        ReadOnly Property WMSServiceDescription As IWMSServiceDescription
    End Interface

    Public Interface IWMSMapLayer
    End Interface

    Public Interface IWMTSLayer
        ReadOnly Property WMTSLayerDescription As IWMTSLayerDescription
        ReadOnly Property WMTSServiceDescription As IWMTSServiceDescription
    End Interface

    Public Interface IIMSMapLayer
    End Interface

    Public Interface IIMSSubLayer
    End Interface

    Public Interface IMapServerLayer
    End Interface

    Public Interface IMapServerSublayer
    End Interface

    Public Interface IBasemapLayer
    End Interface

    Public Interface IBasemapSubLayer
        ReadOnly Property Layer As ILayer
    End Interface

    Public Interface IRasterBasemapLayer
    End Interface

    Public Interface IAnnotationLayer
    End Interface

    Public Interface IAnnotationSublayer
        ReadOnly Property Parent As IAnnotationLayer
        ReadOnly Property AnnotationClassID As Integer
    End Interface

    Public Interface ICoverageAnnotationLayer
    End Interface

    Public Interface IFDOGraphicsLayer
    End Interface

    Public Interface IAnnoClass
        ReadOnly Property ReferenceScale As Double
    End Interface

    Public Interface IAnnotationFeature
        Property Annotation As IElement
    End Interface

    Public Interface IDimensionLayer
    End Interface

    Public Interface ITinLayer
    End Interface

    Public Interface ITerrainLayer
    End Interface

    Public Interface ITopologyLayer
    End Interface

    Public Interface IGraphicsLayer
        Property AssociatedLayer As ILayer
        Property UseAssociatedLayerVisibility As Boolean
    End Interface

    Public Interface IGraphicsLayerScale
        Property ReferenceScale As Double
    End Interface

    Public Interface ISymbolSubstitution
        Property SubstituteType As esriSymbolSubstituteType
        Property MassColor As IColor
        Property SubstituteSymbolCollection As ISymbolCollection
    End Interface

    Public Interface IStandaloneTableCollection
        ReadOnly Property StandaloneTableCount As Integer
        ReadOnly Property StandaloneTable(index As Integer) As ITable
    End Interface

    Public Interface ITableProperty
        Property FeatureLayer As IFeatureLayer
        Property FieldOrder As String
    End Interface

    Public Interface IEnumTableProperties
        Sub Reset()
        Function [Next]() As ITableProperty
    End Interface

    Public Interface ITableProperties
        ReadOnly Property IEnumTableProperties As IEnumTableProperties
    End Interface
#End Region

#Region "Map, document and bookmark interfaces"
    Public Interface IMap
        Property Name As String
        Property Description As String
        ReadOnly Property LayerCount As Integer
        ReadOnly Property Layer(index As Integer) As ILayer
        ReadOnly Property Layers(Optional uid As Object = Nothing, Optional recursive As Boolean = False) As IEnumLayer
        Sub AddLayer(layer As ILayer)
        Property MapUnits As esriUnits
        Property DistanceUnits As esriUnits
        Property MapScale As Double
        Property ReferenceScale As Double
        Property SpatialReference As ISpatialReference
        Property ClipGeometry As IGeometry
        Property AnnotationEngine As IAnnotateMap
        ReadOnly Property BasicGraphicsLayer As IGraphicsLayer
    End Interface

    Public Interface IActiveView
        Property Extent As IEnvelope
        Property FullExtent As IEnvelope
        ReadOnly Property ScreenDisplay As IScreenDisplay
        ReadOnly Property FocusMap As IMap
    End Interface

    Public Interface IMapClipOptions
        Property ClipFilter As Object
    End Interface

    Public Interface IMapOverposter
        ReadOnly Property OverposterProperties As IOverposterProperties
    End Interface

    Public Interface IOverposterProperties
    End Interface

    Public Interface IPageLayout
    End Interface

    Public Interface IMapDocument
        ReadOnly Property DocumentFilename As String
        ReadOnly Property PageLayout As IPageLayout
    End Interface

    Public Interface IDocumentInfo
        Property Comments As String
        Property Author As String
        Property HyperlinkBase As String
    End Interface

    Public Interface IDocumentInfo2
        Property Credits As String
    End Interface

    Public Interface ISpatialBookmark
        Property Name As String
    End Interface

    Public Interface IAOIBookmark
        Inherits ISpatialBookmark
        Property Location As IEnvelope
    End Interface

    Public Interface IEnumSpatialBookmark
        Sub Reset()
        Function [Next]() As ISpatialBookmark
    End Interface

    Public Interface IMapBookmarks
        ReadOnly Property Bookmarks As IEnumSpatialBookmark
    End Interface
#End Region

#Region "Element interfaces"
    Public Interface IGraphicsContainer
        Sub Reset()
        Function [Next]() As IElement
        Function FindFrame(frameObject As Object) As Object
    End Interface

    Public Interface IElement
        Property Geometry As IGeometry
        Property Locked As Boolean
        Sub QueryBounds(display As IDisplay, bounds As IEnvelope)
    End Interface

    Public Interface IElementProperties
        Property Name As String
    End Interface

    Public Interface ITextElement
        Property Symbol As ITextSymbol
        Property Text As String
    End Interface

    Public Interface IParagraphTextElement
    End Interface

    Public Interface IGroupElement
        ReadOnly Property ElementCount As Integer
        ReadOnly Property Element(index As Integer) As IElement
    End Interface

    Public Interface IBackground
    End Interface

    Public Interface IBorder
    End Interface

    Public Interface IFrameProperties
        Property Background As IBackground
        Property Border As IBorder
    End Interface

    Public Interface ISymbolBackground
        Inherits IBackground
        Property FillSymbol As IFillSymbol
    End Interface

    Public Interface ISymbolBorder
        Inherits IBorder
        Property LineSymbol As ILineSymbol
    End Interface

    Public Interface IFillShapeElement
        Property Symbol As IFillSymbol
    End Interface

    Public Interface ICircleElement
    End Interface

    Public Interface IRectangleElement
    End Interface

    Public Interface IEllipseElement
    End Interface

    Public Interface IPolygonElement
    End Interface

    Public Interface ILineElement
        Property Symbol As ILineSymbol
    End Interface

    Public Interface IMarkerElement
        Property Symbol As IMarkerSymbol
    End Interface

    Public Interface IPictureElement
    End Interface

    Public Interface IPictureElement3
        ReadOnly Property Handle As Integer
        Property SavePictureInDocument As Boolean
    End Interface

    Public Interface IPictureElement4
        ReadOnly Property Path As String
    End Interface

    Public Interface ISymbolCollectionElement
        ReadOnly Property SymbolID As Integer
        ReadOnly Property OverriddenProperties As Integer
    End Interface
#End Region

#Region "Labelling interfaces"
    Public Interface IAnnotateMap
    End Interface

    Public Interface IAnnotateMap2
        Sub Label(overposterProperties As IOverposterProperties, annotateMapProperties As IAnnotateMapProperties, map As IMap, trackCancel As ITrackCancel)
    End Interface

    Public Interface IAnnotateMapProperties
        Property AnnotateLayerPropertiesCollection As IAnnotateLayerPropertiesCollection
    End Interface

    Public Interface IAnnotateLayerProperties
        Property DisplayAnnotation As Boolean
        Property FeatureLayer As IFeatureLayer
        Property LabelWhichFeatures As esriLabelWhichFeatures
        Property Extent As IEnvelope
        Property AnnotationMinimumScale As Double
        Property AnnotationMaximumScale As Double
    End Interface

    Public Interface IAnnotateLayerPropertiesCollection
        ReadOnly Property Count As Integer
        Sub Add(item As IAnnotateLayerProperties)
        Sub QueryItem(index As Integer, ByRef item As IAnnotateLayerProperties, ByRef placedElements As IElementCollection, ByRef unplacedElements As IElementCollection)
    End Interface

    Public Interface IElementCollection
        ReadOnly Property Count As Integer
        Sub QueryItem(index As Integer, ByRef element As IElement, ByRef linkedFeatureID As Integer)
    End Interface
#End Region

#Region "Layers"
    Friend Module CartoShared
        ''' <summary>A new envelope holding both; Nothing or empty envelopes are left out (Union(Nothing, e) copies e).</summary>
        Friend Function Union(a As IEnvelope, b As IEnvelope) As IEnvelope
            If b Is Nothing OrElse b.IsEmpty Then Return a
            Dim result As IEnvelope = New EnvelopeClass
            Dim hasA As Boolean = a IsNot Nothing AndAlso Not a.IsEmpty
            result.XMin = If(hasA, Math.Min(a.XMin, b.XMin), b.XMin)
            result.YMin = If(hasA, Math.Min(a.YMin, b.YMin), b.YMin)
            result.XMax = If(hasA, Math.Max(a.XMax, b.XMax), b.XMax)
            result.YMax = If(hasA, Math.Max(a.YMax, b.YMax), b.YMax)
            Return result
        End Function

        Friend Function UnionOfLayers(layers As IEnumerable(Of ILayer)) As IEnvelope
            Dim result As IEnvelope = Nothing
            For Each layer As ILayer In layers
                result = Union(result, layer.AreaOfInterest)
            Next
            Return result
        End Function
    End Module

    ''' <summary>What every layer of this stand-in shares: name, visibility, scale range, transparency.</summary>
    Public MustInherit Class BaseLayer
        Implements ILayer, ILayerEffects, ILayerGeneralProperties
        Private _areaOfInterest As IEnvelope

        Public Property Name As String = String.Empty Implements ILayer.Name
        Public Property Visible As Boolean = True Implements ILayer.Visible
        Public Property MinimumScale As Double Implements ILayer.MinimumScale
        Public Property MaximumScale As Double Implements ILayer.MaximumScale
        Public Property ShowTips As Boolean Implements ILayer.ShowTips
        Public Property SpatialReference As ISpatialReference Implements ILayer.SpatialReference
        Public Property Transparency As Short Implements ILayerEffects.Transparency
        Public Property LayerDescription As String = String.Empty Implements ILayerGeneralProperties.LayerDescription

        ''' <summary>
        ''' Every layer that does not override this reports True, including group, basemap, WMS,
        ''' WMTS, graphics and annotation sublayers; an ArcObjects layer reports False when its data
        ''' source cannot be reached.
        ''' </summary>
        Public Overridable ReadOnly Property Valid As Boolean Implements ILayer.Valid
            Get
                Return True
            End Get
        End Property

        ''' <summary>The extent that was set, else the one the layer's data gives.</summary>
        Public Property AreaOfInterest As IEnvelope Implements ILayer.AreaOfInterest
            Get
                Return If(Union(Nothing, _areaOfInterest), DataExtent())
            End Get
            Set(value As IEnvelope)
                _areaOfInterest = value
            End Set
        End Property

        Protected Overridable Function DataExtent() As IEnvelope
            Return Nothing
        End Function

        Public ReadOnly Property SupportsTransparency As Boolean Implements ILayerEffects.SupportsTransparency
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The body is empty in this stub: nothing is drawn, and the phase, display and cancel
        ''' tracker are ignored. An ArcObjects layer draws its content into the display for the
        ''' given phase.
        ''' </summary>
        Public Sub Draw(drawPhase As esriDrawPhase, display As IDisplay, trackCancel As ITrackCancel) Implements ILayer.Draw
        End Sub
    End Class

    ''' <summary>A feature layer over an in-memory feature class (set FeatureClass; Renderer for the symbology).</summary>
    Public Class FeatureLayerClass
        Inherits BaseLayer
        Implements IFeatureLayer2, IGeoFeatureLayer, IGeoDataset, IDataset, ITable, ILayerFields, IOrderedLayerFields, IDisplayTable,
            IDisplayRelationshipClass, IRelationshipClassCollection, IFeatureLayerDefinition2, IDisplayString, IFeatureSelection,
            IHotlinkContainer, IHTMLPopupInfo, ILegendInfo
        Private ReadOnly _fieldInfos As New Dictionary(Of String, IFieldInfo)(StringComparer.OrdinalIgnoreCase)
        Private _fieldOrder As IFieldInfoSet
        Private _expressionProperties As IDisplayExpressionProperties
        Private _selectionSet As ISelectionSet

        Public Property FeatureClass As IFeatureClass Implements IFeatureLayer.FeatureClass
        Public Property DisplayField As String = String.Empty Implements IFeatureLayer.DisplayField
        Public Property ScaleSymbols As Boolean = True Implements IFeatureLayer2.ScaleSymbols
        Public Property Renderer As IFeatureRenderer Implements IGeoFeatureLayer.Renderer
        Public Property DisplayAnnotation As Boolean Implements IGeoFeatureLayer.DisplayAnnotation
        Public Property AnnotationProperties As IAnnotateLayerPropertiesCollection = New AnnotateLayerPropertiesCollectionClass Implements IGeoFeatureLayer.AnnotationProperties
        Public Property DefinitionExpression As String = String.Empty Implements IFeatureLayerDefinition2.DefinitionExpression
        Public Property RelationshipClass As IRelationshipClass Implements IDisplayRelationshipClass.RelationshipClass
        Public Property JoinType As esriJoinType Implements IDisplayRelationshipClass.JoinType
        Public ReadOnly Property Relates As New List(Of IRelationshipClass)
        Public Property HotlinkField As String = String.Empty Implements IHotlinkContainer.HotlinkField
        Public Property HotlinkType As esriHyperlinkType Implements IHotlinkContainer.HotlinkType
        Public Property HTMLPopupEnabled As Boolean Implements IHTMLPopupInfo.HTMLPopupEnabled
        Public Property HTMLPresentationStyle As esriHTMLPopupStyle Implements IHTMLPopupInfo.HTMLPresentationStyle
        Public Property HTMLHideFieldNameColumn As Boolean Implements IHTMLPopupInfo.HTMLHideFieldNameColumn

        Public Overrides ReadOnly Property Valid As Boolean
            Get
                Return FeatureClass IsNot Nothing
            End Get
        End Property

        Private ReadOnly Property Table As ITable
            Get
                Return DirectCast(FeatureClass, ITable)
            End Get
        End Property

        ''' <summary>Runs a query with the definition expression joined to the filter's where clause.</summary>
        Private Function WithDefinition(Of T)(queryFilter As IQueryFilter, query As Func(Of IQueryFilter, T)) As T
            If String.IsNullOrEmpty(DefinitionExpression) Then Return query(queryFilter)
            If queryFilter Is Nothing Then Return query(New QueryFilterClass With {.WhereClause = DefinitionExpression})
            Dim where As String = queryFilter.WhereClause
            queryFilter.WhereClause = If(String.IsNullOrEmpty(where), DefinitionExpression, "(" & DefinitionExpression & ") AND (" & where & ")")
            Try
                Return query(queryFilter)
            Finally
                queryFilter.WhereClause = where
            End Try
        End Function

        Protected Overrides Function DataExtent() As IEnvelope
            If FeatureClass Is Nothing Then Return Nothing
            Dim result As IEnvelope = Nothing
            Dim cursor As IFeatureCursor = FeatureClass.Search(Nothing, False)
            Dim feature As IFeature = cursor.NextFeature()
            While feature IsNot Nothing
                If feature.Shape IsNot Nothing AndAlso Not feature.Shape.IsEmpty Then result = Union(result, feature.Shape.Envelope)
                feature = cursor.NextFeature()
            End While
            Return result
        End Function

        Public Function Search(queryFilter As IQueryFilter, recycling As Boolean) As IFeatureCursor Implements IFeatureLayer.Search, IGeoFeatureLayer.SearchDisplayFeatures
            Return WithDefinition(queryFilter, Function(f) FeatureClass.Search(f, recycling))
        End Function

        Public ReadOnly Property ShapeType As esriGeometryType Implements IFeatureLayer2.ShapeType
            Get
                Return FeatureClass.ShapeType
            End Get
        End Property

        Public ReadOnly Property DisplayFeatureClass As IFeatureClass Implements IGeoFeatureLayer.DisplayFeatureClass
            Get
                Return FeatureClass
            End Get
        End Property

        Private ReadOnly Property DatasetSpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return If(SpatialReference, TryCast(FeatureClass, IGeoDataset)?.SpatialReference)
            End Get
        End Property

#Region "Table and fields"
        Private ReadOnly Property Dataset As IDataset
            Get
                Return DirectCast(FeatureClass, IDataset)
            End Get
        End Property

        Private ReadOnly Property DatasetName As String Implements IDataset.Name, IDataset.BrowseName
            Get
                Return Dataset.BrowseName
            End Get
        End Property

        Private ReadOnly Property FullName As IDatasetName2 Implements IDataset.FullName
            Get
                Return Dataset.FullName
            End Get
        End Property

        Private ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return Dataset.Workspace
            End Get
        End Property

        Public ReadOnly Property Fields As IFields Implements IClass.Fields
            Get
                Return FeatureClass.Fields
            End Get
        End Property

        Public Function FindField(fieldName As String) As Integer Implements IClass.FindField, ILayerFields.FindField
            If FeatureClass Is Nothing Then Return -1
            Return FeatureClass.Fields.FindField(fieldName)
        End Function

        Public ReadOnly Property HasOID As Boolean Implements IClass.HasOID
            Get
                Return FeatureClass.HasOID
            End Get
        End Property

        Public ReadOnly Property OIDFieldName As String Implements IClass.OIDFieldName
            Get
                Return FeatureClass.OIDFieldName
            End Get
        End Property

        Public ReadOnly Property Extension As Object Implements IClass.Extension
            Get
                Return FeatureClass.Extension
            End Get
        End Property

        Public ReadOnly Property CLSID As UID Implements IClass.CLSID
            Get
                Return FeatureClass.CLSID
            End Get
        End Property

        Public Function RowCount(queryFilter As IQueryFilter) As Integer Implements ITable.RowCount
            Return WithDefinition(queryFilter, Function(f) Table.RowCount(f))
        End Function

        Public Function SearchDisplayTable(queryFilter As IQueryFilter, recycling As Boolean) As ICursor Implements ITable.Search, IDisplayTable.SearchDisplayTable
            Return WithDefinition(queryFilter, Function(f) Table.Search(f, recycling))
        End Function

        Public Function SelectDisplayTable(queryFilter As IQueryFilter, selType As esriSelectionType, selOption As esriSelectionOption, selectionContainer As IWorkspace) As ISelectionSet Implements ITable.Select, IDisplayTable.SelectDisplayTable
            Return WithDefinition(queryFilter, Function(f) Table.Select(f, selType, selOption, selectionContainer))
        End Function

        Public Function GetRow(oid As Integer) As IRow Implements ITable.GetRow
            Return Table.GetRow(oid)
        End Function

        ''' <summary>The feature class, or the join (a RelQueryTable) set here.</summary>
        Public Property DisplayTable As ITable Implements IDisplayTable.DisplayTable
            Get
                Return If(_joinTable, Table)
            End Get
            Set(value As ITable)
                _joinTable = value
            End Set
        End Property
        Private _joinTable As ITable

        Public ReadOnly Property FieldCount As Integer Implements ILayerFields.FieldCount
            Get
                Return If(FeatureClass Is Nothing, 0, FeatureClass.Fields.FieldCount)
            End Get
        End Property

        Public ReadOnly Property Field(index As Integer) As IField Implements ILayerFields.Field
            Get
                Return FeatureClass.Fields.Field(index)
            End Get
        End Property

        ''' <summary>Per field: alias from the field (else its name), visible.</summary>
        Public ReadOnly Property FieldInfo(index As Integer) As IFieldInfo Implements ILayerFields.FieldInfo
            Get
                Dim objField As IField = Field(index)
                If Not _fieldInfos.ContainsKey(objField.Name) Then
                    _fieldInfos(objField.Name) = New FieldInfoClass With {.Alias = If(String.IsNullOrEmpty(objField.AliasName), objField.Name, objField.AliasName)}
                End If
                Return _fieldInfos(objField.Name)
            End Get
        End Property

        Public ReadOnly Property FieldInfos As IFieldInfoSet Implements IOrderedLayerFields.FieldInfos
            Get
                If _fieldOrder IsNot Nothing Then Return _fieldOrder
                Dim result As New FieldInfoSetClass
                For i As Integer = 0 To FieldCount - 1
                    result.Add(Field(i).Name, FieldInfo(i))
                Next
                Return result
            End Get
        End Property

        Public Sub SetFieldOrder(fieldInfoSet As IFieldInfoSet) Implements IOrderedLayerFields.SetFieldOrder
            _fieldOrder = fieldInfoSet
        End Sub
#End Region

        Public ReadOnly Property RelationshipClasses As IEnumRelationshipClass Implements IRelationshipClassCollection.RelationshipClasses
            Get
                Return New EnumRelationshipClass(Relates)
            End Get
        End Property

        ''' <summary>Defaults to the display field as "[field]".</summary>
        Public Property ExpressionProperties As IDisplayExpressionProperties Implements IDisplayString.ExpressionProperties
            Get
                Return If(_expressionProperties, New DisplayExpressionPropertiesClass With {.Expression = "[" & DisplayField & "]"})
            End Get
            Set(value As IDisplayExpressionProperties)
                _expressionProperties = value
            End Set
        End Property

        ''' <summary>The expression with each [field] replaced by the object's value.</summary>
        Public Function FindDisplayString(pObject As IObject) As String Implements IDisplayString.FindDisplayString
            Dim row As IRow = TryCast(pObject, IRow)
            If row Is Nothing Then Return String.Empty
            Return Regex.Replace(ExpressionProperties.Expression, "\[([^\]]+)\]",
                Function(m)
                    Dim index As Integer = row.Fields.FindField(m.Groups(1).Value)
                    Return If(index = -1, m.Value, Convert.ToString(row.Value(index)))
                End Function)
        End Function

        ''' <summary>Empty until set.</summary>
        Public Property SelectionSet As ISelectionSet Implements IFeatureSelection.SelectionSet
            Get
                If _selectionSet Is Nothing Then _selectionSet = Table.Select(New QueryFilterClass With {.WhereClause = "1 = 0"}, esriSelectionType.esriSelectionTypeHybrid, esriSelectionOption.esriSelectionOptionNormal, Nothing)
                Return _selectionSet
            End Get
            Set(value As ISelectionSet)
                _selectionSet = value
            End Set
        End Property

        Public ReadOnly Property LegendGroupCount As Integer Implements ILegendInfo.LegendGroupCount
            Get
                Dim info As ILegendInfo = TryCast(Renderer, ILegendInfo)
                Return If(info Is Nothing, 0, info.LegendGroupCount)
            End Get
        End Property

        Public ReadOnly Property LegendGroup(index As Integer) As ILegendGroup Implements ILegendInfo.LegendGroup
            Get
                Return DirectCast(Renderer, ILegendInfo).LegendGroup(index)
            End Get
        End Property
    End Class

    Public Class FeatureLayer
        Inherits FeatureLayerClass
    End Class

    Public Class FieldInfoClass
        Implements IFieldInfo
        Public Property [Alias] As String = String.Empty Implements IFieldInfo.Alias
        Public Property Visible As Boolean = True Implements IFieldInfo.Visible
        Public Property NumberFormat As INumberFormat = New NumericFormatClass Implements IFieldInfo.NumberFormat
    End Class

    Public Class FieldInfoSetClass
        Implements IFieldInfoSet
        Private ReadOnly _names As New List(Of String)
        Private ReadOnly _infos As New List(Of IFieldInfo)

        Public Sub Add(fieldName As String, fieldInfo As IFieldInfo) Implements IFieldInfoSet.Add
            _names.Add(fieldName)
            _infos.Add(fieldInfo)
        End Sub

        Public ReadOnly Property Count As Integer Implements IFieldInfoSet.Count
            Get
                Return _names.Count
            End Get
        End Property

        Public ReadOnly Property FieldName(index As Integer) As String Implements IFieldInfoSet.FieldName
            Get
                Return _names(index)
            End Get
        End Property

        Public ReadOnly Property FieldInfo(index As Integer) As IFieldInfo Implements IFieldInfoSet.FieldInfo
            Get
                Return _infos(index)
            End Get
        End Property

        Public Function Find(fieldName As String) As IFieldInfo Implements IFieldInfoSet.Find
            Dim index As Integer = _names.FindIndex(Function(n) String.Equals(n, fieldName, StringComparison.OrdinalIgnoreCase))
            Return If(index = -1, Nothing, _infos(index))
        End Function
    End Class

    Public Class DisplayExpressionPropertiesClass
        Implements IDisplayExpressionProperties
        Public Property Expression As String = String.Empty Implements IDisplayExpressionProperties.Expression
    End Class

    Public Class TablePropertyClass
        Implements ITableProperty
        Public Property FeatureLayer As IFeatureLayer Implements ITableProperty.FeatureLayer
        Public Property FieldOrder As String = String.Empty Implements ITableProperty.FieldOrder
    End Class

    ''' <summary>A group of layers (Add); its extent is that of its layers.</summary>
    Public Class GroupLayer
        Inherits BaseLayer
        Implements ICompositeLayer, IGroupLayer
        Private ReadOnly _layers As New List(Of ILayer)

        Public Property Expanded As Boolean Implements IGroupLayer.Expanded

        Public Sub Add(layer As ILayer) Implements IGroupLayer.Add
            _layers.Add(layer)
        End Sub

        Public ReadOnly Property Count As Integer Implements ICompositeLayer.Count
            Get
                Return _layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(index As Integer) As ILayer Implements ICompositeLayer.Layer
            Get
                Return _layers(index)
            End Get
        End Property

        Protected Overrides Function DataExtent() As IEnvelope
            Return UnionOfLayers(_layers)
        End Function
    End Class

    ''' <summary>The map's basemap: a group of basemap sublayers (Add).</summary>
    Public Class BasemapLayer
        Inherits GroupLayer
        Implements IBasemapLayer
    End Class

    ''' <summary>A sublayer of a basemap, named as the tiled layer it holds.</summary>
    Public Class BasemapSubLayer
        Inherits BaseLayer
        Implements IBasemapSubLayer
        Public Sub New(layer As ILayer)
            Me.Layer = layer
            Name = layer.Name
        End Sub
        Public ReadOnly Property Layer As ILayer Implements IBasemapSubLayer.Layer
    End Class

    ''' <summary>One layer of a WMS service, as its two descriptions tell.</summary>
    Public Class WMSLayerClass
        Inherits BaseLayer
        Implements IWMSLayer
        Public Property WMSLayerDescription As IWMSLayerDescription Implements IWMSLayer.WMSLayerDescription
        Public Property WMSServiceDescription As IWMSServiceDescription Implements IWMSLayer.WMSServiceDescription
    End Class

    ''' <summary>One layer of a WMTS service, as its two descriptions tell.</summary>
    Public Class WMTSLayerClass
        Inherits BaseLayer
        Implements IWMTSLayer
        Public Property WMTSLayerDescription As IWMTSLayerDescription Implements IWMTSLayer.WMTSLayerDescription
        Public Property WMTSServiceDescription As IWMTSServiceDescription Implements IWMTSLayer.WMTSServiceDescription
    End Class

    ''' <summary>A geodatabase annotation layer over an AnnotationFeatureClass; AddClass adds an annotation class as a sublayer.</summary>
    Public Class FDOGraphicsLayerClass
        Inherits FeatureLayerClass
        Implements IAnnotationLayer, IFDOGraphicsLayer, ICompositeLayer
        Private ReadOnly _classes As New List(Of ILayer)

        Public Sub AddClass(name As String, classID As Integer)
            _classes.Add(New AnnotationSublayerClass With {.Name = name, .Parent = Me, .AnnotationClassID = classID})
        End Sub

        Public ReadOnly Property Count As Integer Implements ICompositeLayer.Count
            Get
                Return _classes.Count
            End Get
        End Property

        Public ReadOnly Property Layer(index As Integer) As ILayer Implements ICompositeLayer.Layer
            Get
                Return _classes(index)
            End Get
        End Property
    End Class

    Public Class AnnotationSublayerClass
        Inherits BaseLayer
        Implements IAnnotationSublayer
        Public Property Parent As IAnnotationLayer Implements IAnnotationSublayer.Parent
        Public Property AnnotationClassID As Integer Implements IAnnotationSublayer.AnnotationClassID
    End Class

    ''' <summary>Annotation features (AddAnnotation): each holds an element, its class ID and Status 0; the shape is the element's envelope.</summary>
    Public Class AnnotationFeatureClass
        Inherits FeatureClass

        ''' <summary>
        ''' Only AnnotationClassID and Status are added. ArcObjects annotation feature classes also
        ''' carry fields such as TextString and FontName, so code that looks for those finds no such
        ''' field here.
        ''' </summary>
        Public Sub New(name As String)
            MyBase.New(name, esriGeometryType.esriGeometryPolygon)
            AddField(New Field With {.Name = "AnnotationClassID", .Type = esriFieldType.esriFieldTypeInteger})
            AddField(New Field With {.Name = "Status", .Type = esriFieldType.esriFieldTypeInteger})
        End Sub

        Public Sub AddAnnotation(element As IElement, Optional classID As Integer = 0)
            ' The shape is just the envelope of the element's geometry, not the outline of the
            ' drawn text as in ArcObjects. Status 0 is the placed status there, so every
            ' annotation added here counts as placed.
            Dim feature As New AnnotationFeature(Me, Rows.Count + 1) With {.Annotation = element, .Shape = element.Geometry.Envelope}
            feature.Value(FindField("AnnotationClassID")) = classID
            feature.Value(FindField("Status")) = 0
            feature.Store()
        End Sub
    End Class

    Friend Class AnnotationFeature
        Inherits Feature
        Implements IAnnotationFeature
        Public Property Annotation As IElement Implements IAnnotationFeature.Annotation

        Friend Sub New(owner As Table, oid As Integer)
            MyBase.New(owner, oid)
        End Sub
    End Class

    ''' <summary>A raster layer over a file (CreateFromFilePath) or a raster dataset; set Raster, AreaOfInterest and Renderer as needed.</summary>
    Public Class RasterLayerClass
        Inherits BaseLayer
        Implements IRasterLayer, IDataset, ILegendInfo, IGeoDataset
        Private _dataset As IRasterDataset
        Private _filePath As String = String.Empty

        Public Property Raster As IRaster Implements IRasterLayer.Raster
        Public Property Renderer As IRasterRenderer Implements IRasterLayer.Renderer

        Private ReadOnly Property DatasetSpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return SpatialReference
            End Get
        End Property

        ''' <summary>
        ''' Nothing is opened: only the path is kept and, when no name is set, the file name with
        ''' its extension. Raster therefore stays Nothing and AreaOfInterest stays Nothing until
        ''' set, whereas ArcObjects opens the raster dataset from the path.
        ''' </summary>
        Public Sub CreateFromFilePath(path As String)
            _filePath = path
            If String.IsNullOrEmpty(Name) Then Name = IO.Path.GetFileName(path)
        End Sub

        ''' <summary>
        ''' The dataset's CompleteName serves as the file path. Only a RasterDataset of this stub
        ''' also supplies raster, extent and spatial reference, while ArcObjects reads these from
        ''' any raster dataset.
        ''' </summary>
        Public Sub CreateFromDataset(rasterDataset As IRasterDataset) Implements IRasterLayer.CreateFromDataset
            _dataset = rasterDataset
            CreateFromFilePath(rasterDataset.CompleteName)
            Dim ds = TryCast(rasterDataset, RasterDataset)
            If ds IsNot Nothing Then Raster = ds.Raster : AreaOfInterest = ds.Extent : SpatialReference = ds.SpatialReference
        End Sub

        ''' <summary>
        ''' Only the raster is stored: name, file path, extent and spatial reference stay as they
        ''' were, while ArcObjects takes the layer's extent and spatial reference from the raster.
        ''' </summary>
        Public Sub CreateFromRaster(raster As IRaster) Implements IRasterLayer.CreateFromRaster
            Me.Raster = raster
        End Sub

        Public ReadOnly Property FilePath As String Implements IRasterLayer.FilePath
            Get
                Return _filePath
            End Get
        End Property

        Public Overrides ReadOnly Property Valid As Boolean
            Get
                Return Raster IsNot Nothing OrElse File.Exists(_filePath)
            End Get
        End Property

        Private ReadOnly Property DatasetName As String Implements IDataset.Name, IDataset.BrowseName
            Get
                Return Path.GetFileName(_filePath)
            End Get
        End Property

        Private ReadOnly Property FullName As IDatasetName2 Implements IDataset.FullName
            Get
                Return TryCast(_dataset, IDataset)?.FullName
            End Get
        End Property

        Private ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return If(TryCast(_dataset, IDataset)?.Workspace, New Workspace(If(String.IsNullOrEmpty(_filePath), String.Empty, Path.GetDirectoryName(_filePath))))
            End Get
        End Property

        Public ReadOnly Property LegendGroupCount As Integer Implements ILegendInfo.LegendGroupCount
            Get
                Dim info As ILegendInfo = TryCast(Renderer, ILegendInfo)
                Return If(info Is Nothing, 0, info.LegendGroupCount)
            End Get
        End Property

        Public ReadOnly Property LegendGroup(index As Integer) As ILegendGroup Implements ILegendInfo.LegendGroup
            Get
                Return DirectCast(Renderer, ILegendInfo).LegendGroup(index)
            End Get
        End Property
    End Class

    Public Class RasterLayer
        Inherits RasterLayerClass
    End Class

    ''' <summary>A raster catalog: one raster dataset per row (Datasets), the row index as OID.</summary>
    Public Class RasterCatalogLayerClass
        Inherits BaseLayer
        Implements IRasterCatalogLayer, IRasterCatalogTable
        Public ReadOnly Property Datasets As New List(Of IRasterDataset)
        Public Property Renderer As IRasterRenderer Implements IRasterCatalogLayer.Renderer

        Public ReadOnly Property CatalogTable As IRasterCatalogTable Implements IRasterCatalogLayer.CatalogTable
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Size As Integer Implements IRasterCatalogTable.Size
            Get
                Return Datasets.Count
            End Get
        End Property

        Public ReadOnly Property OID(index As Integer) As Integer Implements IRasterCatalogTable.OID
            Get
                Return index
            End Get
        End Property

        Public ReadOnly Property RasterDataset(oid As Integer) As IRasterDataset Implements IRasterCatalogTable.RasterDataset
            Get
                Return Datasets(oid)
            End Get
        End Property

        Public ReadOnly Property RasterName(index As Integer) As String Implements IRasterCatalogTable.RasterName
            Get
                Return Datasets(index).CompleteName
            End Get
        End Property

        Protected Overrides Function DataExtent() As IEnvelope
            Return Datasets.Aggregate(CType(Nothing, IEnvelope), Function(e, d) Union(e, TryCast(d, RasterDataset)?.Extent))
        End Function
    End Class

    ''' <summary>No raster engine: a layer's file is copied when it already has the asked format, else saved in it (png or jpg).</summary>
    Public Class RasterLayerExport
        Implements IRasterLayerExport
        Public Property RasterLayer As IRasterLayer Implements IRasterLayerExport.RasterLayer
        Public Property SpatialReference As ISpatialReference Implements IRasterLayerExport.SpatialReference
        Public Property Extent As IEnvelope Implements IRasterLayerExport.Extent
        Public Property Force2RGB As Boolean Implements IRasterLayerExport.Force2RGB

        ''' <summary>
        ''' The body is empty: width and height are ignored and the output keeps the source's pixel
        ''' size, whereas ArcObjects resamples the export to the given size.
        ''' </summary>
        Public Sub SetSize(width As Integer, height As Integer) Implements IRasterLayerExport.SetSize
        End Sub

        ''' <summary>
        ''' SpatialReference, Extent and Force2RGB are ignored, so nothing is reprojected, clipped
        ''' or converted to RGB. A format matching the source extension, e.g. "PNG" for a.png,
        ''' copies the bytes over any existing target. "jpg" is re-encoded as JPEG, and any other
        ''' format such as "TIFF" is written as PNG under the given name, where ArcObjects would
        ''' write the named format.
        ''' </summary>
        Public Function Export(workspace As IWorkspace, name As String, format As String) As IRasterDataset Implements IRasterLayerExport.Export
            Dim source As String = RasterLayer.FilePath
            If Not File.Exists(source) Then Return Nothing
            Dim target As String = Path.Combine(workspace.PathName, name)
            If String.Equals(Path.GetExtension(source).TrimStart("."c), format, StringComparison.OrdinalIgnoreCase) Then
                File.Copy(source, target, True)
            Else
                Using image As Drawing.Image = Drawing.Image.FromFile(source)
                    image.Save(target, If(format.ToLowerInvariant() = "jpg", Drawing.Imaging.ImageFormat.Jpeg, Drawing.Imaging.ImageFormat.Png))
                End Using
            End If
            Return New RasterDataset With {.CompleteName = target, .Format = format}
        End Function
    End Class
#End Region

#Region "Map"
    ''' <summary>A map: AddLayer, the layer list, units and scales; its extents come from the layers unless set.</summary>
    Public Class Map
        Implements IMap, IActiveView, IMapBookmarks, IMapClipOptions, IMapOverposter, IStandaloneTableCollection
        Private ReadOnly _layers As New List(Of ILayer)
        Private ReadOnly _bookmarks As New List(Of ISpatialBookmark)
        Private _extent As IEnvelope
        Private _fullExtent As IEnvelope
        Private _distanceUnits As esriUnits?

        Public Property Name As String = "Layers" Implements IMap.Name
        Public Property Description As String = String.Empty Implements IMap.Description
        Public Property MapUnits As esriUnits = esriUnits.esriUnknownUnits Implements IMap.MapUnits
        ''' <summary>
        ''' This is a plain stored value: setting it does not move Extent, and setting Extent does
        ''' not change it. In ArcObjects the scale follows from the visible extent and the display
        ''' size, so setting either changes the other.
        ''' </summary>
        Public Property MapScale As Double Implements IMap.MapScale
        Public Property ReferenceScale As Double Implements IMap.ReferenceScale
        Public Property SpatialReference As ISpatialReference Implements IMap.SpatialReference
        Public Property ClipGeometry As IGeometry Implements IMap.ClipGeometry
        Public Property AnnotationEngine As IAnnotateMap = New AnnotateMapClass Implements IMap.AnnotationEngine
        Public ReadOnly Property BasicGraphicsLayer As IGraphicsLayer = New CompositeGraphicsLayerClass With {.Name = "<Default>"} Implements IMap.BasicGraphicsLayer
        Public ReadOnly Property ScreenDisplay As IScreenDisplay = New ScreenDisplayClass Implements IActiveView.ScreenDisplay
        Public Property ClipFilter As Object Implements IMapClipOptions.ClipFilter
        ''' <summary>
        ''' This is never assigned, so it is always Nothing in this stub, whereas ArcObjects returns
        ''' the map's label placement settings.
        ''' </summary>
        Public ReadOnly Property OverposterProperties As IOverposterProperties Implements IMapOverposter.OverposterProperties
        Public ReadOnly Property StandaloneTables As New List(Of ITable)

        Public Sub AddLayer(layer As ILayer) Implements IMap.AddLayer
            _layers.Add(layer)
        End Sub

        Public ReadOnly Property LayerCount As Integer Implements IMap.LayerCount
            Get
                Return _layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(index As Integer) As ILayer Implements IMap.Layer
            Get
                Return _layers(index)
            End Get
        End Property

        ''' <summary>The map's layers in order; recursive also gives the layers inside groups, after their group.</summary>
        Public ReadOnly Property Layers(Optional uid As Object = Nothing, Optional recursive As Boolean = False) As IEnumLayer Implements IMap.Layers
            Get
                Dim items As New List(Of Object)
                AddLayers(items, _layers, recursive)
                Return New ItemEnumerator(items)
            End Get
        End Property

        Private Shared Sub AddLayers(items As List(Of Object), layers As IEnumerable(Of ILayer), recursive As Boolean)
            For Each item As ILayer In layers
                items.Add(item)
                Dim composite As ICompositeLayer = TryCast(item, ICompositeLayer)
                If recursive AndAlso composite IsNot Nothing Then AddLayers(items, Enumerable.Range(0, composite.Count).Select(Function(i) composite.Layer(i)), True)
            Next
        End Sub

        Public Property DistanceUnits As esriUnits Implements IMap.DistanceUnits
            Get
                Return If(_distanceUnits, MapUnits)
            End Get
            Set(value As esriUnits)
                _distanceUnits = value
            End Set
        End Property

        Public Property FullExtent As IEnvelope Implements IActiveView.FullExtent
            Get
                Return If(If(_fullExtent Is Nothing, UnionOfLayers(_layers), Union(Nothing, _fullExtent)), New EnvelopeClass)
            End Get
            Set(value As IEnvelope)
                _fullExtent = value
            End Set
        End Property

        Public Property Extent As IEnvelope Implements IActiveView.Extent
            Get
                Return If(Union(Nothing, _extent), FullExtent)
            End Get
            Set(value As IEnvelope)
                _extent = value
            End Set
        End Property

        Public ReadOnly Property FocusMap As IMap Implements IActiveView.FocusMap
            Get
                Return Me
            End Get
        End Property

        Public Sub AddBookmark(bookmark As ISpatialBookmark)
            _bookmarks.Add(bookmark)
        End Sub

        Public ReadOnly Property Bookmarks As IEnumSpatialBookmark Implements IMapBookmarks.Bookmarks
            Get
                Return New ItemEnumerator(_bookmarks)
            End Get
        End Property

        Public ReadOnly Property StandaloneTableCount As Integer Implements IStandaloneTableCollection.StandaloneTableCount
            Get
                Return StandaloneTables.Count
            End Get
        End Property

        Public ReadOnly Property StandaloneTable(index As Integer) As ITable Implements IStandaloneTableCollection.StandaloneTable
            Get
                Return StandaloneTables(index)
            End Get
        End Property
    End Class

    Friend Class ItemEnumerator
        Implements IEnumLayer, IEnumSpatialBookmark
        Private ReadOnly _items As List(Of Object)
        Private _position As Integer

        Friend Sub New(items As IEnumerable)
            _items = items.Cast(Of Object).ToList()
        End Sub

        Public Sub Reset() Implements IEnumLayer.Reset, IEnumSpatialBookmark.Reset
            _position = 0
        End Sub

        Private Function NextItem() As Object
            If _position >= _items.Count Then Return Nothing
            _position += 1
            Return _items(_position - 1)
        End Function

        Public Function NextLayer() As ILayer Implements IEnumLayer.Next
            Return DirectCast(NextItem(), ILayer)
        End Function

        Public Function NextBookmark() As ISpatialBookmark Implements IEnumSpatialBookmark.Next
            Return DirectCast(NextItem(), ISpatialBookmark)
        End Function
    End Class

    Public Class AOIBookmarkClass
        Implements IAOIBookmark
        Public Property Name As String = String.Empty Implements ISpatialBookmark.Name
        Public Property Location As IEnvelope Implements IAOIBookmark.Location
    End Class
#End Region

#Region "Graphics and elements"
    ''' <summary>Holds elements in drawing order (AddElement); Next walks them.</summary>
    Public Class GraphicsContainerClass
        Implements IGraphicsContainer
        Private ReadOnly _elements As New List(Of IElement)
        Private _position As Integer

        Public Sub AddElement(element As IElement, Optional zorder As Integer = 0)
            _elements.Add(element)
        End Sub

        Public Sub Reset() Implements IGraphicsContainer.Reset
            _position = 0
        End Sub

        Public Function [Next]() As IElement Implements IGraphicsContainer.Next
            If _position >= _elements.Count Then Return Nothing
            _position += 1
            Return _elements(_position - 1)
        End Function

        Public Function FindFrame(frameObject As Object) As Object Implements IGraphicsContainer.FindFrame
            Return _elements.OfType(Of MapFrameClass).FirstOrDefault(Function(f) f.Map Is frameObject)
        End Function
    End Class

    Public Class PageLayoutClass
        Inherits GraphicsContainerClass
        Implements IPageLayout
    End Class

    ''' <summary>A graphics layer holding elements (AddElement).</summary>
    Public Class GraphicsLayerClass
        Inherits BaseLayer
        Implements IGraphicsLayer, IGraphicsContainer, IGraphicsLayerScale
        Private ReadOnly _container As New GraphicsContainerClass

        Public Property AssociatedLayer As ILayer Implements IGraphicsLayer.AssociatedLayer
        Public Property UseAssociatedLayerVisibility As Boolean Implements IGraphicsLayer.UseAssociatedLayerVisibility
        Public Property ReferenceScale As Double Implements IGraphicsLayerScale.ReferenceScale

        Public Sub AddElement(element As IElement, Optional zorder As Integer = 0)
            _container.AddElement(element, zorder)
        End Sub

        Public Sub Reset() Implements IGraphicsContainer.Reset
            _container.Reset()
        End Sub

        Public Function [Next]() As IElement Implements IGraphicsContainer.Next
            Return _container.Next()
        End Function

        Public Function FindFrame(frameObject As Object) As Object Implements IGraphicsContainer.FindFrame
            Return _container.FindFrame(frameObject)
        End Function
    End Class

    ''' <summary>The map's basic graphics layer: its own elements plus graphics sublayers (AddLayer).</summary>
    Public Class CompositeGraphicsLayerClass
        Inherits GraphicsLayerClass
        Implements ICompositeLayer
        Private ReadOnly _layers As New List(Of ILayer)

        Public Sub AddLayer(layer As ILayer)
            _layers.Add(layer)
        End Sub

        Public ReadOnly Property Count As Integer Implements ICompositeLayer.Count
            Get
                Return _layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(index As Integer) As ILayer Implements ICompositeLayer.Layer
            Get
                Return _layers(index)
            End Get
        End Property
    End Class

    Public MustInherit Class BaseElement
        Inherits CloneableBase
        Implements IElement, IElementProperties
        Public Overridable Property Geometry As IGeometry Implements IElement.Geometry
        Public Property Locked As Boolean Implements IElement.Locked
        Public Property Name As String = String.Empty Implements IElementProperties.Name

        ''' <summary>Sets bounds to the envelope of the geometry.</summary>
        Public Sub QueryBounds(display As IDisplay, bounds As IEnvelope) Implements IElement.QueryBounds
            Dim envelope As IEnvelope = Geometry.Envelope
            bounds.XMin = envelope.XMin
            bounds.YMin = envelope.YMin
            bounds.XMax = envelope.XMax
            bounds.YMax = envelope.YMax
        End Sub
    End Class

    ''' <summary>Its symbol carries the element's text, as the host's does.</summary>
    Public Class TextElementClass
        Inherits BaseElement
        Implements ITextElement
        Private _symbol As ITextSymbol = New TextSymbolClass
        Public Property Text As String = String.Empty Implements ITextElement.Text

        Public Property Symbol As ITextSymbol Implements ITextElement.Symbol
            Get
                _symbol.Text = Text
                Return _symbol
            End Get
            Set(value As ITextSymbol)
                _symbol = value
            End Set
        End Property
    End Class

    Public Class ParagraphTextElementClass
        Inherits TextElementClass
        Implements IParagraphTextElement, IFrameProperties
        Public Property Background As IBackground Implements IFrameProperties.Background
        Public Property Border As IBorder Implements IFrameProperties.Border
    End Class

    ''' <summary>Elements grouped (AddElement); its geometry is their envelope unless set.</summary>
    Public Class GroupElementClass
        Inherits BaseElement
        Implements IGroupElement
        Private ReadOnly _elements As New List(Of IElement)
        Private _geometry As IGeometry

        Public Sub AddElement(element As IElement)
            _elements.Add(element)
        End Sub

        Public ReadOnly Property ElementCount As Integer Implements IGroupElement.ElementCount
            Get
                Return _elements.Count
            End Get
        End Property

        Public ReadOnly Property Element(index As Integer) As IElement Implements IGroupElement.Element
            Get
                Return _elements(index)
            End Get
        End Property

        Public Overrides Property Geometry As IGeometry
            Get
                If _geometry IsNot Nothing Then Return _geometry
                Dim result As IEnvelope = Nothing
                For Each item As IElement In _elements
                    If item.Geometry IsNot Nothing Then result = Union(result, item.Geometry.Envelope)
                Next
                Return result
            End Get
            Set(value As IGeometry)
                _geometry = value
            End Set
        End Property
    End Class

    Public MustInherit Class FillShapeElement
        Inherits BaseElement
        Implements IFillShapeElement
        Public Property Symbol As IFillSymbol Implements IFillShapeElement.Symbol
    End Class

    Public Class CircleElementClass
        Inherits FillShapeElement
        Implements ICircleElement
    End Class

    Public Class RectangleElementClass
        Inherits FillShapeElement
        Implements IRectangleElement
    End Class

    Public Class EllipseElementClass
        Inherits FillShapeElement
        Implements IEllipseElement
    End Class

    Public Class PolygonElementClass
        Inherits FillShapeElement
        Implements IPolygonElement
    End Class

    Public Class LineElementClass
        Inherits BaseElement
        Implements ILineElement
        Public Property Symbol As ILineSymbol Implements ILineElement.Symbol
    End Class

    Public Class MarkerElementClass
        Inherits BaseElement
        Implements IMarkerElement
        Public Property Symbol As IMarkerSymbol Implements IMarkerElement.Symbol
    End Class

    ''' <summary>A picture linked to a file (Path); no picture handle.</summary>
    Public Class PictureElementClass
        Inherits BaseElement
        Implements IPictureElement, IPictureElement3, IPictureElement4
        Public Property Path As String = String.Empty Implements IPictureElement4.Path
        Public Property SavePictureInDocument As Boolean Implements IPictureElement3.SavePictureInDocument
        Public ReadOnly Property Handle As Integer Implements IPictureElement3.Handle
    End Class

    ''' <summary>The frame of a map on the page layout.</summary>
    Public Class MapFrameClass
        Inherits BaseElement
        Implements IFrameProperties
        Public Property Map As IMap
        Public Property Background As IBackground Implements IFrameProperties.Background
        Public Property Border As IBorder Implements IFrameProperties.Border
    End Class

    Public Class SymbolBackgroundClass
        Implements ISymbolBackground
        Public Property FillSymbol As IFillSymbol Implements ISymbolBackground.FillSymbol
    End Class

    Public Class SymbolBorderClass
        Implements ISymbolBorder
        Public Property LineSymbol As ILineSymbol Implements ISymbolBorder.LineSymbol
    End Class
#End Region

#Region "Labelling"
    ''' <summary>The standard label engine; no placement engine, so Label places no label.</summary>
    Public Class AnnotateMapClass
        Implements IAnnotateMap, IAnnotateMap2
        Public Sub Label(overposterProperties As IOverposterProperties, annotateMapProperties As IAnnotateMapProperties, map As IMap, trackCancel As ITrackCancel) Implements IAnnotateMap2.Label
        End Sub
    End Class

    Public Class LabelEngineLayerPropertiesClass
        Implements IAnnotateLayerProperties
        Public Property DisplayAnnotation As Boolean = True Implements IAnnotateLayerProperties.DisplayAnnotation
        Public Property FeatureLayer As IFeatureLayer Implements IAnnotateLayerProperties.FeatureLayer
        Public Property LabelWhichFeatures As esriLabelWhichFeatures Implements IAnnotateLayerProperties.LabelWhichFeatures
        Public Property Extent As IEnvelope Implements IAnnotateLayerProperties.Extent
        Public Property AnnotationMinimumScale As Double Implements IAnnotateLayerProperties.AnnotationMinimumScale
        Public Property AnnotationMaximumScale As Double Implements IAnnotateLayerProperties.AnnotationMaximumScale
    End Class

    Public Class AnnotateMapPropertiesClass
        Implements IAnnotateMapProperties
        Public Property AnnotateLayerPropertiesCollection As IAnnotateLayerPropertiesCollection Implements IAnnotateMapProperties.AnnotateLayerPropertiesCollection
    End Class

    ''' <summary>Label classes; each hands back its placed and unplaced labels, none while no engine places any.</summary>
    Public Class AnnotateLayerPropertiesCollectionClass
        Implements IAnnotateLayerPropertiesCollection
        Private ReadOnly _items As New List(Of IAnnotateLayerProperties)

        Public ReadOnly Property Count As Integer Implements IAnnotateLayerPropertiesCollection.Count
            Get
                Return _items.Count
            End Get
        End Property

        Public Sub Add(item As IAnnotateLayerProperties) Implements IAnnotateLayerPropertiesCollection.Add
            _items.Add(item)
        End Sub

        Public Sub QueryItem(index As Integer, ByRef item As IAnnotateLayerProperties, ByRef placedElements As IElementCollection, ByRef unplacedElements As IElementCollection) Implements IAnnotateLayerPropertiesCollection.QueryItem
            item = _items(index)
            placedElements = New ElementCollectionClass
            unplacedElements = New ElementCollectionClass
        End Sub
    End Class

    Public Class ElementCollectionClass
        Implements IElementCollection
        Private ReadOnly _items As New List(Of KeyValuePair(Of IElement, Integer))

        Public Sub Add(element As IElement, Optional linkedFeatureID As Integer = -1)
            _items.Add(New KeyValuePair(Of IElement, Integer)(element, linkedFeatureID))
        End Sub

        Public ReadOnly Property Count As Integer Implements IElementCollection.Count
            Get
                Return _items.Count
            End Get
        End Property

        Public Sub QueryItem(index As Integer, ByRef element As IElement, ByRef linkedFeatureID As Integer) Implements IElementCollection.QueryItem
            element = _items(index).Key
            linkedFeatureID = _items(index).Value
        End Sub
    End Class
#End Region

End Namespace

' Stand-in for ArcObjects (part of the host ArcMap), not the real library: renderers, legends, chart symbols, data graphs.
Imports System.Globalization
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Carto

    Public Enum esriDataNormalization
        esriNormalizeByNothing
        esriNormalizeByField
        esriNormalizeByLog
        esriNormalizeByPercentOfTotal
    End Enum

    Public Enum esriValueRepresentations
        esriValueRepRadius
        esriValueRepArea
        esriValueRepDistance
        esriValueRepDiameter
        esriValueRepWidth
    End Enum

    Public Enum esriSymbolRotationType
        esriRotateSymbolGeographic = 1
        esriRotateSymbolArithmetic = 2
    End Enum

    Public Enum esriDataGraphTPenType
        esriPNSolid
        esriPNDash
        esriPNDot
        esriPNDashDot
        esriPNDashDotDot
        esriPNNoPen
        esriPNInsideFrame
        esriPNNull
    End Enum

    Public Enum esriDataGraphTSymbolType
        esriDGSTSquare = 0
        esriDGSTCircle = 1
        esriDGSTTriangle = 2
        esriDGSTCross = 4
        esriDGSTDiagonalCross = 5
        esriDGSTDiamond = 7
        esriDGSTHalfLeftTriangle = 10
        esriDGSTTriangleLeft = 11
        esriDGSTCustom = 12
    End Enum

    Public Enum esriGraphColorType
        esriGCTCustomColor
        esriGCTFieldValue
    End Enum

#Region "Renderer interfaces"
    Public Interface IFeatureRenderer
        ReadOnly Property SymbolByFeature(feature As IFeature) As ISymbol
        Sub PrepareFilter(featureClass As IFeatureClass, queryFilter As IQueryFilter)
    End Interface

    Public Interface ISimpleRenderer
        Property Symbol As ISymbol
        Property Label As String
    End Interface

    Public Interface IUniqueValueRenderer
        Property FieldCount As Integer
        Property Field(index As Integer) As String
        ReadOnly Property ValueCount As Integer
        ReadOnly Property Value(index As Integer) As String
        Property Symbol(uniqueValue As String) As ISymbol
        ReadOnly Property ReferenceValue(uniqueValue As String) As String
        Property DefaultSymbol As ISymbol
        Property UseDefaultSymbol As Boolean
    End Interface

    Public Interface IClassBreaksRenderer
        Property Field As String
        Property BreakCount As Integer
        Property Break(index As Integer) As Double
        Property Symbol(index As Integer) As ISymbol
        Property SortClassesAscending As Boolean
        Property BackgroundSymbol As IFillSymbol
    End Interface

    Public Interface IClassBreaksUIProperties
        ReadOnly Property LowBreak(index As Integer) As Double
        Property NumberFormat As INumberFormat
    End Interface

    Public Interface IProportionalSymbolRenderer
        Property Field As String
        Property NormField As String
        Property ValueUnit As esriUnits
        Property ValueRepresentation As esriValueRepresentations
        Property BackgroundSymbol As IFillSymbol
    End Interface

    Public Interface IChartRenderer
        Property ChartSymbol As IChartSymbol
        Property BaseSymbol As ISymbol
        Property UseOverposter As Boolean
    End Interface

    Public Interface IPieChartRenderer
        Property ProportionalBySum As Boolean
        Property ProportionalField As String
    End Interface

    Public Interface IBivariateRenderer
        Property VariationRenderer As IFeatureRenderer
    End Interface

    Public Interface IDotDensityRenderer
    End Interface

    Public Interface IRepresentationRenderer
    End Interface

    Public Interface ILookupSymbol
        Function LookupSymbol(firstPass As Boolean, feature As IFeature) As ISymbol
        Sub ResetLookupSymbol(symbol As ISymbol)
    End Interface

    Public Interface ITransparencyRenderer
        Property TransparencyField As String
    End Interface

    Public Interface IRotationRenderer
        Property RotationField As String
        Property RotationType As esriSymbolRotationType
    End Interface

    Public Interface IDataNormalization
        Property NormalizationType As esriDataNormalization
        Property NormalizationField As String
    End Interface

    Public Interface IRendererFields
        ReadOnly Property FieldCount As Integer
        ReadOnly Property Field(index As Integer) As String
    End Interface

    Public Interface ILookupLegendClass
        ReadOnly Property FieldCount As Integer
        ReadOnly Property Field(index As Integer) As String
    End Interface

    Public Interface IRasterRenderer
        Property ResamplingType As rstResamplingTypes
    End Interface

    Public Interface IRasterRGBRenderer
    End Interface
#End Region

#Region "Legends"
    Public Interface ILegendInfo
        ReadOnly Property LegendGroupCount As Integer
        ReadOnly Property LegendGroup(index As Integer) As ILegendGroup
    End Interface

    Public Interface ILegendGroup
        Property Heading As String
        Property Visible As Boolean
        ReadOnly Property ClassCount As Integer
        ReadOnly Property [Class](index As Integer) As ILegendClass
    End Interface

    Public Interface ILegendClass
        Property Symbol As ISymbol
        Property Label As String
    End Interface

    Public Interface IRepresentationLegendClass
    End Interface

    Public Class LegendClassClass
        Implements ILegendClass
        Public Property Symbol As ISymbol Implements ILegendClass.Symbol
        Public Property Label As String = String.Empty Implements ILegendClass.Label
        Public Sub New(Optional symbol As ISymbol = Nothing, Optional label As String = "")
            Me.Symbol = symbol
            Me.Label = label
        End Sub
    End Class

    Public Class LegendGroupClass
        Implements ILegendGroup
        Private ReadOnly _classes As New List(Of ILegendClass)
        Public Property Heading As String = String.Empty Implements ILegendGroup.Heading
        Public Property Visible As Boolean = True Implements ILegendGroup.Visible
        Public ReadOnly Property ClassCount As Integer Implements ILegendGroup.ClassCount
            Get
                Return _classes.Count
            End Get
        End Property
        Public ReadOnly Property [Class](index As Integer) As ILegendClass Implements ILegendGroup.Class
            Get
                Return _classes(index)
            End Get
        End Property
        Public Sub AddClass(legendClass As ILegendClass)
            _classes.Add(legendClass)
        End Sub
    End Class
#End Region

#Region "Renderer classes"
    ''' <summary>Common part of the feature renderers: legend built from the renderer's state, symbol lookup, rotation, transparency.</summary>
    Public MustInherit Class FeatureRendererBase
        Implements IFeatureRenderer, ILegendInfo, ILookupSymbol, IRotationRenderer, ITransparencyRenderer

        Public MustOverride ReadOnly Property SymbolByFeature(feature As IFeature) As ISymbol Implements IFeatureRenderer.SymbolByFeature
        Protected MustOverride Function LegendGroups() As List(Of LegendGroupClass)

        Public Property RotationField As String Implements IRotationRenderer.RotationField
        Public Property RotationType As esriSymbolRotationType = esriSymbolRotationType.esriRotateSymbolGeographic Implements IRotationRenderer.RotationType
        Public Property TransparencyField As String Implements ITransparencyRenderer.TransparencyField

        ''' <summary>
        ''' PrepareFilter does nothing in this stub, so the query filter gains no fields. In
        ''' ArcObjects a renderer adds the fields it needs for symbolizing to the filter before
        ''' features are fetched.
        ''' </summary>
        Public Sub PrepareFilter(featureClass As IFeatureClass, queryFilter As IQueryFilter) Implements IFeatureRenderer.PrepareFilter
        End Sub

        Public ReadOnly Property LegendGroupCount As Integer Implements ILegendInfo.LegendGroupCount
            Get
                Return LegendGroups().Count
            End Get
        End Property
        Public ReadOnly Property LegendGroup(index As Integer) As ILegendGroup Implements ILegendInfo.LegendGroup
            Get
                ' Each call builds the groups anew from the renderer's state, so any change made
                ' through a returned group or class (heading, label, symbol) is lost. In
                ' ArcObjects the returned legend groups belong to the renderer, and such edits
                ' change it.
                Return LegendGroups()(index)
            End Get
        End Property

        Public Function LookupSymbol(firstPass As Boolean, feature As IFeature) As ISymbol Implements ILookupSymbol.LookupSymbol
            Return SymbolByFeature(feature)
        End Function
        Public Sub ResetLookupSymbol(symbol As ISymbol) Implements ILookupSymbol.ResetLookupSymbol
        End Sub

        ''' <summary>The feature's value in the named field as invariant text; Nothing when the field is missing or null.</summary>
        Protected Shared Function FieldText(feature As IFeature, field As String) As String
            Dim index As Integer = If(feature Is Nothing OrElse String.IsNullOrEmpty(field), -1, feature.Fields.FindField(field))
            If index < 0 OrElse IsDBNull(feature.Value(index)) OrElse feature.Value(index) Is Nothing Then Return Nothing
            Return Convert.ToString(feature.Value(index), CultureInfo.InvariantCulture)
        End Function

        Protected Shared Function NewGroup(heading As String, ParamArray classes As ILegendClass()) As LegendGroupClass
            Dim group As New LegendGroupClass With {.Heading = heading}
            For Each legendClass In classes
                group.AddClass(legendClass)
            Next
            Return group
        End Function
    End Class

    Public Class SimpleRendererClass
        Inherits FeatureRendererBase
        Implements ISimpleRenderer
        Public Property Symbol As ISymbol Implements ISimpleRenderer.Symbol
        Public Property Label As String = String.Empty Implements ISimpleRenderer.Label
        Public Overrides ReadOnly Property SymbolByFeature(feature As IFeature) As ISymbol
            Get
                Return Symbol
            End Get
        End Property
        Protected Overrides Function LegendGroups() As List(Of LegendGroupClass)
            Return New List(Of LegendGroupClass) From {NewGroup("", New LegendClassClass(Symbol, Label))}
        End Function
    End Class

    Public Class UniqueValueRendererClass
        Inherits FeatureRendererBase
        Implements IUniqueValueRenderer, ILookupLegendClass
        Private ReadOnly _fields As New List(Of String)
        Private ReadOnly _values As New List(Of String)
        Private ReadOnly _headings As New Dictionary(Of String, String)
        Private ReadOnly _symbols As New Dictionary(Of String, ISymbol)
        Private ReadOnly _labels As New Dictionary(Of String, String)

        Public Property DefaultSymbol As ISymbol Implements IUniqueValueRenderer.DefaultSymbol
        Public Property UseDefaultSymbol As Boolean Implements IUniqueValueRenderer.UseDefaultSymbol
        Public Property DefaultLabel As String = "<all other values>"

        Public Property FieldCount As Integer Implements IUniqueValueRenderer.FieldCount, ILookupLegendClass.FieldCount
            Get
                Return _fields.Count
            End Get
            Set(value As Integer)
                While _fields.Count < value : _fields.Add(String.Empty) : End While
                If _fields.Count > value Then _fields.RemoveRange(value, _fields.Count - value)
            End Set
        End Property
        Public Property Field(index As Integer) As String Implements IUniqueValueRenderer.Field, ILookupLegendClass.Field
            Get
                Return _fields(index)
            End Get
            Set(value As String)
                _fields(index) = value
            End Set
        End Property

        ''' <summary>Adds a value; values with the same heading form one legend group.</summary>
        Public Sub AddValue(value As String, heading As String, symbol As ISymbol)
            If Not _values.Contains(value) Then _values.Add(value)
            _headings(value) = If(heading, String.Empty)
            _symbols(value) = symbol
        End Sub
        Public ReadOnly Property ValueCount As Integer Implements IUniqueValueRenderer.ValueCount
            Get
                Return _values.Count
            End Get
        End Property
        Public ReadOnly Property Value(index As Integer) As String Implements IUniqueValueRenderer.Value
            Get
                Return _values(index)
            End Get
        End Property
        Public Property Symbol(uniqueValue As String) As ISymbol Implements IUniqueValueRenderer.Symbol
            Get
                Dim result As ISymbol = Nothing
                _symbols.TryGetValue(uniqueValue, result)
                Return result
            End Get
            Set(value As ISymbol)
                _symbols(uniqueValue) = value
            End Set
        End Property
        Public Property Label(uniqueValue As String) As String
            Get
                Return If(_labels.ContainsKey(uniqueValue), _labels(uniqueValue), uniqueValue)
            End Get
            Set(value As String)
                _labels(uniqueValue) = value
            End Set
        End Property
        Public ReadOnly Property ReferenceValue(uniqueValue As String) As String Implements IUniqueValueRenderer.ReferenceValue
            Get
                Return String.Empty
            End Get
        End Property

        ''' <summary>The values of the renderer fields, joined with ", ", pick the symbol; otherwise the default symbol if used.</summary>
        Public Overrides ReadOnly Property SymbolByFeature(feature As IFeature) As ISymbol
            Get
                Dim key As String = String.Join(", ", _fields.Select(Function(f) FieldText(feature, f)))
                If _values.Contains(key) Then Return _symbols(key)
                Return If(UseDefaultSymbol, DefaultSymbol, Nothing)
            End Get
        End Property
        Protected Overrides Function LegendGroups() As List(Of LegendGroupClass)
            Dim groups As New List(Of LegendGroupClass)
            If UseDefaultSymbol Then groups.Add(NewGroup("", New LegendClassClass(DefaultSymbol, DefaultLabel)))
            For Each v In _values
                Dim group As LegendGroupClass = groups.Find(Function(g) g.Heading = _headings(v))
                If group Is Nothing Then
                    group = NewGroup(_headings(v))
                    groups.Add(group)
                End If
                group.AddClass(New LegendClassClass(_symbols(v), Label(v)))
            Next
            Return groups
        End Function
    End Class

    Public Class ClassBreaksRendererClass
        Inherits FeatureRendererBase
        Implements IClassBreaksRenderer, IClassBreaksUIProperties, ILookupLegendClass, IDataExclusion
        Private ReadOnly _breaks As New List(Of Double)
        Private ReadOnly _symbols As New List(Of ISymbol)
        Private ReadOnly _labels As New List(Of String)

        Public Property Field As String = String.Empty Implements IClassBreaksRenderer.Field
        Public Property MinimumBreak As Double
        Public Property SortClassesAscending As Boolean = True Implements IClassBreaksRenderer.SortClassesAscending
        Public Property BackgroundSymbol As IFillSymbol Implements IClassBreaksRenderer.BackgroundSymbol
        Public Property NumberFormat As INumberFormat = New NumericFormatClass Implements IClassBreaksUIProperties.NumberFormat
        Public Property ShowExclusionClass As Boolean Implements IDataExclusion.ShowExclusionClass
        Public Property ExclusionClause As String Implements IDataExclusion.ExclusionClause
        Public Property ExclusionSymbol As ISymbol Implements IDataExclusion.ExclusionSymbol
        Public Property ExclusionLabel As String = String.Empty

        Public Property BreakCount As Integer Implements IClassBreaksRenderer.BreakCount
            Get
                Return _breaks.Count
            End Get
            Set(value As Integer)
                While _breaks.Count < value
                    _breaks.Add(0) : _symbols.Add(Nothing) : _labels.Add(String.Empty)
                End While
                If _breaks.Count > value Then
                    _breaks.RemoveRange(value, _breaks.Count - value)
                    _symbols.RemoveRange(value, _symbols.Count - value)
                    _labels.RemoveRange(value, _labels.Count - value)
                End If
            End Set
        End Property
        Public Property Break(index As Integer) As Double Implements IClassBreaksRenderer.Break
            Get
                Return _breaks(index)
            End Get
            Set(value As Double)
                _breaks(index) = value
            End Set
        End Property
        Public Property Symbol(index As Integer) As ISymbol Implements IClassBreaksRenderer.Symbol
            Get
                Return _symbols(index)
            End Get
            Set(value As ISymbol)
                _symbols(index) = value
            End Set
        End Property
        Public Property Label(index As Integer) As String
            Get
                Return _labels(index)
            End Get
            Set(value As String)
                _labels(index) = value
            End Set
        End Property
        ''' <summary>Lower bound of class i: the minimum break for the first class, else the previous break.</summary>
        Public ReadOnly Property LowBreak(index As Integer) As Double Implements IClassBreaksUIProperties.LowBreak
            Get
                Return If(index = 0, MinimumBreak, _breaks(index - 1))
            End Get
        End Property

        Private ReadOnly Property FieldCount As Integer Implements ILookupLegendClass.FieldCount
            Get
                Return If(String.IsNullOrEmpty(Field), 0, 1)
            End Get
        End Property
        Private ReadOnly Property LookupField(index As Integer) As String Implements ILookupLegendClass.Field
            Get
                Return Field
            End Get
        End Property

        ''' <summary>The first class whose upper break is not below the value; Nothing below the minimum, above the last break, or for null.</summary>
        Public Overrides ReadOnly Property SymbolByFeature(feature As IFeature) As ISymbol
            Get
                Dim text As String = FieldText(feature, Field)
                Dim number As Double
                If text Is Nothing OrElse Not Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, number) OrElse number < MinimumBreak Then Return Nothing
                Dim index As Integer = _breaks.FindIndex(Function(b) number <= b)
                Return If(index < 0, Nothing, _symbols(index))
            End Get
        End Property
        Protected Overrides Function LegendGroups() As List(Of LegendGroupClass)
            Dim group As LegendGroupClass = NewGroup(Field)
            For i As Integer = 0 To BreakCount - 1
                Dim index As Integer = If(SortClassesAscending, i, BreakCount - 1 - i)
                group.AddClass(New LegendClassClass(_symbols(index), _labels(index)))
            Next
            If ShowExclusionClass AndAlso ExclusionSymbol IsNot Nothing Then group.AddClass(New LegendClassClass(ExclusionSymbol, ExclusionLabel))
            Return New List(Of LegendGroupClass) From {group}
        End Function
    End Class

    Public Class ProportionalSymbolRendererClass
        Inherits FeatureRendererBase
        Implements IProportionalSymbolRenderer, IDataNormalization
        Public Property Field As String = String.Empty Implements IProportionalSymbolRenderer.Field
        Public Property NormField As String = String.Empty Implements IProportionalSymbolRenderer.NormField, IDataNormalization.NormalizationField
        Public Property NormalizationType As esriDataNormalization Implements IDataNormalization.NormalizationType
        Public Property ValueUnit As esriUnits Implements IProportionalSymbolRenderer.ValueUnit
        Public Property ValueRepresentation As esriValueRepresentations Implements IProportionalSymbolRenderer.ValueRepresentation
        Public Property BackgroundSymbol As IFillSymbol Implements IProportionalSymbolRenderer.BackgroundSymbol
        ''' <summary>The symbol drawn for the smallest value; given back for every feature (no scaling here).</summary>
        Public Property MinSymbol As ISymbol

        Public Overrides ReadOnly Property SymbolByFeature(feature As IFeature) As ISymbol
            Get
                ' ArcObjects scales each feature's symbol from its field value, normalized when a
                ' normalization field is set. Here NormField, NormalizationType and
                ' ValueRepresentation never affect the symbol returned.
                Return MinSymbol
            End Get
        End Property
        Protected Overrides Function LegendGroups() As List(Of LegendGroupClass)
            Return New List(Of LegendGroupClass) From {NewGroup(Field, New LegendClassClass(MinSymbol, ""))}
        End Function
    End Class

    Public Class ChartRendererClass
        Inherits FeatureRendererBase
        Implements IChartRenderer, IPieChartRenderer, IRendererFields, IDataNormalization
        Private ReadOnly _fields As New List(Of String)
        Public Property ChartSymbol As IChartSymbol Implements IChartRenderer.ChartSymbol
        Public Property BaseSymbol As ISymbol Implements IChartRenderer.BaseSymbol
        Public Property UseOverposter As Boolean Implements IChartRenderer.UseOverposter
        Public Property ProportionalBySum As Boolean Implements IPieChartRenderer.ProportionalBySum
        Public Property ProportionalField As String Implements IPieChartRenderer.ProportionalField
        Public Property NormalizationType As esriDataNormalization Implements IDataNormalization.NormalizationType
        Public Property NormalizationField As String Implements IDataNormalization.NormalizationField

        ''' <summary>Adds a renderer field; its colour is the chart symbol's symbol at the same position.</summary>
        Public Sub AddField(field As String)
            _fields.Add(field)
        End Sub
        Public ReadOnly Property FieldCount As Integer Implements IRendererFields.FieldCount
            Get
                Return _fields.Count
            End Get
        End Property
        Public ReadOnly Property Field(index As Integer) As String Implements IRendererFields.Field
            Get
                Return _fields(index)
            End Get
        End Property

        Public Overrides ReadOnly Property SymbolByFeature(feature As IFeature) As ISymbol
            Get
                ' The chart symbol is returned as it is, and its values are not filled from the
                ' feature's renderer fields. ArcObjects sets the chart's values from each
                ' feature's field values before it draws.
                Return TryCast(ChartSymbol, ISymbol)
            End Get
        End Property
        ''' <summary>One group: the chart symbol, then one class per field with its colour symbol.</summary>
        Protected Overrides Function LegendGroups() As List(Of LegendGroupClass)
            Dim group As LegendGroupClass = NewGroup("", New LegendClassClass(TryCast(ChartSymbol, ISymbol), ""))
            Dim symbols As ISymbolArray = TryCast(ChartSymbol, ISymbolArray)
            For i As Integer = 0 To If(symbols Is Nothing, 0, Math.Min(symbols.SymbolCount, _fields.Count)) - 1
                group.AddClass(New LegendClassClass(symbols.Symbol(i), _fields(i)))
            Next
            Return New List(Of LegendGroupClass) From {group}
        End Function
    End Class
#End Region

#Region "Chart and colour symbols"
    Public Interface IChartSymbol
        Property MaxValue As Double
        Property Value(index As Integer) As Double
    End Interface

    Public Interface IBarChartSymbol
        Property Width As Double
        Property Spacing As Double
        Property VerticalBars As Boolean
    End Interface

    Public Interface IPieChartSymbol
        Property Clockwise As Boolean
        Property UseOutline As Boolean
        Property Outline As ILineSymbol
    End Interface

    Public Interface IStackedChartSymbol
        Property Width As Double
        Property VerticalBar As Boolean
        Property Fixed As Boolean
        Property UseOutline As Boolean
        Property Outline As ILineSymbol
    End Interface

    ''' <summary>Chart symbols are markers (Size is the length for MaxValue) holding one fill symbol and one value per field.</summary>
    Public MustInherit Class ChartSymbolBase
        Inherits MarkerSymbolBase
        Implements IChartSymbol, ISymbolArray
        Private ReadOnly _values As New List(Of Double)
        Private ReadOnly _symbols As New List(Of ISymbol)
        Public Property MaxValue As Double Implements IChartSymbol.MaxValue
        Public Property Value(index As Integer) As Double Implements IChartSymbol.Value
            Get
                Return If(index < _values.Count, _values(index), 0)
            End Get
            Set(value As Double)
                While _values.Count <= index : _values.Add(0) : End While
                _values(index) = value
            End Set
        End Property
        Public Sub AddSymbol(symbol As ISymbol)
            _symbols.Add(symbol)
        End Sub
        Public ReadOnly Property SymbolCount As Integer Implements ISymbolArray.SymbolCount
            Get
                Return _symbols.Count
            End Get
        End Property
        Public ReadOnly Property Symbol(index As Integer) As ISymbol Implements ISymbolArray.Symbol
            Get
                Return _symbols(index)
            End Get
        End Property
    End Class

    Public Class BarChartSymbolClass
        Inherits ChartSymbolBase
        Implements IBarChartSymbol
        Public Property Width As Double = 6 Implements IBarChartSymbol.Width
        Public Property Spacing As Double Implements IBarChartSymbol.Spacing
        Public Property VerticalBars As Boolean = True Implements IBarChartSymbol.VerticalBars
    End Class

    Public Class PieChartSymbolClass
        Inherits ChartSymbolBase
        Implements IPieChartSymbol
        Public Property Clockwise As Boolean Implements IPieChartSymbol.Clockwise
        Public Property UseOutline As Boolean Implements IPieChartSymbol.UseOutline
        Public Property Outline As ILineSymbol Implements IPieChartSymbol.Outline
    End Class

    Public Class StackedChartSymbolClass
        Inherits ChartSymbolBase
        Implements IStackedChartSymbol
        Public Property Width As Double = 6 Implements IStackedChartSymbol.Width
        Public Property VerticalBar As Boolean = True Implements IStackedChartSymbol.VerticalBar
        Public Property Fixed As Boolean Implements IStackedChartSymbol.Fixed
        Public Property UseOutline As Boolean Implements IStackedChartSymbol.UseOutline
        Public Property Outline As ILineSymbol Implements IStackedChartSymbol.Outline
    End Class

    Public Interface IColorSymbol
        Property Color As IColor
    End Interface

    Public Interface IColorRampSymbol
        Property ColorRamp As IColorRamp
    End Interface
#End Region

#Region "Data graphs"
    Public Interface IDataGraphCollection
        ReadOnly Property DataGraphCount As Integer
        ReadOnly Property DataGraph(index As Integer) As Object
        Sub AddDataGraph(dataGraph As Object)
    End Interface

    Public Interface IDataGraphT
        Property Name As String
        ReadOnly Property SeriesProperties(index As Integer) As ISeriesProperties
        Property UseSelectedSet As Boolean
        Property HighlightSelection As Boolean
        Sub Update(trackCancel As ITrackCancel)
    End Interface

    Public Interface IDataGraphTPenProperties
        Property Style As esriDataGraphTPenType
        Property Color As IColor
        Property Visible As Boolean
        Property Width As Integer
    End Interface

    Public Interface IDataGraphTSymbolProperties
        Property Style As esriDataGraphTSymbolType
        Property Width As Integer
        Property Height As Integer
        ReadOnly Property BorderProperties As IDataGraphTPenProperties
    End Interface

    Public Interface ISeriesProperties
        ReadOnly Property Type As String
        Property SourceData As Object
        Property LabelField As String
        Function GetField(index As Integer) As String
        ReadOnly Property PenProperties As IDataGraphTPenProperties
        Property ColorType As esriGraphColorType
        Property CustomColor As IColor
        Property Color(index As Integer) As IColor
        Property VerticalAxis As Integer
        Property HorizontalAxis As Integer
    End Interface

    Public Interface IDataSortSeriesProperties
        ReadOnly Property SortingFieldsCount As Integer
        Sub GetSortingField(index As Integer, ByRef fieldName As String, ByRef ascending As Boolean)
    End Interface

    Public Interface ILineSeriesProperties
        ReadOnly Property SymbolProperties As IDataGraphTSymbolProperties
    End Interface
    Public Interface IPointSeriesProperties
        ReadOnly Property SymbolProperties As IDataGraphTSymbolProperties
    End Interface
    Public Interface IBarSeriesProperties
    End Interface
    Public Interface IAreaSeriesProperties
    End Interface
    Public Interface IPieSeriesProperties
    End Interface
    Public Interface IBoxPlotSeriesProperties
    End Interface
    Public Interface IHistogramSeriesProperties
    End Interface
    Public Interface IScatterPlotMatrixSeriesProperties
    End Interface

    Public Class DataGraphTClass
        Implements IDataGraphT
        Private ReadOnly _series As New List(Of ISeriesProperties)
        Public Property Name As String = String.Empty Implements IDataGraphT.Name
        Public Property UseSelectedSet As Boolean Implements IDataGraphT.UseSelectedSet
        Public Property HighlightSelection As Boolean Implements IDataGraphT.HighlightSelection
        Public ReadOnly Property SeriesProperties(index As Integer) As ISeriesProperties Implements IDataGraphT.SeriesProperties
            Get
                Return _series(index)
            End Get
        End Property
        ''' <summary>Adds a series of the given type ("line:vertical", "bar:horizontal", "area:vertical", "pie", "scatter_plot", ...).</summary>
        Public Function AddSeries(type As String) As ISeriesProperties
            Dim series As SeriesPropertiesClass
            Select Case type.Split(":"c)(0).ToLowerInvariant()
                Case "line" : series = New LineSeriesProperties
                Case "bar" : series = New BarSeriesProperties
                Case "area" : series = New AreaSeriesProperties
                Case "pie" : series = New PieSeriesProperties
                Case "scatter_plot" : series = New PointSeriesProperties
                Case Else : series = New SeriesPropertiesClass
            End Select
            series.Type = type
            _series.Add(series)
            Return series
        End Function
        ''' <summary>
        ''' Update is empty in this stub, so the graph is not rebuilt from its series' source data
        ''' as it is in ArcObjects.
        ''' </summary>
        Public Sub Update(trackCancel As ITrackCancel) Implements IDataGraphT.Update
        End Sub
    End Class

    Friend Class DataGraphTPenProperties
        Implements IDataGraphTPenProperties
        Public Property Style As esriDataGraphTPenType Implements IDataGraphTPenProperties.Style
        Public Property Color As IColor Implements IDataGraphTPenProperties.Color
        Public Property Visible As Boolean = True Implements IDataGraphTPenProperties.Visible
        Public Property Width As Integer = 1 Implements IDataGraphTPenProperties.Width
    End Class

    Friend Class DataGraphTSymbolProperties
        Implements IDataGraphTSymbolProperties
        Public Property Style As esriDataGraphTSymbolType Implements IDataGraphTSymbolProperties.Style
        Public Property Width As Integer Implements IDataGraphTSymbolProperties.Width
        Public Property Height As Integer Implements IDataGraphTSymbolProperties.Height
        Public ReadOnly Property BorderProperties As IDataGraphTPenProperties = New DataGraphTPenProperties Implements IDataGraphTSymbolProperties.BorderProperties
    End Class

    ''' <summary>One series of a data graph: its source table, fields, colours and sorting.</summary>
    Public Class SeriesPropertiesClass
        Implements ISeriesProperties, IDataSortSeriesProperties
        Private ReadOnly _fields As New Dictionary(Of Integer, String)
        Private ReadOnly _colors As New Dictionary(Of Integer, IColor)
        Private ReadOnly _sorting As New List(Of KeyValuePair(Of String, Boolean))

        Public Property Type As String = String.Empty Implements ISeriesProperties.Type
        Public Property SourceData As Object Implements ISeriesProperties.SourceData
        Public Property LabelField As String Implements ISeriesProperties.LabelField
        Public ReadOnly Property PenProperties As IDataGraphTPenProperties = New DataGraphTPenProperties Implements ISeriesProperties.PenProperties
        Public Property ColorType As esriGraphColorType Implements ISeriesProperties.ColorType
        Public Property CustomColor As IColor Implements ISeriesProperties.CustomColor
        Public Property VerticalAxis As Integer Implements ISeriesProperties.VerticalAxis
        Public Property HorizontalAxis As Integer Implements ISeriesProperties.HorizontalAxis

        Public Sub SetField(index As Integer, fieldName As String)
            _fields(index) = fieldName
        End Sub
        Public Function GetField(index As Integer) As String Implements ISeriesProperties.GetField
            Return If(_fields.ContainsKey(index), _fields(index), String.Empty)
        End Function
        Public Property Color(index As Integer) As IColor Implements ISeriesProperties.Color
            Get
                Return If(_colors.ContainsKey(index), _colors(index), CustomColor)
            End Get
            Set(value As IColor)
                _colors(index) = value
            End Set
        End Property

        Public Sub AddSortingField(fieldName As String, ascending As Boolean)
            _sorting.Add(New KeyValuePair(Of String, Boolean)(fieldName, ascending))
        End Sub
        Public ReadOnly Property SortingFieldsCount As Integer Implements IDataSortSeriesProperties.SortingFieldsCount
            Get
                Return _sorting.Count
            End Get
        End Property
        Public Sub GetSortingField(index As Integer, ByRef fieldName As String, ByRef ascending As Boolean) Implements IDataSortSeriesProperties.GetSortingField
            fieldName = _sorting(index).Key
            ascending = _sorting(index).Value
        End Sub
    End Class

    Friend Class LineSeriesProperties
        Inherits SeriesPropertiesClass
        Implements ILineSeriesProperties
        Public ReadOnly Property SymbolProperties As IDataGraphTSymbolProperties = New DataGraphTSymbolProperties Implements ILineSeriesProperties.SymbolProperties
    End Class
    Friend Class PointSeriesProperties
        Inherits SeriesPropertiesClass
        Implements IPointSeriesProperties
        Public ReadOnly Property SymbolProperties As IDataGraphTSymbolProperties = New DataGraphTSymbolProperties Implements IPointSeriesProperties.SymbolProperties
    End Class
    Friend Class BarSeriesProperties
        Inherits SeriesPropertiesClass
        Implements IBarSeriesProperties
    End Class
    Friend Class AreaSeriesProperties
        Inherits SeriesPropertiesClass
        Implements IAreaSeriesProperties
    End Class
    Friend Class PieSeriesProperties
        Inherits SeriesPropertiesClass
        Implements IPieSeriesProperties
    End Class
#End Region

End Namespace

' Translates an ArcGIS data graph series into the values an export needs: the graph type, field
' indices in the source table, color strings, line style and marker names, and symbology
' hashtables keyed by short style names. The base graph type is supplied from outside through
' SetType, and GraphType then refines it from the pen style, the marker size and the presence of a
' sort field. Every field lookup goes through GetFieldIndex, which returns -1 whenever a name is
' empty, the source data is not a table or the lookup throws. Until SetType matches a string, the
' stored type keeps the enum's default value.
Imports System.Collections
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports albefen.Mappetizer4ArcGIS.Core.Datagraphs
Imports albefen.Mappetizer4ArcGIS.Core.Helpers.ConvertHelpers

Namespace Datagraphs
  Friend Class MVGraphSeries

    'Field for graph specific information that can not be derived from the datagraph series but is important
    'during the export e.g. the graph type (line, Area etc.)
    'this information is added from the outside, because the series belongs to the datagraph which returns... 
    'this information in the getDatagraph series property.
    Private _intDatagraphType As DatagraphTypeEnum

    'Datagraph series which holds the information
    Private _objSeriesProperties As ISeriesProperties


#Region "Constructors"

    Friend Sub New(ByVal datagraphSeries As ISeriesProperties)
      _objSeriesProperties = datagraphSeries
    End Sub

#End Region

    ''' <summary>
    ''' Checks run in order: a line graph with no pen is marker-only even if it has markers, a line
    ''' graph with markers becomes a marker graph, and a scatter plot without a sort field is
    ''' marker-only; everything else returns the type set by SetType.
    ''' </summary>
    Friend ReadOnly Property GraphType() As DatagraphTypeEnum
      Get
        If IsNothing(Me._objSeriesProperties.PenProperties) = False AndAlso (Me._intDatagraphType = DatagraphTypeEnum.LineGraph _
          And Me._objSeriesProperties.PenProperties.Style = esriDataGraphTPenType.esriPNNoPen) Then
          Return DatagraphTypeEnum.MarkerOnlyGraph
        End If

        ' Plain And evaluates ShowMarkers for every graph type, not only for line graphs.
        If Me._intDatagraphType = DatagraphTypeEnum.LineGraph And Me.ShowMarkers Then
          Return DatagraphTypeEnum.MarkerGraph
        End If
        If Me._intDatagraphType = DatagraphTypeEnum.ScatterPlotMatrix _
          And (GetSortFieldIndex(Nothing) = -1) Then
          Return DatagraphTypeEnum.MarkerOnlyGraph
        End If

        Return Me._intDatagraphType
      End Get
    End Property

    ''' <summary>
    ''' Returns the label field's index, or the table's OID field index when the label field is not
    ''' found, or -1 when the source is not a table or has no OID.
    ''' </summary>
    Public ReadOnly Property LabelFieldIndex() As Integer
      Get
        Dim intReturn As Integer
        Dim strFieldName As String
        Dim intFieldIndex As Integer

        'Get the label field name
        strFieldName = Me._objSeriesProperties.LabelField

        'Get the label field index
        intFieldIndex = GetFieldIndex(strFieldName)
        If intFieldIndex <> -1 Then
          Return intFieldIndex
        End If

        Dim objFeatureLayer As ITable = TryCast(Me._objSeriesProperties.SourceData, ITable)

        If objFeatureLayer Is Nothing Then
          Return -1
        End If

        'There is no label field but the layer has an OID, so set the OID field as label field id
        If (objFeatureLayer.HasOID = True And intFieldIndex = -1) Then

          intReturn = GetFieldIndex(objFeatureLayer.OIDFieldName)

        Else
          intReturn = -1
        End If


        Return intReturn

      End Get
    End Property

    Public ReadOnly Property LineColor() As String
      Get
        ' An empty string means no pen, so callers writing it as a stroke get an empty color.
        If IsNothing(Me._objSeriesProperties.PenProperties) = False Then
          Return GetRGBStringFromColor(Me._objSeriesProperties.PenProperties.Color)
        Else
          Return String.Empty
        End If
      End Get
    End Property

    Public ReadOnly Property LineWidth() As Integer
      Get
        If IsNothing(Me._objSeriesProperties.PenProperties) = False Then

          'If it´s not visible, set width to 0.
          If Me._objSeriesProperties.PenProperties.Visible = True Then
            Return Me._objSeriesProperties.PenProperties.Width
          Else
            Return 0
          End If
        Else
          Return 0
        End If
      End Get
    End Property

    Public ReadOnly Property LineStyle() As String
      Get
        If IsNothing(Me._objSeriesProperties.PenProperties) = False Then
          ' Solid, no-pen and inside-frame styles give an empty string, which GetSymbology treats
          ' as "add no style key".
          Select Case Me._objSeriesProperties.PenProperties.Style
            Case esriDataGraphTPenType.esriPNNoPen   ' 5
              Return String.Empty
            Case esriDataGraphTPenType.esriPNDash    ' 1
              Return "Dash"
            Case esriDataGraphTPenType.esriPNDashDot  '3
              Return "DashDot"
            Case esriDataGraphTPenType.esriPNDashDotDot '4
              Return "ShortDashDotDot"
            Case esriDataGraphTPenType.esriPNDot '2
              Return "Dot"
            Case esriDataGraphTPenType.esriPNInsideFrame '6
              Return String.Empty
            Case esriDataGraphTPenType.esriPNNull '7
              Return "ShortDashDot"
            Case esriDataGraphTPenType.esriPNSolid
              Return String.Empty
            Case Else
              Return String.Empty
          End Select
        Else
          Return String.Empty
        End If
      End Get
    End Property

    ''' <summary>
    ''' False for series that are not line series; otherwise true unless both symbol width and
    ''' height are zero or less, e.g. width 0 and height 3 still shows markers.
    ''' </summary>
    Public ReadOnly Property ShowMarkers() As Boolean
      Get
        'set marker only "no pen" lines without markers
        Dim linesSymbolProperties As ILineSeriesProperties = TryCast(Me._objSeriesProperties, ILineSeriesProperties)

        If linesSymbolProperties Is Nothing Then
          Return False
        End If

        If linesSymbolProperties.SymbolProperties.Width <= 0 And linesSymbolProperties.SymbolProperties.Height <= 0 Then
          Return False
        Else
          Return True
        End If
      End Get
    End Property

    ''' <summary>
    ''' Pie, box plot and histogram series take their value from field 0; bar, scatter, line, area
    ''' and point series use field 1. Any other series leaves the name empty, which gives -1.
    ''' </summary>
    Public ReadOnly Property ValueFieldIndex() As Integer
      Get
        Dim strFieldName As String = String.Empty

        If TypeOf Me._objSeriesProperties Is IBarSeriesProperties Then
          strFieldName = Me._objSeriesProperties.GetField(1)
        ElseIf (Me._objSeriesProperties.Type.ToLower = "Scatter_Plot".ToLower) Then
          strFieldName = Me._objSeriesProperties.GetField(1)
        ElseIf TypeOf Me._objSeriesProperties Is ILineSeriesProperties Then
          strFieldName = Me._objSeriesProperties.GetField(1)
        ElseIf TypeOf Me._objSeriesProperties Is IAreaSeriesProperties Then
          strFieldName = Me._objSeriesProperties.GetField(1)
        ElseIf TypeOf Me._objSeriesProperties Is IPieSeriesProperties Then
          strFieldName = Me._objSeriesProperties.GetField(0)
        ElseIf TypeOf Me._objSeriesProperties Is IPointSeriesProperties Then
          strFieldName = Me._objSeriesProperties.GetField(1)
        ElseIf TypeOf Me._objSeriesProperties Is IBoxPlotSeriesProperties Then
          strFieldName = Me._objSeriesProperties.GetField(0)
        ElseIf TypeOf Me._objSeriesProperties Is IHistogramSeriesProperties Then
          strFieldName = Me._objSeriesProperties.GetField(0)
        End If

        Return GetFieldIndex(strFieldName)
      End Get
    End Property

    ''' <summary>
    ''' Each graph type contributes its own keys; types without a case here (box plot, function,
    ''' histogram) return an empty table.
    ''' </summary>
    Friend Function GetSymbology() As Hashtable
      Dim objHashReturn As New Hashtable

      Select Case Me.GraphType

        Case DatagraphTypeEnum.LineGraph, DatagraphTypeEnum.MarkerGraph

          'Graph style
          If Not String.IsNullOrEmpty(Me.LineStyle) Then objHashReturn.Add("style", Me.LineStyle)

          ' Stroke width
          objHashReturn.Add("width", Me.LineWidth)

          ' Only the marker variant of the shared line case adds a marker name.
          If Me.GraphType = DatagraphTypeEnum.MarkerGraph Then
            objHashReturn.Add("marker", Me.GetMarker())
          End If

        Case DatagraphTypeEnum.AreaGraph
          'Fill
          objHashReturn.Add("fill", GetRGBStringFromColor(Me._objSeriesProperties.CustomColor))

          'Stroke
          If Me.LineWidth > 0 Then
            objHashReturn.Add("stroke", Me.LineColor)

            'Stroke width
            objHashReturn.Add("width", Me.LineWidth)

          End If

        Case DatagraphTypeEnum.MarkerOnlyGraph, DatagraphTypeEnum.ScatterPlotMatrix

          Dim objPointSeries As IPointSeriesProperties

          'Marker stroke
          objPointSeries = TryCast(Me._objSeriesProperties, IPointSeriesProperties)

          ' Point series take the marker border color; other series fall back to the pen color,
          ' which may be empty.
          If objPointSeries IsNot Nothing Then
            objHashReturn.Add("markerStroke", GetRGBStringFromColor(objPointSeries.SymbolProperties.BorderProperties.Color))
          Else
            objHashReturn.Add("markerStroke", Me.LineColor)
          End If

          'Fill
          objHashReturn.Add("fill", GetRGBStringFromColor(Me._objSeriesProperties.CustomColor))

          'Marker
          objHashReturn.Add("marker", Me.GetMarker())


        ' Bar and pie graphs get only a stroke color.
        Case DatagraphTypeEnum.BarColumnGraph, DatagraphTypeEnum.BarRowGraph, DatagraphTypeEnum.PieGraph
          'Bar graphs have no stroke color in FL2, but it helps to display the bars with white stroke...
          ' Stroke
          objHashReturn.Add("stroke", Me.LineColor)

      End Select

      Return objHashReturn
    End Function


    ''' <summary>
    ''' Sets the color for the series. If there is a colorfield the color is determined from the recordID color
    ''' The recordId is the value of the oid of the layer in which the color field is located
    ''' </summary>
    ''' <param name="recordID">The recordId of the colorfield layer</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetSymbology(ByVal recordID As Integer) As Hashtable
      Dim obHashReturn As New Hashtable

      'Set the colorfield or custom color
      If Me._objSeriesProperties.ColorType = esriGraphColorType.esriGCTFieldValue Then
        obHashReturn.Add("fill", GetColor(recordID))
      End If

      Return obHashReturn
    End Function
    ''' <summary>
    '''Gets the color for the supplied recordId
    ''' </summary>
    ''' <param name="recordID"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetColor(ByVal recordID As Integer) As String
      ' A custom color always wins; otherwise the series color for the record is used, and a
      ' negative recordID such as -1 falls back to the custom color.
      Select Case Me._objSeriesProperties.ColorType
        Case esriGraphColorType.esriGCTCustomColor
          Return GetRGBStringFromColor(Me._objSeriesProperties.CustomColor)

        Case Else
          If recordID > -1 Then
            Return GetRGBStringFromColor(Me._objSeriesProperties.Color(recordID))
          Else
            Return GetRGBStringFromColor(Me._objSeriesProperties.CustomColor)
          End If
      End Select

    End Function

    ''' <summary>
    ''' Sortable series use their first sorting field and write its direction into
    ''' sortDirectionAscending; scatter plots use field 0 and leave the direction untouched. A
    ''' sortable series with no sorting fields, or any other series, returns -1.
    ''' </summary>
    Friend Function GetSortFieldIndex(ByRef sortDirectionAscending As Boolean) As Integer
      'Get the sort field name
      If TypeOf Me._objSeriesProperties Is IDataSortSeriesProperties Then

        Dim objDataSort As IDataSortSeriesProperties = DirectCast(Me._objSeriesProperties, IDataSortSeriesProperties)

        If objDataSort.SortingFieldsCount > 0 Then
          Dim strFieldName As String = String.Empty
          objDataSort.GetSortingField(0, strFieldName, sortDirectionAscending)

          'Get the sort field id
          Return GetFieldIndex(strFieldName)
        End If
      ElseIf Me._objSeriesProperties.Type.ToLower = "Scatter_Plot".ToLower Then
        Dim strFieldName As String = Me._objSeriesProperties.GetField(0)

        'Get the sort field id
        Return GetFieldIndex(strFieldName)
      End If
      Return -1
    End Function

    ''' <summary>
    ''' The left axis maps to the series' vertical axis and the bottom axis to its horizontal axis;
    ''' any other axis returns -1.
    ''' </summary>
    Friend Function GetAxisID(ByVal axisType As DatagraphAxisEnum) As Integer
      Select Case axisType
        Case DatagraphAxisEnum.LeftAxis

          Return Me._objSeriesProperties.VerticalAxis

        Case DatagraphAxisEnum.BottomAxis

          Return Me._objSeriesProperties.HorizontalAxis

      End Select

      Return -1
    End Function

    Friend Sub SetType(ByVal graphType As String)
      ' Matching ignores case. graphType must not be Nothing, and a string that matches no case
      ' leaves the current type unchanged.
      Select Case graphType.ToLower
        Case "area:verical".ToLower, "area:vertical".ToLower, "area:horizontal".ToLower
          Me._intDatagraphType = DatagraphTypeEnum.AreaGraph
        Case "bar:horizontal".ToLower
          Me._intDatagraphType = DatagraphTypeEnum.BarRowGraph
        Case "bar:vertical".ToLower
          Me._intDatagraphType = DatagraphTypeEnum.BarColumnGraph
        Case "BoxPlotSeriesProperties".ToLower
          Me._intDatagraphType = DatagraphTypeEnum.BoxPlot
        Case "FunctionSeriesProperties".ToLower
          Me._intDatagraphType = DatagraphTypeEnum.FunctionGraph
        Case "HistogramSeriesProperties".ToLower
          Me._intDatagraphType = DatagraphTypeEnum.HistogramGraph
        Case "line:vertical".ToLower, "line:horizontal".ToLower
          Me._intDatagraphType = DatagraphTypeEnum.LineGraph
        Case "pie".ToLower
          Me._intDatagraphType = DatagraphTypeEnum.PieGraph
        Case "scatter_plot".ToLower
          Me._intDatagraphType = DatagraphTypeEnum.ScatterPlotMatrix
      End Select
    End Sub

#Region "Private helper methods"

    ''' <summary>
    ''' Returns FindField's result, or -1 for a null or empty name, a source that is not a table, or
    ''' a lookup that throws.
    ''' </summary>
    Private Function GetFieldIndex(ByVal strFieldName As String) As Integer

      If strFieldName IsNot Nothing Then

        If String.IsNullOrEmpty(strFieldName) Then Return -1

      Else

        Return -1

      End If

      Dim objTable As ITable = TryCast(Me._objSeriesProperties.SourceData, ITable)
      If objTable Is Nothing Then
        Return -1
      End If

      Try
        Return objTable.FindField(strFieldName)
      Catch ex As Exception
        Return -1
      End Try

    End Function


    ''' <summary>
    ''' Reads the symbol style from the point-series properties, or otherwise from the line-series
    ''' properties, and maps it to a marker name; unmapped styles become "CIRCLE".
    ''' </summary>
    Private Function GetMarker() As String

      Dim intStyle As esriDataGraphTSymbolType = esriDataGraphTSymbolType.esriDGSTCustom 'Default
      Dim objPointLineSymbol As IPointSeriesProperties
      Dim objLineSymbol As ILineSeriesProperties

      objPointLineSymbol = TryCast(Me._objSeriesProperties, IPointSeriesProperties)

      If objPointLineSymbol Is Nothing Then
        objLineSymbol = TryCast(Me._objSeriesProperties, ILineSeriesProperties)
        intStyle = objLineSymbol.SymbolProperties.Style
      Else
        intStyle = objPointLineSymbol.SymbolProperties.Style
      End If

      Select Case intStyle
        Case esriDataGraphTSymbolType.esriDGSTCircle  '1
          Return "CIRCLE"
        Case esriDataGraphTSymbolType.esriDGSTCross  '4
          Return "CROSS"
        Case esriDataGraphTSymbolType.esriDGSTDiagonalCross  '5
          Return "X"
        Case esriDataGraphTSymbolType.esriDGSTDiamond  '7
          Return "DIAMOND"
        ' Both the half-left and the left triangle styles map to the same inverted-triangle name.
        Case esriDataGraphTSymbolType.esriDGSTHalfLeftTriangle '10
          Return "TRIANGLE_INVERTED"
        Case esriDataGraphTSymbolType.esriDGSTSquare '0
          Return "SQUARE"
        Case esriDataGraphTSymbolType.esriDGSTTriangleLeft '11
          Return "TRIANGLE_INVERTED"
        Case esriDataGraphTSymbolType.esriDGSTTriangle '2
          Return "TRIANGLE"
        Case Else
          Return "CIRCLE"
      End Select

    End Function

#End Region

  End Class

End Namespace

Imports ESRI.ArcGIS.Carto
Imports albefen.Mappetizer4ArcGIS.Core.Coretools

Namespace Datagraphs
    ''' <summary>
    ''' One ArcMap data graph with its series. A graph starts invalid; ProjectFactory makes it
    ''' valid once its source is a visible project feature layer.
    ''' </summary>
    Public Class MVGraph
        Private ReadOnly _lstSeries As New List(Of MVGraphSeries)
        Private ReadOnly _lstKeys As New List(Of String)
        Private ReadOnly _lstValidationMessages As New List(Of ValidationMessage)

        Friend Sub New(ByVal dataGraph As IDataGraphT)
            Name = dataGraph.Name
            IsActivated = True
            Valid = False
            LayerID = String.Empty
        End Sub

        Public ReadOnly Property Name As String
        Public Property IsActivated As Boolean
        Public Property Valid As Boolean
        Friend Property LayerID As String
        Friend Property DoLayerHilight As Boolean
        Friend Property UseSelection As Boolean

        Public ReadOnly Property ValidationMessages As List(Of ValidationMessage)
            Get
                Return _lstValidationMessages
            End Get
        End Property

        Public ReadOnly Property HasWarnings As Boolean
            Get
                Return _lstValidationMessages.Exists(Function(l) l.ValidationType = ValidationTypeEnum.ValidationWarning)
            End Get
        End Property

        ''' <summary>
        ''' The type of the first series; a graph without series reports AreaGraph, the enum's first value.
        ''' </summary>
        Public ReadOnly Property GraphType As DatagraphTypeEnum
            Get
                If _lstSeries.Count = 0 Then Return DatagraphTypeEnum.AreaGraph
                Return _lstSeries(0).GraphType
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _lstSeries.Count
            End Get
        End Property

        Friend ReadOnly Property Item(ByVal index As Integer) As MVGraphSeries
            Get
                Return _lstSeries(index)
            End Get
        End Property

        ''' <summary>
        ''' A key that is already present replaces that series.
        ''' </summary>
        Friend Sub Add(ByVal series As MVGraphSeries, ByVal key As String)
            Dim intIndex As Integer = _lstKeys.IndexOf(key)
            If intIndex = -1 Then
                _lstKeys.Add(key)
                _lstSeries.Add(series)
            Else
                _lstSeries(intIndex) = series
            End If
        End Sub

        ''' <summary>
        ''' The sort field of the first series, or -1; sortDirectionAscending is set only when the
        ''' series has a sort field.
        ''' </summary>
        Friend Function GetSortFieldIndex(ByRef sortDirectionAscending As Boolean) As Integer
            If _lstSeries.Count = 0 Then Return -1
            Return _lstSeries(0).GetSortFieldIndex(sortDirectionAscending)
        End Function
    End Class
End Namespace

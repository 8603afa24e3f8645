' A dialog view model that lets the user pick which numeric fields of a feature layer feed its
' identify chart, along with the chart type and the axis labels. The constructor copies the
' layer's current IdentifySettings into local state. ShowDialog creates the view, binds it to this
' object and blocks. EndCommand then either writes the edited state back to the layer (parameter
' "ok") or discards it, and closes the view. ShowDialog must run before the command executes,
' because ExecuteEnd closes the view that ShowDialog stored.
Imports albefen.Mappetizer4ArcGIS.Core
Imports albefen.Mappetizer4arcGIS.Core.Tools
Imports albefen.Mappetizer4arcGIS.Core.Layers
Imports System.Collections.ObjectModel
Imports albefen.Mappetizer4ArcGIS.Core.Attributes

Namespace albefen.Mappetizer4ArcGIS
Public Class IdentifyChartViewModel
    Implements System.ComponentModel.INotifyPropertyChanged

    Private _cmdEndCommand As System.Windows.Input.ICommand
    Private _lstFields As ObservableCollection(Of SelectableFieldInfo)
    Private _lstChartTypes As List(Of String) = New List(Of String)
    Private _objMVFeatureLayer As MVFeatureLayer
    Private _objIdentifyChartView As IdentifyChartView
    Private _strChartType As String
    Private _BottomAxis As String
    Private _LeftAxis As String

    Public Sub New(ByVal featureLayer As MVFeatureLayer)
        Dim objSelectableFieldInfo As SelectableFieldInfo

        _lstFields = New ObservableCollection(Of SelectableFieldInfo)

        For Each objFieldInfo As MVFieldInfo In featureLayer.Fields()
            Select Case objFieldInfo.ValueType
                ' Only double and integer fields can feed the chart. Other field types are
                ' never offered.
                Case FieldValueTypeEnum.ValueTypeDouble, FieldValueTypeEnum.ValueTypeInteger, FieldValueTypeEnum.ValueTypeLong
                    objSelectableFieldInfo = New SelectableFieldInfo()

                    ' A field starts ticked when its ID is already in the layer's chart field
                    ' list, so reopening the dialog shows the saved selection.
                    If featureLayer.IdentifySettings.ChartValueFieldIDs.Contains(objFieldInfo.ID) Then
                        objSelectableFieldInfo.IsSelected = True
                    Else
                        objSelectableFieldInfo.IsSelected = False
                    End If

                    objSelectableFieldInfo.FieldInfo = objFieldInfo

                    _lstFields.Add(objSelectableFieldInfo)
            End Select
        Next

        ' Enum values are filtered by IdentifyTool.IsDatagraphSupported and kept as names;
        ' ChartType holds such a name, and ExecuteEnd turns it back into the enum with Enum.Parse.
        For Each objChartType As Integer In System.Enum.GetValues(GetType(DatagraphTypeEnum))
            If IdentifyTool.IsDatagraphSupported(objChartType) Then
                _lstChartTypes.Add(System.Enum.GetName(GetType(DatagraphTypeEnum), objChartType))
            End If
        Next

        Me.ChartType = System.Enum.GetName(GetType(DatagraphTypeEnum), featureLayer.IdentifySettings.ChartType)
        Me.LeftAxis = featureLayer.IdentifySettings.LeftAxisLabel
        Me.BottomAxis = featureLayer.IdentifySettings.BottomAxisLabel
        ' The layer is kept only so that ExecuteEnd can write the edited settings back to it.
        _objMVFeatureLayer = featureLayer
    End Sub

    Public ReadOnly Property EndCommand() As System.Windows.Input.ICommand
        Get
            ' The command is created lazily on first read, so every later read returns the same
            ' instance.
            If _cmdEndCommand Is Nothing Then
                _cmdEndCommand = New RelayCommand(AddressOf ExecuteEnd, AddressOf CanExecuteEnd)
            End If

            Return _cmdEndCommand
        End Get
    End Property

    Public ReadOnly Property Fields As ReadOnlyCollection(Of SelectableFieldInfo)
        Get
            ' Each read wraps the same underlying list, so IsSelected changes made through the
            ' view land on the items in _lstFields.
            Return New ReadOnlyCollection(Of SelectableFieldInfo)(_lstFields)
        End Get
    End Property

    Public ReadOnly Property ChartTypes As ReadOnlyCollection(Of String)
        Get
            Return New ReadOnlyCollection(Of String)(_lstChartTypes)
        End Get
    End Property

    Public Property ChartType As String
        Get
            Return _strChartType
        End Get
        Set(value As String)
            _strChartType = value
            ' The notification names TitleIsEnabled, so the view re-reads that flag each time the
            ' chart type changes.
            OnPropertyChanged("TitleIsEnabled")
        End Set
    End Property

    Public Property BottomAxis As String
        Get
            Return _BottomAxis
        End Get
        Set(value As String)
            ' The axis labels are only held here until ExecuteEnd copies them to the layer.
            _BottomAxis = value
        End Set
    End Property

    Public Property LeftAxis As String
        Get
            Return _LeftAxis
        End Get
        Set(value As String)
            _LeftAxis = value
        End Set
    End Property

    Public ReadOnly Property TitleIsEnabled As Boolean
        Get
            ' For example, ChartType "LineGraph" gives False; any other name, or Nothing, gives
            ' True.
            If Me.ChartType = System.Enum.GetName(GetType(DatagraphTypeEnum), DatagraphTypeEnum.LineGraph) Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    Public Sub ShowDialog()
        ' A fresh view is created on each call, and ExecuteEnd closes the most recently created
        ' one.
        _objIdentifyChartView = New IdentifyChartView()
        _objIdentifyChartView.DataContext = Me
        _objIdentifyChartView.ShowDialog()
    End Sub

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler _
                Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal strPropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(strPropertyName))
    End Sub

    Private Function CanExecuteEnd(ByVal param As Object) As Boolean
        ' "ok" is compared case-insensitively and is allowed only while at least one field is
        ' ticked; any other parameter can always execute.
        If param.ToString().ToLower() = "ok" Then
            For Each objField As SelectableFieldInfo In _lstFields
                If objField.IsSelected Then
                    Return True
                End If
            Next

            Return False
        End If

        Return True
    End Function

    Private Sub ExecuteEnd(ByVal param As Object)
        If param.ToString().ToLower() = "ok" Then
            _objMVFeatureLayer.IdentifySettings.ChartType = System.Enum.Parse(GetType(DatagraphTypeEnum), Me.ChartType)

            ' The layer's list is cleared and refilled, so it ends up holding exactly the ticked
            ' IDs in _lstFields order, with none left from earlier.
            _objMVFeatureLayer.IdentifySettings.ChartValueFieldIDs.Clear()

            For Each objField As SelectableFieldInfo In _lstFields
                If objField.IsSelected Then
                    _objMVFeatureLayer.IdentifySettings.ChartValueFieldIDs.Add(objField.FieldInfo.ID)
                End If
            Next

            _objMVFeatureLayer.IdentifySettings.LeftAxisLabel = Me.LeftAxis
            _objMVFeatureLayer.IdentifySettings.BottomAxisLabel = Me.BottomAxis
        End If

        ' The view closes on every parameter; without "ok", the edits made in the dialog never
        ' reach the layer.
        _objIdentifyChartView.Close()
    End Sub
End Class
End Namespace

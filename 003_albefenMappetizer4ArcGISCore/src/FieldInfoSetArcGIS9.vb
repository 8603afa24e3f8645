Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase

''' <summary>
''' In-memory IFieldInfoSet for OrderedLayerFieldsArcGIS9: field names with their field infos in
''' the order added. Names are matched without regard to case.
''' </summary>
Friend Class FieldInfoSetArcGIS9
    Implements IFieldInfoSet

    Private ReadOnly _lstNames As New List(Of String)
    Private ReadOnly _lstFieldInfos As New List(Of IFieldInfo)

    Public Sub Add(ByVal fieldName As String, ByVal fieldInfo As IFieldInfo) Implements IFieldInfoSet.Add
        _lstNames.Add(fieldName)
        _lstFieldInfos.Add(fieldInfo)
    End Sub

    Public ReadOnly Property Count As Integer Implements IFieldInfoSet.Count
        Get
            Return _lstNames.Count
        End Get
    End Property

    Public ReadOnly Property FieldName(ByVal index As Integer) As String Implements IFieldInfoSet.FieldName
        Get
            Return _lstNames(index)
        End Get
    End Property

    Public ReadOnly Property FieldInfo(ByVal index As Integer) As IFieldInfo Implements IFieldInfoSet.FieldInfo
        Get
            Return _lstFieldInfos(index)
        End Get
    End Property

    ''' <summary>
    ''' Nothing when no field of that name was added.
    ''' </summary>
    Public Function Find(ByVal fieldName As String) As IFieldInfo Implements IFieldInfoSet.Find
        Dim intIndex As Integer = _lstNames.FindIndex(Function(l) String.Equals(l, fieldName, StringComparison.OrdinalIgnoreCase))
        If intIndex = -1 Then Return Nothing
        Return _lstFieldInfos(intIndex)
    End Function
End Class

Imports ESRI.ArcGIS.Carto

''' <summary>
''' ILookupLegendClass for ArcGIS 9 renderers that lack it: the renderer fields are read from the
''' renderer's own interface (unique values, class breaks, proportional symbols, or IRendererFields).
''' </summary>
Friend Class LookUpLegendClassArcGIS9
    Implements ILookupLegendClass

    ''' <summary>
    ''' Field names in the order the constructor reads them; the list is only filled there, so
    ''' FieldCount and Field always agree.
    ''' </summary>
    Private ReadOnly _lstFields As New List(Of String)

    Friend Sub New(ByVal renderer As IFeatureRenderer)
        ' Only the first matching interface in this order is read, even if the renderer implements
        ' several; a renderer matching none leaves the list empty and FieldCount 0.
        If TypeOf renderer Is IUniqueValueRenderer Then
            Dim objUnique As IUniqueValueRenderer = CType(renderer, IUniqueValueRenderer)
            For i As Integer = 0 To objUnique.FieldCount - 1
                _lstFields.Add(objUnique.Field(i))
            Next
        ElseIf TypeOf renderer Is IClassBreaksRenderer Then
            _lstFields.Add(CType(renderer, IClassBreaksRenderer).Field)
        ElseIf TypeOf renderer Is IProportionalSymbolRenderer Then
            _lstFields.Add(CType(renderer, IProportionalSymbolRenderer).Field)
        ElseIf TypeOf renderer Is IRendererFields Then
            Dim objFields As IRendererFields = CType(renderer, IRendererFields)
            For i As Integer = 0 To objFields.FieldCount - 1
                _lstFields.Add(objFields.Field(i))
            Next
        End If
        ' Null or empty field names are dropped, so Field indexes run over named fields only; a
        ' unique value renderer with fields "A" and "" gives FieldCount 1 and Field(0) = "A".
        _lstFields.RemoveAll(Function(l) String.IsNullOrEmpty(l))
    End Sub

    Public ReadOnly Property FieldCount As Integer Implements ILookupLegendClass.FieldCount
        Get
            Return _lstFields.Count
        End Get
    End Property

    Public ReadOnly Property Field(ByVal index As Integer) As String Implements ILookupLegendClass.Field
        Get
            ' An index outside 0 to FieldCount - 1 makes the List throw
            ' ArgumentOutOfRangeException.
            Return _lstFields(index)
        End Get
    End Property
End Class

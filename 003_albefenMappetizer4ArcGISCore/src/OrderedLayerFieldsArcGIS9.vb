Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ArcMapUI

Friend Class OrderedLayerFieldsArcGIS9
    Implements IOrderedLayerFields

    Private _objFLayer As IFeatureLayer
    Private _objFieldInfoSet As IFieldInfoSet
    Private _objMxDocument As IMxDocument

    Friend Sub New(ByVal featureLayer As IFeatureLayer, ByVal mapDocument As IMxDocument)
        _objFLayer = featureLayer
        'add IFieldInfoSet to OrderedLayerFieldsArcGIS9 class and instantiate IFieldInfoSet
        _objFieldInfoSet = New FieldInfoSetArcGIS9()
        _objMxDocument = mapDocument
        ' Runs last because it reads the layer and document fields assigned above.
        prepareTableOrder()
    End Sub

    ''multiple layerFields implementations for different ArcGis versions
    Public ReadOnly Property FieldInfos() As IFieldInfoSet Implements IOrderedLayerFields.FieldInfos
        Get
            Return _objFieldInfoSet
        End Get
    End Property

    Public Sub SetFieldOrder(ByVal fieldInfoSet As IFieldInfoSet) Implements IOrderedLayerFields.SetFieldOrder
    End Sub

    Private Sub prepareTableOrder()
        Dim pTableProperties As IEnumTableProperties
        Dim pProp As ITableProperty
        If _objMxDocument Is Nothing Then
            'Preview Mode
            pProp = New TablePropertyClass()
            pProp.FeatureLayer = _objFLayer
        Else
            pTableProperties = _objMxDocument.TableProperties.IEnumTableProperties
            pTableProperties.Reset()
            pProp = pTableProperties.Next
            While Not pProp Is Nothing
                ' Matches by object identity. If no table property refers to this layer, the
                ' loop ends with pProp as Nothing and all fields are taken in table order.
                If pProp.FeatureLayer Is _objFLayer Then Exit While
                pProp = pTableProperties.Next()
            End While
        End If
        Dim ordered() As String = Nothing
        If Not (pProp Is Nothing OrElse String.IsNullOrEmpty(Trim(pProp.FieldOrder))) Then
            ordered = Split(pProp.FieldOrder, ",")
        End If
        Dim layerFields As ILayerFields
        layerFields = CType(_objFLayer, ILayerFields)
        If Not ordered Is Nothing Then
            'create field info objects
            For Each item As String In ordered
                ' Names in the stored order that no longer exist on the layer return -1 and
                ' are dropped.
                Dim fieldID As Integer = layerFields.FindField(item)
                If fieldID <> -1 Then
                    _objFieldInfoSet.Add(item, layerFields.FieldInfo(fieldID))
                End If
            Next
        Else
            For j As Integer = 0 To layerFields.FieldCount - 1
                'add field to map
                _objFieldInfoSet.Add(layerFields.Field(j).Name, layerFields.FieldInfo(j))
            Next
        End If
        'skip reordering
        If _objFieldInfoSet.Count = 0 OrElse _objFieldInfoSet.Count >= layerFields.FieldCount OrElse CorrectFieldOrder() Then
            ' An empty set, for example when every stored name is stale, stays empty. A set
            ' as large as the layer's field count is kept as it is, because
            ' OrElse then never calls CorrectFieldOrder.
            Return 'everything done
        End If

        ' This is reached only when at least one field was missing and the count still
        ' differs after CorrectFieldOrder appended them.
        For j As Integer = 0 To layerFields.FieldCount - 1
            'add field to map
            _objFieldInfoSet.Add(layerFields.Field(j).Name, layerFields.FieldInfo(j))
        Next
    End Sub

    ''' <summary>
    ''' Appends every layer field not yet in the set after the stored ones, in table order, and
    ''' does so even when it returns False. Example: 10 fields and 3 stored names give those 3
    ''' first, then the other 7.
    ''' </summary>
    Private Function CorrectFieldOrder() As Boolean
        Dim layerFields As ILayerFields = CType(_objFLayer, ILayerFields)
        For id As Integer = 0 To layerFields.FieldCount - 1
            Dim currField As IField = layerFields.Field(id)
            If _objFieldInfoSet.Find(currField.Name) Is Nothing Then
                _objFieldInfoSet.Add(currField.Name, layerFields.FieldInfo(id))
            End If
        Next
        If _objFieldInfoSet.Count = layerFields.FieldCount Then Return True 'change nothing
        Return False
    End Function
End Class

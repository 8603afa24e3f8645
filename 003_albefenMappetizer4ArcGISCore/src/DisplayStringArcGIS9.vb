Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase

''' <summary>
''' IDisplayString for ArcGIS 9 layers that lack it: the display string is the text of the
''' layer's display field. There are no expression properties.
''' </summary>
Friend Class DisplayStringArcGIS9
    Implements IDisplayString

    Private ReadOnly _strDisplayField As String = String.Empty

    Friend Sub New(ByVal layer As ILayer)
        Dim objFeatureLayer As IFeatureLayer = TryCast(layer, IFeatureLayer)
        If objFeatureLayer IsNot Nothing AndAlso objFeatureLayer.DisplayField IsNot Nothing Then _strDisplayField = objFeatureLayer.DisplayField
    End Sub

    Public Property ExpressionProperties As IDisplayExpressionProperties Implements IDisplayString.ExpressionProperties

    ''' <summary>
    ''' Empty for a missing display field or a DBNull value.
    ''' </summary>
    Public Function FindDisplayString(ByVal pObject As IObject) As String Implements IDisplayString.FindDisplayString
        If pObject Is Nothing Then Return String.Empty
        Dim intIndex As Integer = pObject.Fields.FindField(_strDisplayField)
        If intIndex = -1 Then Return String.Empty
        Dim objValue As Object = pObject.Value(intIndex)
        If objValue Is Nothing OrElse IsDBNull(objValue) Then Return String.Empty
        Return objValue.ToString
    End Function
End Class

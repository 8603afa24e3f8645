Imports System.Globalization
Imports System.Windows.Controls

Namespace albefen.Mappetizer4ArcGIS
''' <summary>
''' Checks a text input against ValueType ("Double", "Integer", "Long", "Link"; any other value
''' only demands a text). Rules that failed are kept until they pass or Clear runs, so export and
''' save can ask HasErrors.
''' </summary>
Public Class ValidationTextRule
    Inherits ValidationRule

    Private Shared _lstFailed As New List(Of ValidationTextRule)

    Public Property ValueType As String

    Public Shared ReadOnly Property HasErrors As Boolean
        Get
            Return _lstFailed.Count > 0
        End Get
    End Property

    Public Shared Sub Clear()
        _lstFailed.Clear()
    End Sub

    Public Overrides Function Validate(value As Object, cultureInfo As CultureInfo) As ValidationResult
        Dim strText As String = If(value Is Nothing, String.Empty, value.ToString)
        Dim strError As String = Nothing
        Select Case ValueType
            Case "Double"
                If Not Double.TryParse(strText, NumberStyles.Float, cultureInfo, Nothing) Then strError = My.Resources.Strings.Validation_Double
            Case "Integer"
                If Not Integer.TryParse(strText, NumberStyles.Integer, cultureInfo, Nothing) Then strError = My.Resources.Strings.Validation_Integer
            Case "Long"
                If Not Long.TryParse(strText, NumberStyles.Integer, cultureInfo, Nothing) Then strError = My.Resources.Strings.Validation_Long
            Case "Link"
                If String.IsNullOrEmpty(strText) Then strError = My.Resources.Strings.Validation_Link
            Case Else
                If String.IsNullOrEmpty(strText) Then strError = My.Resources.Strings.Validation_Null
        End Select
        _lstFailed.Remove(Me)
        If strError Is Nothing Then Return ValidationResult.ValidResult
        _lstFailed.Add(Me)
        Return New ValidationResult(False, strError)
    End Function
End Class
End Namespace

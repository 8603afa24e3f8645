' Holds one recently opened file from the config. Path keeps the full value, ShortPath gives a
' shortened form for display, and equality compares paths only.
Imports System.IO

Namespace albefen.Mappetizer4ArcGIS
Public Class LastOpenedFileEntry

    Private _Path As String

    ''' <summary>
    ''' Path without further information.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ShortPath As String
        Get
            ' Paths longer than 50 characters are shown as "..." followed by their last 30
            ' characters. For example, an 80-character path becomes 33 characters. Paths of 50
            ' characters or fewer are returned unchanged.
            If _Path.Length > 50 Then
                Return "..." & _Path.Substring(_Path.Length - 30)
            Else
                Return _Path
            End If
        End Get
    End Property

    ''' <summary>
    ''' Path stored in config file.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Path() As String
        Get
            Return _Path
        End Get
        Set(ByVal value As String)
            _Path = value
        End Set
    End Property

    ''' <summary>
    ''' Two entries are equal when their Path strings match, which lets lists find or remove
    ''' duplicates of the same file.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim other As LastOpenedFileEntry = TryCast(obj, LastOpenedFileEntry)
        If other Is Nothing Then Return False
        Return other.Path = Me.Path
    End Function

End Class
End Namespace

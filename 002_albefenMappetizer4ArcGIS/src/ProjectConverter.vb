Imports albefen.Mappetizer4ArcGIS.Core

Namespace albefen.Mappetizer4ArcGIS
''' <summary>
''' Turns an older project file (Mappetizer 8.x, .xml, root "project") into an .ampx beside it: the
''' core reads the old file and writes it anew.
''' </summary>
Public Class ProjectConverter
    Private _objProject As MVProject

    Public Sub New(ByVal project As MVProject)
        _objProject = project
    End Sub

    ''' <summary>
    ''' Returns the path of the new .ampx. When the old file cannot be read or written, or an .ampx
    ''' of that name exists already (it is not overwritten), the given path comes back unchanged.
    ''' </summary>
    Public Function Convert(ByVal path As String) As String
        Dim strNewPath As String = IO.Path.ChangeExtension(path, ".ampx")
        Dim strMessage As String = String.Empty
        If Not IO.File.Exists(strNewPath) AndAlso _objProject.DeSerialize(path, strMessage) AndAlso _objProject.Serialize(strNewPath) Then Return strNewPath
        Return path
    End Function
End Class
End Namespace

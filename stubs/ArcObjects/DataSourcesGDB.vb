' Stand-in for ArcObjects (part of the host ArcMap), not the real library: file geodatabases as plain folders.
Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.DataSourcesGDB

    ''' <summary>A workspace is a folder. Opening the same folder again gives the same workspace, so the feature classes put into it stay there.</summary>
    Public Class FileGDBWorkspaceFactory
        Implements IWorkspaceFactory
        Private Shared ReadOnly _workspaces As New Dictionary(Of String, Workspace)(StringComparer.OrdinalIgnoreCase)

        Public Function OpenFromFile(fileName As String, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            If Not Directory.Exists(fileName) Then Throw New DirectoryNotFoundException(fileName)
            Dim key As String = Path.GetFullPath(fileName)
            If Not _workspaces.ContainsKey(key) Then _workspaces(key) = New Workspace(key)
            Return _workspaces(key)
        End Function

        Public Function Create(workspaceDirectory As String, name As String, connectionProperties As IPropertySet, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.Create
            Return OpenFromFile(Directory.CreateDirectory(Path.Combine(workspaceDirectory, name)).FullName, hWnd)
        End Function
    End Class

End Namespace

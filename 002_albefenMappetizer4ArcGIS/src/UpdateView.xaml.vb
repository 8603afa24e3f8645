' Update dialog that opens an update address through the shell and then closes. In demo mode the
' OK button is hidden and the download opens a page under the resource update path; otherwise an
' installer link is chosen by the ArcGIS major version.
Namespace albefen.Mappetizer4ArcGIS
Public Class UpdateView
    Private _blnIsDemoVersion As Boolean = True

    Public Sub New(ByVal isDemoVersion As Boolean)
        InitializeComponent()
        _blnIsDemoVersion = isDemoVersion
        If _blnIsDemoVersion Then
            btnOK.Visibility = System.Windows.Visibility.Collapsed
        End If
    End Sub

    Private Sub Download_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim strUpdateURL As String = My.Resources.Strings.UpdateView_UpdatePath & "index.asp"
        If Not _blnIsDemoVersion Then
            ' Major version 9 picks the ArcGIS 9 installer; any other major, such as 10, picks the
            ' ArcGIS 10 one.
            If Core.Helpers.AOHelpers.GetArcGISVersion().Major = 9 Then
                strUpdateURL = "http://www.setup-host.example/download/MV10_ArcGis9setup.exe"
            Else
                strUpdateURL = "http://www.setup-host.example/download/MV10_ArcGIS10setup.exe"
            End If
        End If
        StartURL(strUpdateURL)
        Me.Close()
    End Sub

    Private Sub OK_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub

    Private Shared Sub StartURL(ByVal strURL As String)
        Dim myProcess As New System.Diagnostics.Process()
        ' Shell execution opens the address with its default handler instead of running it as a
        ' program path.
        myProcess.StartInfo.UseShellExecute = True
        myProcess.StartInfo.FileName = strURL
        myProcess.Start()
    End Sub


End Class
End Namespace

Imports System.Net
Imports System.Net.Sockets
Imports System.Threading.Tasks
Imports albefen.Mappetizer4ArcGIS.Core
Imports albefen.Mappetizer4ArcGIS.Core.Helpers

Public Class UpdateCheckTests

    <Fact>
    Public Sub NewerVersionOnTheServerGivesItsUpdateType()
        ' The version the code compares with: My.Application.Info, i.e. the entry assembly (here the test host).
        Dim v = If(Reflection.Assembly.GetEntryAssembly(), GetType(LicenseHelper).Assembly).GetName().Version
        ' Port 0 lets the system pick a free port, and the listener is stopped so that
        ' HttpListener can take the same port right after.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        ' The Core assembly's settings are reached through reflection, and the late-bound default
        ' property sets DownloadAddress to the local server.
        Dim settings As Object = GetType(LicenseHelper).Assembly.GetType("albefen.Mappetizer4ArcGIS.Core.My.MySettings").GetProperty("Default").GetValue(Nothing)
        settings("DownloadAddress") = $"http://127.0.0.1:{port}/"
        Dim line As String = Nothing, requested As String = Nothing
        Using server As New HttpListener
            server.Prefixes.Add($"http://127.0.0.1:{port}/")
            server.Start()
            ' The loop answers every request with the current value of line plus CRLF, and keeps
            ' the last path requested.
            Task.Run(Sub()
                         While server.IsListening
                             Dim context = server.GetContext()
                             requested = context.Request.Url.AbsolutePath
                             Dim data = Text.Encoding.ASCII.GetBytes(line & vbCrLf)
                             context.Response.OutputStream.Write(data, 0, data.Length)
                             context.Response.Close()
                         End While
                     End Sub)
            ' Each case raises exactly one part of the version and expects the matching update
            ' type; v itself must give NoUpdate.
            Dim cases = {(New Version(v.Major + 1, 0, 0, 0), UpdateTypeEnum.MajorUpdate),
                         (New Version(v.Major, v.Minor + 1, 0, 0), UpdateTypeEnum.MinorUpdate),
                         (New Version(v.Major, v.Minor, v.Build + 1, 0), UpdateTypeEnum.BuildUpdate),
                         (New Version(v.Major, v.Minor, v.Build, v.Revision + 1), UpdateTypeEnum.RevisionUpdate),
                         (v, UpdateTypeEnum.NoUpdate)}
            For Each c In cases
                ' The reply is the version followed by two file names, separated by commas.
                line = c.Item1.ToString() & ",setup9.zip,setup10.zip"
                ' urls(1) is a two-element array, which receives the two file names of the reply.
                Dim newVersion As String = Nothing, urls(1) As String
                Assert.Equal(c.Item2, LicenseHelper.IsUpdateAvailable(newVersion, urls))
                Assert.Equal(c.Item1.ToString(), newVersion)
                Assert.Equal({"setup9.zip", "setup10.zip"}, urls)
            Next
            ' Only the path of the last request is kept, and every request is expected to use it.
            Assert.Equal("/download/versionArcGIS11.asp", requested)
        End Using
        ' The server is gone: no update.
        Assert.Equal(UpdateTypeEnum.NoUpdate, LicenseHelper.IsUpdateAvailable())
    End Sub
End Class

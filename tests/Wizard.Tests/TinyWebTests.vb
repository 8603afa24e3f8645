Imports System.Net
Imports System.Net.Sockets
Imports albefen.Mappetizer4ArcGIS

Public Class TinyWebTests

    <Fact>
    Public Sub ServesTheFilesOfTheExportFolder()
        ' A fresh temp folder holds a small export: index.html and embfiles/variables.js.
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(Path.Combine(folder, "embfiles"))
        File.WriteAllText(Path.Combine(folder, "index.html"), "<html>map</html>")
        File.WriteAllText(Path.Combine(folder, "embfiles", "variables.js"), "var mv_Doc;")
        ' A free port is found the same way as in the other tests: listen on port 0, read the
        ' port, then stop.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()

        Dim server = TinyWeb.GetWebServer()
        ' The root path and the port must be set before StartWebServer.
        server.RootPath = folder
        server.PortNumber = port
        server.StartWebServer()
        Using client As New WebClient
            Dim url = $"http://localhost:{port}/"
            Assert.Equal("<html>map</html>", client.DownloadString(url & "index.html"))
            ' The content type follows the file extension: text/html for .html and
            ' application/javascript for .js.
            Assert.Equal("text/html", client.ResponseHeaders("Content-Type"))
            Assert.Equal("var mv_Doc;", client.DownloadString(url & "embfiles/variables.js"))
            Assert.Equal("application/javascript", client.ResponseHeaders("Content-Type"))
            ' A file that does not exist makes the server answer 404, which WebClient raises as a
            ' WebException.
            Dim e = Assert.Throws(Of WebException)(Function() client.DownloadString(url & "legend.html"))
            Assert.Equal(HttpStatusCode.NotFound, CType(e.Response, HttpWebResponse).StatusCode)
        End Using
        Directory.Delete(folder, True)
    End Sub
End Class

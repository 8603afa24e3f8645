Imports System.IO
Imports System.Net
Imports System.Threading

Namespace albefen.Mappetizer4ArcGIS
    ''' <summary>
    ''' The local web server that shows an exported map in a browser: it serves the files below RootPath
    ''' on http://localhost:PortNumber/. There is one shared instance.
    ''' </summary>
    Public Class TinyWeb
        ''' <summary>
        ''' Single instance handed out by GetWebServer, created on the first call and then reused
        ''' for the rest of the process.
        ''' </summary>
        Private Shared _objWebServer As TinyWeb
        Private _objListener As HttpListener

        Public Property RootPath As String
        Public Property PortNumber As Integer = 8080

        Public Shared ReadOnly Property CanUseWebServer As Boolean
            Get
                ' HttpListener depends on support from the operating system, so callers can check
                ' this before starting the server.
                Return HttpListener.IsSupported
            End Get
        End Property

        Public Shared Function GetWebServer() As TinyWeb
            If _objWebServer Is Nothing Then _objWebServer = New TinyWeb
            Return _objWebServer
        End Function

        ''' <summary>
        ''' Starts listening on PortNumber; a server already listening on another port is moved to it.
        ''' </summary>
        Public Sub StartWebServer()
            Dim strPrefix As String = "http://localhost:" & CStr(PortNumber) & "/"
            If _objListener IsNot Nothing Then
                ' If the listener is still running on the same prefix, there is nothing to do, and
                ' repeated calls do not start a second thread.
                If _objListener.IsListening AndAlso _objListener.Prefixes.Contains(strPrefix) Then Return
                ' Closing the old listener makes its pending GetContext throw, which ends the
                ' thread that was serving it.
                _objListener.Close()
            End If
            _objListener = New HttpListener
            _objListener.Prefixes.Add(strPrefix)
            _objListener.Start()
            ' The thread gets this listener rather than reading the field, so it stops with its
            ' own listener even after a later start replaces _objListener.
            Dim listener As HttpListener = _objListener
            Dim thread As New Thread(Sub() Serve(listener)) With {.IsBackground = True}
            thread.Start()
        End Sub

        Private Sub Serve(listener As HttpListener)
            While listener.IsListening
                Dim context As HttpListenerContext
                Try
                    context = listener.GetContext()
                Catch ex As Exception
                    ' GetContext throws once the listener is closed; returning here ends the
                    ' background thread.
                    Return
                End Try
                Try
                    ' TrimStart keeps Combine from treating the path as rooted; RootPath "C:\Out"
                    ' with "/maps/a%20b.html" gives "C:\Out\maps\a b.html". GetFullPath resolves
                    ' ".." segments before the prefix test below.
                    Dim strFile As String = Path.GetFullPath(Path.Combine(RootPath, Uri.UnescapeDataString(context.Request.Url.AbsolutePath).TrimStart("/"c)))
                    If strFile.StartsWith(Path.GetFullPath(RootPath)) AndAlso File.Exists(strFile) Then
                        Dim data As Byte() = File.ReadAllBytes(strFile)
                        context.Response.ContentType = GetContentType(Path.GetExtension(strFile))
                        context.Response.ContentLength64 = data.Length
                        context.Response.OutputStream.Write(data, 0, data.Length)
                    Else
                        ' A path that resolves outside RootPath and a file that does not exist
                        ' both get 404.
                        context.Response.StatusCode = 404
                    End If
                Finally
                    ' Closing the response sends it, in both branches.
                    context.Response.Close()
                End Try
            End While
        End Sub

        Private Shared Function GetContentType(extension As String) As String
            ' The extension is matched in lower case, so ".PNG" gives "image/png"; any extension
            ' not listed is served as plain bytes.
            Select Case extension.ToLower
                Case ".html", ".htm" : Return "text/html"
                Case ".svg" : Return "image/svg+xml"
                Case ".js" : Return "application/javascript"
                Case ".css" : Return "text/css"
                Case ".png" : Return "image/png"
                Case ".gif" : Return "image/gif"
                Case ".jpg", ".jpeg" : Return "image/jpeg"
                Case ".xml" : Return "text/xml"
                Case ".json" : Return "application/json"
                Case Else : Return "application/octet-stream"
            End Select
        End Function
    End Class
End Namespace

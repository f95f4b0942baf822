Imports System.Net
Imports System.Threading

''' <summary>
''' A partner server on a loopback port: each request goes through the project's Handler with this side's licence.
''' </summary>
Public Class SyncServer
    Implements IDisposable

    Private ReadOnly listener As New HttpListener
    Public ReadOnly Property BaseURL As String
    Public Property License As AutoprovLibs.ServerLicense.Lic
    Public Property Requests As Integer

    Public Sub New(license As AutoprovLibs.ServerLicense.Lic)
        Me.License = license
        ' A free loopback port is found by binding a TcpListener to port 0 and releasing it. That
        ' port then becomes the HttpListener prefix.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        BaseURL = String.Format("http://127.0.0.1:{0}/", CType(probe.LocalEndpoint, IPEndPoint).Port)
        probe.Stop()
        listener.Prefixes.Add(BaseURL)
        listener.Start()
        ' A background thread, so a server left undisposed does not keep the test process alive.
        Dim serving As New Thread(AddressOf Serve) With {.IsBackground = True}
        serving.Start()
    End Sub

    Private Sub Serve()
        While listener.IsListening
            Dim http As HttpListenerContext
            Try
                http = listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            ' Counted on the serving thread, before the request is handled.
            Requests += 1
            Dim body As New IO.MemoryStream
            http.Request.InputStream.CopyTo(body)
            ' The incoming body and the query, without its leading '?', are replayed in-process as
            ' a request to services.aspx.
            Dim request As New TestServer.WorkerRequest("services.aspx", http.Request.Url.Query.TrimStart("?"c), body.ToArray())
            Dim context = request.Open()
            ' Read at each request, so a test can swap License between calls.
            context.Application("AppVarName_License") = License
            Call New Handler().ProcessRequest(context)
            Dim answer = request.Close()
            ' The length is set before writing the bytes of the answer.
            http.Response.ContentLength64 = answer.Length
            http.Response.OutputStream.Write(answer, 0, answer.Length)
            http.Response.Close()
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub

End Class

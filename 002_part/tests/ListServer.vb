' Test helper: serves fixed files over HTTP on 127.0.0.1, only to Basic auth user "u" with password "p".
Public Class ListServer
    Implements IDisposable

    Public ReadOnly Url As String
    Private ReadOnly listener As New System.Net.HttpListener

    Public Sub New(ByVal files As Dictionary(Of String, Byte()))
        ' Port 0 lets the system pick a free port; the probe is stopped so the HttpListener can
        ' bind that port.
        Dim probe As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        probe.Start()
        Url = String.Format("http://127.0.0.1:{0}/", CType(probe.LocalEndpoint, System.Net.IPEndPoint).Port)
        probe.Stop()
        listener.Prefixes.Add(Url)
        ' Requests without credentials get a 401 challenge, which WebClient answers with its
        ' NetworkCredential.
        listener.AuthenticationSchemes = System.Net.AuthenticationSchemes.Basic
        listener.Start()
        Dim serving As New System.Threading.Thread(Sub() Serve(files))
        ' A background thread does not keep the test process alive.
        serving.IsBackground = True
        serving.Start()
    End Sub

    Private Sub Serve(ByVal files As Dictionary(Of String, Byte()))
        Try
            While True
                Dim ctx As System.Net.HttpListenerContext = listener.GetContext()
                Dim id As System.Net.HttpListenerBasicIdentity = ctx.User.Identity
                Dim body As Byte() = Nothing
                If id.Name = "u" AndAlso id.Password = "p" AndAlso files.TryGetValue(ctx.Request.Url.AbsolutePath, body) Then
                    ctx.Response.ContentLength64 = body.Length
                    ctx.Response.OutputStream.Write(body, 0, body.Length)
                Else
                    ' Wrong credentials or an unknown path give 403, which WebClient raises as a
                    ' WebException.
                    ctx.Response.StatusCode = 403
                End If
                ctx.Response.Close()
            End While
        Catch ex As System.Exception
            ' the listener was closed
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing makes GetContext throw, which ends Serve through its Catch.
        listener.Close()
    End Sub

End Class

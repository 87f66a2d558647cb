''' <summary>Serves the site with the start script on a free port while the tests run.</summary>
Public Class SiteFixture
    Implements IDisposable

    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../.."))
    Public ReadOnly Client As New HttpClient With {.Timeout = TimeSpan.FromMinutes(3)}
    Private ReadOnly Site As Process

    Public Sub New()
        ' Port 0 makes the OS pick a free port. The listener is stopped before start.sh runs so
        ' the site can bind it.
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim start As New ProcessStartInfo("sh", "start.sh") With {.WorkingDirectory = Root}
        start.Environment("PORT") = port.ToString()
        Site = Process.Start(start)
        Client.BaseAddress = New Uri($"http://127.0.0.1:{port}/")
        ' Polls about once a second for up to 120 tries. If the site never answers, the
        ' constructor still returns and the tests fail on their requests.
        For attempt As Integer = 1 To 120
            Try
                If Client.GetAsync("Default.aspx").Result.IsSuccessStatusCode Then Return
            Catch
            End Try
            Threading.Thread.Sleep(1000)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' True kills the whole process tree, so the server started by sh stops too.
        Site.Kill(True)
    End Sub
End Class

''' <summary>
''' Starts the site through ./start.sh on a free loopback port, waits until the page answers, and
''' ends the script with all its children at the end.
''' </summary>
Public Class SiteFixture
    Implements IDisposable

    Public Const PagePath As String = "selfdestruct/tlserror.aspx"
    Public ReadOnly Client As HttpClient
    Private ReadOnly site As Process

    Public Sub New()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Dim info As New ProcessStartInfo("bash", "start.sh") With {
            .WorkingDirectory = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "../../../.."))}
        info.Environment("PORT") = port.ToString()
        site = Process.Start(info)
        Client = New HttpClient With {.BaseAddress = New Uri($"http://127.0.0.1:{port}/")}
        Dim deadline = DateTime.Now.AddMinutes(3)
        Do Until site.HasExited OrElse DateTime.Now > deadline
            Try
                If Client.GetAsync(PagePath).Result.StatusCode = HttpStatusCode.OK Then Return
            Catch ex As AggregateException
            End Try
            Threading.Thread.Sleep(500)
        Loop
        Dispose()
        Throw New InvalidOperationException("start.sh did not serve the page")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not site.HasExited Then site.Kill(True)
        site.WaitForExit()
    End Sub

End Class

''' <summary>
''' Test helper: a web folder on 127.0.0.1 that lists and serves what a test puts in Files
''' ("BrataVik.exe", "lib/x.dll"), in place of the vendor's server. It points the setup at itself,
''' and LocalApplicationData at a temp folder, before any test touches SetupPackageDownloader.
''' </summary>
Public Class WebFolder
    Implements IDisposable

    Public ReadOnly Files As New Dictionary(Of String, String)
    Public ReadOnly DataHome As String = Path.Combine(Path.GetTempPath(), "setup-test-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _listener As New HttpListener()

    Public Sub New()
        ' Port 0 lets the system pick a free port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim baseUrl As String = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port.ToString() & "/"
        probe.Stop()

        _listener.Prefixes.Add(baseUrl)
        _listener.Start()
        Environment.SetEnvironmentVariable("HTTP_SETUP_BASE_URL", baseUrl)
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", DataHome)
        Task.Run(AddressOf ServeAsync)
    End Sub

    Private Async Function ServeAsync() As Task
        Do While _listener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = Await _listener.GetContextAsync()
            Catch
                Return
            End Try

            Dim name As String = Uri.UnescapeDataString(ctx.Request.Url.AbsolutePath).TrimStart("/"c)
            Dim body As String = Nothing

            If name = "" OrElse name.EndsWith("/"c) Then
                ' A listing, as a web server writes it: escaped names, and the lib/ folder as a link.
                body = "<a href=""../"">..</a><a href=""lib/"">lib/</a>" & String.Concat(
                    From k In Files.Keys
                    Where k.StartsWith(name) AndAlso Not k.Substring(name.Length).Contains("/"c)
                    Select "<a href=""" & Uri.EscapeDataString(k.Substring(name.Length)) & """>" & k & "</a>")
            ElseIf Not Files.TryGetValue(name, body) Then
                ctx.Response.StatusCode = 404
            End If

            If body IsNot Nothing Then
                Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(body)
                ctx.Response.ContentLength64 = bytes.Length
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            End If

            ctx.Response.Close()
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
        If Directory.Exists(DataHome) Then Directory.Delete(DataHome, True)
    End Sub
End Class

Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text.RegularExpressions
Imports System.Threading

Module SetupPackageDownloader

    ' HTTP_SETUP_BASE_URL (sa "/" na kraju, kao podrazumevana) preusmerava setup na drugi web folder, npr. lokalni.
    Public ReadOnly HttpSetupBaseUrl As String = If(Environment.GetEnvironmentVariable("HTTP_SETUP_BASE_URL"), "https://www.vendor.example/ge_remote_desktop/setup/")
    Public Const FtpHost As String = "ftp.vendor.example"
    Public Const FtpUser As String = "setupuser"
    Public Const FtpRemotePath As String = "/public_html/ge_remote_desktop/setup"

    ''' <summary>
    ''' One client serves every request in this module, both the folder listings and the file
    ''' downloads, so the 15-minute timeout and the default headers set in Sub New apply to all of
    ''' them.
    ''' </summary>
    Private ReadOnly _http As New HttpClient() With {.Timeout = TimeSpan.FromMinutes(15)}

    ''' <summary>
    ''' A module's Sub New runs once, before any member of the module is first used. The no-cache
    ''' headers and user agent set here therefore go on every request. If setting them fails, the
    ''' error is swallowed and the client is used without them.
    ''' </summary>
    Sub New()
        Try
            _http.DefaultRequestHeaders.CacheControl = New System.Net.Http.Headers.CacheControlHeaderValue() With {
                .NoCache = True,
                .NoStore = True
            }
            _http.DefaultRequestHeaders.Pragma.ParseAdd("no-cache")
            _http.DefaultRequestHeaders.UserAgent.ParseAdd("BrataVik-Setup/1.0")
        Catch
        End Try
    End Sub

    Public Function GetStagingBinFolder() As String
        ' The folder is only computed here, not created. WipeStaging creates it.
        Dim setupFolder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Mitero", "BrataVikSetup")

        Return Path.Combine(setupFolder, "web-bin")
    End Function

    ''' <summary>
    ''' A blank path returns from inside the Try, before the CreateDirectory calls, so nothing is
    ''' created. Otherwise the whole tree is deleted. If that throws, the fallback clears attributes
    ''' and deletes files one by one, leaving any directories in place. Finally the folder and its
    ''' lib subfolder are recreated, and CreateDirectory does not fail if they already exist.
    ''' </summary>
    Public Sub WipeStaging(ByVal stagingBin As String)
        Try
            If String.IsNullOrWhiteSpace(stagingBin) Then
                Return
            End If

            If Directory.Exists(stagingBin) Then
                Directory.Delete(stagingBin, True)
            End If
        Catch
            Try
                If Directory.Exists(stagingBin) Then
                    For Each f In Directory.GetFiles(stagingBin, "*", SearchOption.AllDirectories)
                        Try
                            IO.File.SetAttributes(f, IO.FileAttributes.Normal)
                            IO.File.Delete(f)
                        Catch
                        End Try
                    Next
                End If
            Catch
            End Try
        End Try

        Directory.CreateDirectory(stagingBin)
        Directory.CreateDirectory(Path.Combine(stagingBin, "lib"))
    End Sub

    Private Function BuildFileUrl(ByVal baseUrl As String, ByVal fileName As String) As String
        Dim b As String = If(baseUrl, "").TrimEnd("/"c) & "/"

        Return b & Uri.EscapeDataString(fileName)
    End Function

    ' Baza nikad u setup paket (registry / produkcioni bratavik.db).
    Private Function IsExcludedDbFile(ByVal name As String) As Boolean
        If String.IsNullOrWhiteSpace(name) Then
            Return False
        End If

        ' Only the final path segment is compared, so "lib/bratavik.db" is excluded too.
        Return Path.GetFileName(name).Equals("bratavik.db", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Sub TryDeleteStagingDb(ByVal folder As String)
        Try
            If String.IsNullOrWhiteSpace(folder) OrElse Not Directory.Exists(folder) Then
                Return
            End If

            ' On a case-insensitive file system both names point to the same file. The second
            ' lookup then finds nothing. Any exception ends the loop silently.
            For Each dbName In New String() {"bratavik.db", "BrataVik.db"}
                Dim p As String = Path.Combine(folder, dbName)

                If File.Exists(p) Then
                    File.SetAttributes(p, FileAttributes.Normal)
                    File.Delete(p)
                End If
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' This decides which root-folder names are downloaded. Only names ending in .exe, .config or
    ''' .pdb pass. For example, "App.exe.config" is accepted and "readme.txt" is rejected.
    ''' </summary>
    Private Function IsInstallPayloadFile(ByVal name As String) As Boolean
        If String.IsNullOrWhiteSpace(name) Then
            Return False
        End If

        Dim n As String = name.Trim()

        If n.EndsWith("/"c) Then
            Return False
        End If

        If IsExcludedDbFile(n) Then
            Return False
        End If

        Dim lower As String = n.ToLowerInvariant()

        If lower.EndsWith(".php") Then
            Return False
        End If

        If lower = "index.html" OrElse lower = "index.htm" Then
            Return False
        End If

        Return lower.EndsWith(".exe") OrElse lower.EndsWith(".config") OrElse lower.EndsWith(".pdb")
    End Function

    ''' <summary>
    ''' The lib folder uses the opposite approach: everything passes except directory links, .php
    ''' files, index pages and any .db file. So .dll, .json or files without an extension are
    ''' downloaded.
    ''' </summary>
    Private Function IsLibPayloadFile(ByVal name As String) As Boolean
        If String.IsNullOrWhiteSpace(name) Then
            Return False
        End If

        Dim n As String = name.Trim()

        If n.EndsWith("/"c) Then
            Return False
        End If

        If IsExcludedDbFile(n) Then
            Return False
        End If

        Dim lower As String = n.ToLowerInvariant()

        If lower.EndsWith(".php") Then
            Return False
        End If

        If lower = "index.html" OrElse lower = "index.htm" Then
            Return False
        End If

        If lower.EndsWith(".db") Then
            Return False
        End If

        Return True
    End Function

    Private Sub Report(ByVal p As IProgress(Of Integer), ByVal value As Integer)
        If p IsNot Nothing Then
            p.Report(value)
        End If
    End Sub

    Private Sub Report(ByVal p As IProgress(Of String), ByVal msg As String)
        If p IsNot Nothing Then
            p.Report(msg)
        End If
    End Sub

    ''' <summary>
    ''' This turns a web server's HTML directory page into a list of plain file names. Only
    ''' double-quoted href values are read. Names are returned in order of first appearance, with
    ''' case-insensitive duplicates dropped. Any HTTP error status throws before anything is parsed.
    ''' </summary>
    Private Async Function ListHttpDirectoryAsync(ByVal dirUrl As String, ByVal ct As CancellationToken) As Task(Of List(Of String))
        Dim out As New List(Of String)

        Using req As New HttpRequestMessage(HttpMethod.Get, dirUrl)
            req.Headers.CacheControl = New System.Net.Http.Headers.CacheControlHeaderValue() With {
                .NoCache = True,
                .NoStore = True
            }

            Using resp As HttpResponseMessage = Await _http.SendAsync(req, HttpCompletionOption.ResponseContentRead, ct).ConfigureAwait(False)
                resp.EnsureSuccessStatusCode()

                Dim html As String = Await resp.Content.ReadAsStringAsync().ConfigureAwait(False)

                For Each m As Match In Regex.Matches(html, "href\s*=\s*""([^""]+)""", RegexOptions.IgnoreCase)
                    Dim name As String = WebUtility.HtmlDecode(m.Groups(1).Value).Trim()

                    If String.IsNullOrWhiteSpace(name) Then
                        Continue For
                    End If

                    ' Query links such as sort-order links, fragment anchors, and links to the
                    ' parent or root are not files.
                    If name.StartsWith("?"c) OrElse name.StartsWith("#"c) Then
                        Continue For
                    End If

                    If name.StartsWith("../") OrElse name = "/"c Then
                        Continue For
                    End If

                    ' Absolute or nested links are reduced to their last segment. For example,
                    ' "/setup/App%20X.exe" becomes "App%20X.exe", and after unescaping it becomes
                    ' "App X.exe". Links ending in "/" are kept whole so that the next check drops
                    ' them as folders.
                    If name.Contains("/"c) AndAlso Not name.EndsWith("/"c) Then
                        name = name.Substring(name.LastIndexOf("/"c) + 1)
                    End If

                    If name.EndsWith("/"c) Then
                        Continue For
                    End If

                    If name.Equals("lib", StringComparison.OrdinalIgnoreCase) Then
                        Continue For
                    End If

                    Try
                        ' Percent-escapes are decoded so the name matches the file on disk. If
                        ' decoding throws, the raw name is kept.
                        name = Uri.UnescapeDataString(name)
                    Catch
                    End Try

                    ' Any name containing ".." is dropped. After decoding, a name such as "..%2Fx"
                    ' could otherwise point outside the staging folder once combined with it.
                    If name.IndexOf("..", StringComparison.Ordinal) >= 0 Then
                        Continue For
                    End If

                    If Not out.Contains(name, StringComparer.OrdinalIgnoreCase) Then
                        out.Add(name)
                    End If
                Next
            End Using
        End Using

        Return out
    End Function

    Private Async Function DownloadFileAsync(ByVal url As String, ByVal destPath As String, ByVal ct As CancellationToken) As Task
        ' The helper downloads to a separate staged file and returns its path. The destination is
        ' only touched after the whole download succeeds.
        Dim staged As String = Await ProgressFileDownload.DownloadStagedAsync(_http, url, destPath, ct, 120000).ConfigureAwait(False)

        Try
            ' Cancellation is checked once more after the download, so a cancelled run leaves the
            ' existing destination file unchanged.
            ct.ThrowIfCancellationRequested()

            If IO.File.Exists(destPath) Then
                ' A read-only attribute on an existing file is cleared first, so the commit can
                ' overwrite it.
                IO.File.SetAttributes(destPath, IO.FileAttributes.Normal)
            End If

            ProgressFileDownload.CommitStaged(staged, destPath)
        Finally
            ' The staged file is removed whether the commit succeeded or threw. Cleanup errors are
            ' swallowed so they don't hide the original exception.
            Try
                If IO.File.Exists(staged) Then
                    IO.File.Delete(staged)
                End If
            Catch
            End Try
        End Try
    End Function

    ''' <summary>
    ''' The steps run in a fixed order: wipe the staging folder, list the root and lib folders,
    ''' filter and pair each remote URL with a local path, check that the package is complete,
    ''' download the files one at a time, then verify the result on disk. Both listings must succeed
    ''' before any file is fetched. A failure in either one aborts the run, leaving an empty staging
    ''' folder. An omitted token means no cancellation.
    ''' </summary>
    Public Async Function DownloadAllAsync(ByVal stagingBin As String, ByVal progress As IProgress(Of Integer), ByVal status As IProgress(Of String), Optional ByVal ct As CancellationToken = Nothing) As Task
        If String.IsNullOrWhiteSpace(stagingBin) Then
            Throw New ArgumentException("stagingBin")
        End If

        Report(status, "Čistim privremeni folder (samo web paket)...")
        WipeStaging(stagingBin)

        Dim libDir As String = Path.Combine(stagingBin, "lib")

        Report(status, "Čitam listu fajlova sa: " & HttpSetupBaseUrl)

        Dim rootEntries As List(Of String) = Await ListHttpDirectoryAsync(HttpSetupBaseUrl, ct).ConfigureAwait(False)
        Dim libEntries As List(Of String) = Await ListHttpDirectoryAsync(HttpSetupBaseUrl & "lib/", ct).ConfigureAwait(False)

        Dim files As New List(Of Tuple(Of String, String))

        For Each name As String In rootEntries
            If Not IsInstallPayloadFile(name) Then
                Continue For
            End If

            files.Add(Tuple.Create(BuildFileUrl(HttpSetupBaseUrl, name), Path.Combine(stagingBin, name)))
        Next

        For Each name As String In libEntries
            If Not IsLibPayloadFile(name) Then
                Continue For
            End If

            files.Add(Tuple.Create(BuildFileUrl(HttpSetupBaseUrl & "lib/", name), Path.Combine(libDir, name)))
        Next

        ' The filters never select a database file, so these calls only remove copies already in
        ' the folder, for example ones the wipe fallback could not delete. They run again after
        ' the downloads.
        TryDeleteStagingDb(stagingBin)
        TryDeleteStagingDb(libDir)

        If files.Count = 0 Then
            Throw New InvalidOperationException("Na web adresi nema instalacionih fajlova: " & HttpSetupBaseUrl)
        End If

        ' The required names are matched against destination file names. This check runs before
        ' any download, so a missing executable fails fast.
        For Each required In New String() {"BrataVik.exe", "BrataVik_klijent.exe"}
            If Not files.Any(Function(t) Path.GetFileName(t.Item2).Equals(required, StringComparison.OrdinalIgnoreCase)) Then
                Throw New InvalidOperationException("Na webu nedostaje obavezni fajl: " & required & Environment.NewLine & HttpSetupBaseUrl)
            End If
        Next

        Dim done As Integer = 0

        For Each item In files
            ct.ThrowIfCancellationRequested()

            Dim url As String = item.Item1
            Dim dest As String = item.Item2

            ' The counter is shown 1-based. For example, the first of 5 files shows "(1/5)".
            Report(status, "Preuzimam sa weba: " & Path.GetFileName(dest) & " (" & (done + 1).ToString() & "/" & files.Count.ToString() & ")")

            Await DownloadFileAsync(url, dest, ct).ConfigureAwait(False)

            done += 1
            ' Floor keeps the value below 100 until the last file completes. For example, with 3
            ' files the reports are 33, 66 and 100.
            Report(progress, CInt(Math.Floor(done * 100.0 / files.Count)))
        Next

        TryDeleteStagingDb(stagingBin)
        TryDeleteStagingDb(libDir)

        ' This checks the actual files in the staging root after the commits, rather than the
        ' planned list.
        If Not File.Exists(Path.Combine(stagingBin, "BrataVik.exe")) OrElse
           Not File.Exists(Path.Combine(stagingBin, "BrataVik_klijent.exe")) Then
            Throw New FileNotFoundException("Web paket nepotpun nakon preuzimanja u: " & stagingBin)
        End If

        Report(status, "Web paket spreman (" & files.Count.ToString() & " fajlova sa " & HttpSetupBaseUrl & ").")
        Report(progress, 100)
    End Function

End Module

' Downloads a URL into a uniquely named staging file next to the destination, leaving the final
' swap to the caller. DownloadStagedAsync streams the body through CopyWithProgressAsync, checks
' the byte count against Content-Length, rejects empty bodies and deletes the staging file on any
' failure. On success it returns the staging path, which the caller then passes to CommitStaged
' with the same destination. The copy enforces an idle timeout per read, not an overall deadline.
Imports System.IO
Imports System.Net.Http
Imports System.Threading

Public Module ProgressFileDownload
    Public Sub CommitStaged(staging As String, destination As String)
        If File.Exists(destination) Then
            ' File.Replace requires an existing destination, and Nothing means no backup copy is
            ' kept.
            File.Replace(staging, destination, Nothing)
        Else
            File.Move(staging, destination)
        End If
    End Sub

    Public Async Function CopyWithProgressAsync(input As Stream, output As Stream, token As CancellationToken,
                                                Optional idleMilliseconds As Integer = 2 * 60 * 1000) As Task(Of Long)
        Dim buffer = New Byte(65535) {}
        Dim total As Long = 0
        Do While True
            Dim bytesRead As Integer
            ' A new linked source for each read restarts the timer after every chunk, so the
            ' default 120000 ms allows two minutes without data, not two minutes in total.
            Using timeoutSource = CancellationTokenSource.CreateLinkedTokenSource(token)
                timeoutSource.CancelAfter(idleMilliseconds)
                ' Disposing the input unblocks a read that does not observe the token.
                Using registration = timeoutSource.Token.Register(Sub()
                                                                      Try
                                                                          input.Dispose()
                                                                      Catch
                                                                      End Try
                                                                  End Sub)
                    Try
                        bytesRead = Await input.ReadAsync(buffer, 0, buffer.Length, timeoutSource.Token).ConfigureAwait(False)
                    Catch ex As Exception When timeoutSource.IsCancellationRequested AndAlso Not token.IsCancellationRequested
                        ' Integer division reports whole minutes, so 90000 ms shows as 1.
                        Throw New TimeoutException($"Download je prekinut nakon isteka vremena ""{idleMilliseconds \ 60000}"" minuta bez napretka.")
                    End Try
                End Using
            End Using
            If bytesRead = 0 Then Exit Do
            Await output.WriteAsync(buffer, 0, bytesRead, token).ConfigureAwait(False)
            total += bytesRead
        Loop
        Return total
    End Function

    Public Async Function DownloadStagedAsync(client As HttpClient, url As String, destination As String,
                                              Optional token As CancellationToken = Nothing,
                                              Optional idleMilliseconds As Integer = 2 * 60 * 1000) As Task(Of String)
        Dim staging = destination & ".download-" & Guid.NewGuid().ToString("N")
        Dim committed = False
        Try
            ' GetFullPath guarantees a directory part even for a bare file name.
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(destination)))
            ' ResponseHeadersRead returns once the headers arrive, so the body is streamed rather
            ' than buffered in memory.
            Using response = Await client.GetAsync(url, HttpCompletionOption.ResponseHeadersRead, token).ConfigureAwait(False)
                response.EnsureSuccessStatusCode()
                Using input = Await response.Content.ReadAsStreamAsync().ConfigureAwait(False)
                    ' CreateNew fails rather than overwrite if the staging name already exists.
                    Using output = New FileStream(staging, FileMode.CreateNew, FileAccess.Write, FileShare.None, 65536, True)
                        Dim bytesDownloaded = Await CopyWithProgressAsync(input, output, token, idleMilliseconds).ConfigureAwait(False)
                        Dim expectedBytes = response.Content.Headers.ContentLength
                        ' Completeness is only checked when the server sent a length.
                        If expectedBytes.HasValue AndAlso bytesDownloaded <> expectedBytes.Value Then
                            Throw New IOException("Preuzeti fajl nije potpun.")
                        End If
                        If bytesDownloaded = 0 Then Throw New IOException("Preuzeti fajl je prazan.")
                        Await output.FlushAsync(token).ConfigureAwait(False)
                    End Using
                End Using
            End Using
            ' This is reached only after the Using blocks have closed the file, so Finally keeps
            ' it.
            committed = True
            Return staging
        Finally
            If Not committed Then
                Try
                    If File.Exists(staging) Then File.Delete(staging)
                Catch
                End Try
            End If
        End Try
    End Function
End Module

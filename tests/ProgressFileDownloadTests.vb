''' <summary>
''' Tests the staged-download helpers against a canned HTTP handler and fresh temp folders. A
''' download must land in a side file next to the destination, and a failed download must leave
''' nothing behind. A commit then moves that side file onto the destination, whether or not the
''' destination already exists. The copy loop must raise its own TimeoutException when reads stall,
''' but let the caller's cancellation through.
''' </summary>
Public Class ProgressFileDownloadTests

    ' Answers every request with the response a test gives it, so no server is needed.
    Private Class AnswerHandler
        Inherits HttpMessageHandler

        ''' <summary>
        ''' The same response object is returned for every request, so each client built by Answer
        ''' serves exactly one test's scripted reply.
        ''' </summary>
        Private ReadOnly _response As HttpResponseMessage

        Public Sub New(ByVal response As HttpResponseMessage)
            _response = response
        End Sub

        ''' <summary>
        ''' Completes at once, ignoring both the request and the token; nothing ever goes over the
        ''' network.
        ''' </summary>
        Protected Overrides Function SendAsync(ByVal request As HttpRequestMessage, ByVal ct As CancellationToken) As Task(Of HttpResponseMessage)
            Return Task.FromResult(_response)
        End Function
    End Class

    Private Const Url As String = "http://127.0.0.1/a.dll"

    Private Shared Function NewFolder() As String
        ' The GUID in "N" form gives each test its own folder, so tests running in parallel never
        ' see each other's files.
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "staged-test-" & Guid.NewGuid().ToString("N"))).FullName
    End Function

    Private Shared Function Answer(ByVal status As HttpStatusCode, ByVal body As String, Optional ByVal length As Long? = Nothing) As HttpClient
        Dim content As New StringContent(body)
        ' Overriding Content-Length lets a test advertise more bytes than the body holds, e.g.
        ' body "abc" with 10 advertises 10 bytes but delivers 3.
        If length.HasValue Then content.Headers.ContentLength = length
        Return New HttpClient(New AnswerHandler(New HttpResponseMessage(status) With {.Content = content}))
    End Function

    <Fact>
    Public Async Function DownloadStagedLandsBesideTheUntouchedDestination() As Task
        Dim dest As String = Path.Combine(NewFolder(), "a.dll")
        File.WriteAllText(dest, "staro")

        Dim staged As String = Await DownloadStagedAsync(Answer(HttpStatusCode.OK, "novo"), Url, dest)

        ' The staged file is named from dest, so it sits in the same folder as the file it will
        ' later replace.
        Assert.StartsWith(dest & ".download-", staged)
        Assert.Equal("novo", File.ReadAllText(staged))
        ' Downloading must not touch the existing destination; only a commit does.
        Assert.Equal("staro", File.ReadAllText(dest))
    End Function

    <Fact>
    Public Async Function DownloadStagedFailsOnShortEmptyOrErrorAndLeavesNoStagingFile() As Task
        Dim folder As String = NewFolder()
        Dim dest As String = Path.Combine(folder, "a.dll")

        ' The header promises 10 bytes and the body has 3.
        Dim shortBody = Await Assert.ThrowsAsync(Of IOException)(Function() DownloadStagedAsync(Answer(HttpStatusCode.OK, "abc", 10), Url, dest))
        Assert.Equal("Preuzeti fajl nije potpun.", shortBody.Message)
        Dim emptyBody = Await Assert.ThrowsAsync(Of IOException)(Function() DownloadStagedAsync(Answer(HttpStatusCode.OK, ""), Url, dest))
        Assert.Equal("Preuzeti fajl je prazan.", emptyBody.Message)
        Await Assert.ThrowsAsync(Of HttpRequestException)(Function() DownloadStagedAsync(Answer(HttpStatusCode.InternalServerError, "greška"), Url, dest))

        ' Checked after all three failures: neither a staging file nor the destination was left in
        ' the folder.
        Assert.Empty(Directory.GetFileSystemEntries(folder))
    End Function

    <Fact>
    Public Sub CommitStagedReplacesOrMoves()
        Dim folder As String = NewFolder()
        Dim dest As String = Path.Combine(folder, "a.dll")

        File.WriteAllText(dest & ".1", "prvi")
        ' First commit, with no destination yet, so the staged file is moved into place.
        CommitStaged(dest & ".1", dest)
        Assert.Equal("prvi", File.ReadAllText(dest))

        File.WriteAllText(dest & ".2", "drugi")
        ' Second commit, with the destination already present, so its contents are replaced.
        CommitStaged(dest & ".2", dest)
        Assert.Equal("drugi", File.ReadAllText(dest))
        ' Only the destination remains, so both staged sources were consumed.
        Assert.Equal({dest}, Directory.GetFiles(folder))
    End Sub

    <Fact>
    Public Async Function CopyTimesOutOnAStallButPassesCallerCancellationOn() As Task
        ' A pipe nobody writes to stalls every read.
        Await Assert.ThrowsAsync(Of TimeoutException)(
            Function() CopyWithProgressAsync(New Pipe().Reader.AsStream(), Stream.Null, CancellationToken.None, 200))

        ' The caller cancels after 200 ms, well before the 60-second stall timeout. The error must
        ' therefore be a cancellation, and ThrowsAnyAsync also accepts subclasses such as
        ' TaskCanceledException.
        Using caller As New CancellationTokenSource(200)
            Await Assert.ThrowsAnyAsync(Of OperationCanceledException)(
                Function() CopyWithProgressAsync(New Pipe().Reader.AsStream(), Stream.Null, caller.Token, 60000))
        End Using
    End Function
End Class

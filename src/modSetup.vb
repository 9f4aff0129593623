''' <summary>
''' Module-level and public, so any installer code can read or overwrite it.
''' </summary>
Module modSetup
    Public MacAdresa As String

    ' Progress(Of T) posts to the thread pool, so in a console its lines could come out of order
    ' or after exit; this one writes each report at once.
    Private Class ConsoleProgress(Of T)
        Implements IProgress(Of T)

        Private ReadOnly _format As String

        Public Sub New(ByVal format As String)
            _format = format
        End Sub

        Public Sub Report(ByVal value As T) Implements IProgress(Of T).Report
            Console.WriteLine(_format, value)
        End Sub
    End Class

    Public Function Main() As Integer
        Try
            DownloadAllAsync(GetStagingBinFolder(), New ConsoleProgress(Of Integer)("{0}%"), New ConsoleProgress(Of String)("{0}")).GetAwaiter().GetResult()
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine("Greška: " & ex.Message)
            Return 1
        End Try
    End Function
End Module

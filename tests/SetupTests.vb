' Every test that touches SetupPackageDownloader stays in this class, one xunit collection, since
' the module reads HTTP_SETUP_BASE_URL once, and WebFolder sets it first.
Public Class SetupTests
    Implements IClassFixture(Of WebFolder)

    Private ReadOnly _web As WebFolder

    Public Sub New(ByVal web As WebFolder)
        _web = web
        ' The fixture is shared by every test in the class, so clearing it gives each test an
        ' empty web folder.
        _web.Files.Clear()
    End Sub

    <Fact>
    Public Sub MainStagesOnlyTheFilesTheRulesKeep()
        ' Mixes files the rules should keep with ones they should drop (php, db, txt), at the top
        ' level and under lib/.
        For Each name In {"BrataVik.exe", "BrataVik_klijent.exe", "BrataVik.exe.config", "index.php", "bratavik.db", "napomena.txt",
                          "lib/BrataVik.Common.dll", "lib/podesavanja klijenta.xml", "lib/cache.db"}
            _web.Files(name) = "sadržaj " & name
        Next

        ' Zero is the success exit code.
        Assert.Equal(0, modSetup.Main())

        ' Lands under DataHome because WebFolder points XDG_DATA_HOME there.
        Dim bin As String = Path.Combine(_web.DataHome, "Mitero", "BrataVikSetup", "web-bin")
        ' Ordinal sorting makes the comparison independent of directory enumeration order and
        ' culture.
        Dim staged = Directory.GetFiles(bin, "*", SearchOption.AllDirectories).Select(Function(f) Path.GetRelativePath(bin, f)).OrderBy(Function(f) f, StringComparer.Ordinal)
        ' lib/cache.db is dropped like the top-level .db, and the name containing a space survives
        ' the escaped listing.
        Assert.Equal({"BrataVik.exe", "BrataVik.exe.config", "BrataVik_klijent.exe", "lib/BrataVik.Common.dll", "lib/podesavanja klijenta.xml"}, staged)
        Assert.Equal("sadržaj lib/podesavanja klijenta.xml", File.ReadAllText(Path.Combine(bin, "lib", "podesavanja klijenta.xml")))
    End Sub

    <Fact>
    Public Async Function DownloadAllRefusesBlankFolderEmptyListingAndMissingExecutable() As Task
        Dim bin As String = Path.Combine(_web.DataHome, "refuse")
        ' A whitespace-only folder is rejected with ArgumentException.
        Await Assert.ThrowsAsync(Of ArgumentException)(Function() DownloadAllAsync(" ", Nothing, Nothing))

        ' The listing now holds only files the rules drop, which counts as no installation files.
        _web.Files("index.php") = "<?php"
        _web.Files("lib/cache.db") = "db"
        Dim ex = Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() DownloadAllAsync(bin, Nothing, Nothing))
        Assert.StartsWith("Na web adresi nema instalacionih fajlova", ex.Message)

        ' The main executable alone is not enough; the client executable is also required.
        _web.Files("BrataVik.exe") = "exe"
        ex = Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() DownloadAllAsync(bin, Nothing, Nothing))
        Assert.StartsWith("Na webu nedostaje obavezni fajl: BrataVik_klijent.exe", ex.Message)
    End Function

    <Fact>
    Public Sub WipeStagingLeavesOnlyAnEmptyLib()
        Dim bin As String = Path.Combine(_web.DataHome, "wipe")
        Directory.CreateDirectory(Path.Combine(bin, "lib", "stari"))
        File.WriteAllText(Path.Combine(bin, "BrataVik.exe"), "staro")
        File.WriteAllText(Path.Combine(bin, "lib", "stari", "a.dll"), "staro")

        WipeStaging(bin)

        ' Files and nested folders are gone, and only lib itself is left.
        Assert.Equal({Path.Combine(bin, "lib")}, Directory.GetFileSystemEntries(bin))
        Assert.Empty(Directory.GetFileSystemEntries(Path.Combine(bin, "lib")))
    End Sub
End Class

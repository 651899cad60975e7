Imports SolriTro.Compression
Imports Xunit

Public Class SolriTroHelperTests
    Inherits TempFolderTest

    ''' <summary>
    ''' Each test's helper archives into and deletes from its own temp Folder, so the checks on
    ''' missing files show what Compress removed.
    ''' </summary>
    Private Function NewHelper() As SolriTroHelper
        Dim helper As New SolriTroHelper
        helper.DestinationPath = Folder
        helper.DeleteOriginalFiles = True
        Return helper
    End Function

    <Fact>
    Public Sub Compress_ArchivesTheMatchingFilesIntoTodaysZipAndDeletesThem()
        MakeFile("a.txt", "a")
        MakeFile("b.txt", "b")
        MakeFile("keep.dat", "k")
        Dim helper As SolriTroHelper = NewHelper()
        helper.SearchPattern = "*.txt"
        helper.Compress()

        ' The day's archive is expected to be named by two-digit month, two-digit day and
        ' four-digit year with no separators, plus ".zip".
        Dim archive As String = IO.Path.Combine(Folder, Today.ToString("MMddyyyy") & ".zip")
        ' keep.dat does not match "*.txt", so it stays out of the archive and stays on disk.
        Assert.Equal(New String() {"a.txt", "b.txt"}, EntryNames(archive))
        Assert.False(IO.File.Exists(Folder & "/a.txt"))
        Assert.True(IO.File.Exists(Folder & "/keep.dat"))
    End Sub

    <Fact>
    Public Sub Extract_BringsTheArchivedFilesBack()
        MakeFile("a.txt", "alpha")
        Dim helper As SolriTroHelper = NewHelper()
        helper.ArchiveName = "backup.zip"
        helper.Compress()
        helper.Extract()
        Assert.Equal("alpha", IO.File.ReadAllText(Folder & "/a.txt"))
    End Sub

    <Fact>
    Public Sub Compress_SecondRunTheSameDay_ArchivesTheNewFiles()
        MakeFile("a.txt", "a")
        NewHelper().Compress()
        MakeFile("e.txt", "e")
        ' The day's zip now matches "*.*" too
        NewHelper().Compress()
        ' After the second run, the new file is in the day's zip and gone from the folder.
        Assert.Contains("e.txt", EntryNames(IO.Path.Combine(Folder, Today.ToString("MMddyyyy") & ".zip")))
        Assert.False(IO.File.Exists(Folder & "/e.txt"))
    End Sub

    <Fact>
    Public Sub Compress_KeepsTheFilesWhenNoArchiveWasWritten()
        MakeFile("a.txt", "a")
        ' CompressFiles cannot read a file held open without sharing
        Using IO.File.Open(MakeFile("b", "b"), IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None)
            ' Compress must return without an exception here, and a.txt surviving shows the files
            ' are kept when the archive fails.
            NewHelper().Compress()
        End Using
        Assert.True(IO.File.Exists(Folder & "/a.txt"))
    End Sub

End Class

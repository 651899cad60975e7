Imports ICSharpCode.SharpZipLib.Zip
Imports SolriTro.Compression
Imports Xunit

Public Class ZipTests
    Inherits TempFolderTest

    <Fact>
    Public Sub CompressFile_WritesBesideTheFileOrIntoAGivenArchiveAtTheLevel()
        ' 4000 repeated bytes deflate to almost nothing, so the size checks below clearly separate
        ' the stored level from High.
        Dim source As String = MakeFile("r.txt", New String("x"c, 4000))
        ' With only a path, the archive goes beside the file as r.zip, and its single entry is
        ' named by the source's full path.
        Assert.True(Zip.CompressFile(source))
        Dim full() As String = EntryNames(IO.Path.Combine(Folder, "r.zip"))
        Assert.Equal(source, Assert.Single(full))

        Assert.True(Zip.CompressFile(source, Folder & "/none.zip", Zip.CompressionLevel.None, False, False, True))
        Assert.True(Zip.CompressFile(source, Folder & "/high.zip", Zip.CompressionLevel.High, False, False, True))
        Dim stored As Zip.Entry = Zip.GetEntries(Folder & "/none.zip")(0)
        Assert.Equal("r.txt", stored.Name)
        ' The test expects the stored copy to take more than the 4000 input bytes, while High
        ' shrinks it below 100.
        Assert.True(stored.CompressedSize > 4000)
        Assert.True(Zip.GetEntries(Folder & "/high.zip")(0).CompressedSize < 100)
    End Sub

    <Fact>
    Public Sub CompressFolder_FollowsRecursionHiddenFilesAndPathType()
        MakeFile("data/a.txt", "a")
        MakeFile("data/sub/b.txt", "b")
        MakeFile("data/.hidden", "h")
        Dim data As String = IO.Path.Combine(Folder, "data")

        ' With both flags True, the sub folder is walked and .hidden is left out; Relative names
        ' entries below data, using "/" as the separator.
        Assert.True(Zip.CompressFolder(data, Folder & "/relative.zip", True, True, Zip.CompressionLevel.Medium, Zip.PathType.Relative, False, False))
        Assert.Equal(New String() {"a.txt", "sub/b.txt"}, EntryNames(Folder & "/relative.zip"))

        Assert.True(Zip.CompressFolder(data, Folder & "/flat.zip", False, False, Zip.CompressionLevel.Medium, Zip.PathType.None, False, False))
        ' With both flags False, sub is skipped and .hidden is kept; ordinal sorting puts '.'
        ' before 'a', and PathType.None keeps bare names.
        Assert.Equal(New String() {".hidden", "a.txt"}, EntryNames(Folder & "/flat.zip"))
    End Sub

    <Fact>
    Public Sub CompressFiles_Relative_NamesEntriesBelowTheCommonRoot()
        Dim logs() As String = {MakeFile("logs/a.txt", "a"), MakeFile("logs/b", "b")}
        ' Both files sit in logs, so that folder is the common root and the entries are named
        ' a.txt and b.
        Assert.True(Zip.CompressFiles(logs, Folder & "/r1.zip", Zip.CompressionLevel.High, Zip.PathType.Relative, False, True))
        Assert.Equal(New String() {"a.txt", "b"}, EntryNames(Folder & "/r1.zip"))

        ' "log" is a prefix of "logs" but not its folder
        Dim mixed() As String = {MakeFile("log/d.txt", "d"), logs(0)}
        ' The common root must end at a folder boundary: matching characters alone would take
        ' Folder/log as the root and give the names "/d.txt" and "s/a.txt".
        Assert.True(Zip.CompressFiles(mixed, Folder & "/r2.zip", Zip.CompressionLevel.High, Zip.PathType.Relative, False, True))
        Assert.Equal(New String() {"log/d.txt", "logs/a.txt"}, EntryNames(Folder & "/r2.zip"))

        ' Relative names of files in the current folder
        Dim current As String = Environment.CurrentDirectory
        Environment.CurrentDirectory = Folder & "/logs"
        Try
            ' The bare file names and the archive path resolve against the current directory, so
            ' r3.zip lands in logs.
            Assert.True(Zip.CompressFiles(New String() {"a.txt", "b"}, "r3.zip", Zip.CompressionLevel.High, Zip.PathType.Relative, False, True))
        Finally
            ' The current directory is shared by the whole process, so it is restored even when
            ' the call throws; otherwise later relative paths would shift.
            Environment.CurrentDirectory = current
        End Try
        Assert.Equal(New String() {"a.txt", "b"}, EntryNames(Folder & "/logs/r3.zip"))
    End Sub

    <Fact>
    Public Sub CompressFiles_ExistingArchiveWithoutOverwrite_Throws()
        Dim archive As String = MakeFile("old.zip", "old")
        ' old.zip already exists and the last argument is False, so the call is expected to throw
        ' IOException and leave the file as it was.
        Assert.Throws(Of IO.IOException)(Function() Zip.CompressFiles(New String() {MakeFile("a.txt", "a")}, archive, Zip.CompressionLevel.Medium, Zip.PathType.None, False, False))
        Assert.Equal("old", IO.File.ReadAllText(archive))
    End Sub

    <Fact>
    Public Sub GetEntries_ListsEntriesWhoseIndexExtractsThatEntry()
        Dim files() As String = {MakeFile("in/a.txt", "alpha"), MakeFile("in/b.txt", "bravo!")}
        Dim archive As String = Folder & "/list.zip"
        Assert.True(Zip.CompressFiles(files, archive, Zip.CompressionLevel.Medium, Zip.PathType.None, False, True))

        Dim entries() As Zip.Entry = Zip.GetEntries(archive)
        Assert.Equal(New String() {"a.txt", "b.txt"}, Array.ConvertAll(entries, Function(e) e.Name))
        ' Size is the uncompressed length: 5 bytes for "alpha" and 6 for "bravo!". PathType.None
        ' drops the in folder from the names.
        Assert.Equal(New Long() {5, 6}, Array.ConvertAll(entries, Function(e) e.Size))

        ' The Index comes from GetEntries, so listing and extracting agree on which entry is
        ' which; only b.txt reaches out.
        Assert.True(Zip.ExtractEntryByIndex(archive, Folder & "/out", entries(1).Index))
        Assert.Equal(New String() {Folder & "/out/b.txt"}, IO.Directory.GetFiles(Folder & "/out"))
        Assert.Equal("bravo!", IO.File.ReadAllText(Folder & "/out/b.txt"))
    End Sub

    <Fact>
    Public Sub ExtractEntriesByName_ExtractsTheNamedEntriesOnly()
        Dim files() As String = {MakeFile("in/a.txt", "a"), MakeFile("in/b.txt", "b"), MakeFile("in/c.txt", "c")}
        Dim archive As String = Folder & "/names.zip"
        Assert.True(Zip.CompressFiles(files, archive, Zip.CompressionLevel.Medium, Zip.PathType.None, False, False))

        ' Without a destination, the entry is written beside the archive, in Folder.
        Assert.True(Zip.ExtractEntryByName(archive, "b.txt"))
        Assert.Equal("b", IO.File.ReadAllText(Folder & "/b.txt"))
        Assert.True(Zip.ExtractEntriesByName(archive, Folder & "/out", New String() {"a.txt", "c.txt"}))
        Assert.Equal(New String() {Folder & "/out/a.txt", Folder & "/out/c.txt"}, IO.Directory.GetFiles(Folder & "/out").OrderBy(Function(f) f).ToArray())
        ' A name that is not in the archive gives False rather than an exception.
        Assert.False(Zip.ExtractEntryByName(archive, "missing.txt"))
    End Sub

    <Fact>
    Public Sub ExtractAllEntries_RestoresNestedEntriesIntoFolders()
        MakeFile("data/a.txt", "a")
        MakeFile("data/sub/b.txt", "b")
        Dim archive As String = Folder & "/all.zip"
        Assert.True(Zip.CompressFolder(Folder & "/data", archive, True, False, Zip.CompressionLevel.Medium, Zip.PathType.Relative, False, False))

        Assert.True(Zip.ExtractAllEntries(archive, Folder & "/out"))
        Assert.Equal("a", IO.File.ReadAllText(Folder & "/out/a.txt"))
        Assert.Equal("b", IO.File.ReadAllText(Folder & "/out/sub/b.txt"))
        ' With no destination, the same archive restores its relative tree beside the archive.
        Assert.True(Zip.ExtractAllEntries(archive))
        Assert.Equal("b", IO.File.ReadAllText(Folder & "/sub/b.txt"))

        ' Folder entries, as many tools write them
        Using output As New ZipOutputStream(IO.File.Create(Folder & "/dirs.zip"))
            output.PutNextEntry(New ZipEntry("dir/"))
            output.PutNextEntry(New ZipEntry("dir/f.txt"))
            output.Write(New Byte() {65}, 0, 1)
            output.PutNextEntry(New ZipEntry("empty/"))
        End Using
        ' The "dir/" and "empty/" entries carry no data; the empty one must still yield a folder,
        ' and the file below dir/ lands inside it.
        Assert.True(Zip.ExtractAllEntries(Folder & "/dirs.zip", Folder & "/dirs"))
        Assert.Equal("A", IO.File.ReadAllText(Folder & "/dirs/dir/f.txt"))
        Assert.True(IO.Directory.Exists(Folder & "/dirs/empty"))
        ' PathType.None reduces each name to its last part, so the folder entries yield nothing
        ' and only f.txt is written.
        Assert.True(Zip.ExtractAllEntries(Folder & "/dirs.zip", Folder & "/flat", Zip.PathType.None, False, False))
        Assert.Equal(New String() {Folder & "/flat/f.txt"}, IO.Directory.GetFileSystemEntries(Folder & "/flat"))
    End Sub

    <Fact>
    Public Sub Extract_OverExistingFiles_ThrowsOrKeepsThemWhenExtractionFails()
        Dim source As String = MakeFile("a.txt", "new")
        Assert.True(Zip.CompressFile(source, Folder & "/a.zip", Zip.CompressionLevel.Medium, False, False, False))
        IO.File.WriteAllText(source, "old")
        ' Extracting beside the archive would replace a.txt; without overwrite, the call throws
        ' and the file keeps "old".
        Assert.Throws(Of IO.IOException)(Function() Zip.ExtractAllEntries(Folder & "/a.zip"))
        Assert.Equal("old", IO.File.ReadAllText(source))

        ' With overwrite, a later entry that cannot be placed gives the earlier file back
        MakeFile("in/a.txt", "new")
        MakeFile("in/x/y.txt", "y")
        Assert.True(Zip.CompressFolder(Folder & "/in", Folder & "/two.zip", True, False, Zip.CompressionLevel.Medium, Zip.PathType.Relative, False, False))
        ' A file named x blocks the folder that x/y.txt needs, so that entry cannot be placed.
        MakeFile("x", "a file where the folder x goes")
        Assert.False(Zip.ExtractAllEntries(Folder & "/two.zip", Folder, Zip.PathType.Relative, True, False))
        Assert.Equal("old", IO.File.ReadAllText(source))
    End Sub

    <Fact>
    Public Sub Extract_EntryOutsideTheDestination_GivesFalse()
        Dim archive As String = Folder & "/evil.zip"
        Using output As New ZipOutputStream(IO.File.Create(archive))
            ' "../" climbs out of the destination; the expected False and the absent
            ' Folder/evil.txt show the entry is refused rather than written above out.
            output.PutNextEntry(New ZipEntry("../evil.txt"))
            output.Write(New Byte() {65}, 0, 1)
        End Using
        Assert.False(Zip.ExtractAllEntries(archive, Folder & "/out"))
        Assert.False(IO.File.Exists(Folder & "/evil.txt"))
    End Sub

    <Fact>
    Public Sub VerifyArchive_FindsDamagedEntryData()
        Dim source As String = MakeFile("a.txt", "plain text kept as it is")
        Dim archive As String = Folder & "/a.zip"
        ' Level None stores the text as it is, so its bytes can be found and changed inside the
        ' archive file.
        Assert.True(Zip.CompressFile(source, archive, Zip.CompressionLevel.None, False, False, False))
        Assert.True(Zip.VerifyArchive(archive, True))

        Dim bytes() As Byte = IO.File.ReadAllBytes(archive)
        Dim at As Integer = Text.Encoding.ASCII.GetString(bytes).IndexOf("kept")
        ' Changing one letter's case keeps every length the same, so only a check of the content
        ' itself can show the data was damaged.
        bytes(at) = CByte(AscW("K"c))
        IO.File.WriteAllBytes(archive, bytes)
        Assert.False(Zip.VerifyArchive(archive, True))
    End Sub

End Class

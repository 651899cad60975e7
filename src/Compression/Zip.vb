' Wraps SharpZipLib to build and unpack zip archives through static methods of one class. The
' compression overloads funnel into a private CompressFiles, which writes the sources into a
' temporary archive, checks each file's CRC32 against its entry, tests the archive, and only then
' moves it to the target name. The extraction overloads turn names, or the whole archive, into
' entry indices and hand them to ExtractEntriesByIndex, which unpacks to temporary files, moves
' them to their targets and rolls back on any failure. GetEntryPath keeps targets inside their
' base folder, and GetChecksum and CopyStream serve both directions. Entry gives read-only views
' of the entries GetEntries lists.
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core
Imports ICSharpCode.SharpZipLib.Zip.Compression.Streams
Imports ICSharpCode.SharpZipLib.Checksums

Namespace Compression
    ''' <summary>
    ''' The constructor is private and each method of Zip is Shared, so the class cannot be
    ''' instantiated outside itself and is used only through its static methods.
    ''' </summary>
    Public NotInheritable Class Zip

#Region " Enumerations "

        ''' <summary>
        ''' The values 0 to 9 are passed straight to ZipOutputStream.SetLevel as the deflate level,
        ''' where 0 stores data uncompressed and 9 compresses hardest.
        ''' </summary>
        Public Enum CompressionLevel As Integer
            None = 0
            Lowest = 1
            Low = 2
            MediumLow = 3
            LowMedium = 4
            Medium = 5
            HighMedium = 6
            MediumHigh = 7
            High = 8
            Highest = 9
        End Enum

        ''' <summary>
        ''' In extraction, None keeps only the entry's file name under the destination, Relative
        ''' keeps the whole entry path under it, and Full places the entry path under the
        ''' destination's drive root. In compression, each value picks which name transform, if any,
        ''' builds the entry names.
        ''' </summary>
        Public Enum PathType
            None
            Relative
            Full
        End Enum

#End Region

#Region " Class Variables "

        Private Const DEFAULT_LEVEL As CompressionLevel = CompressionLevel.Medium

#End Region


#Region " Constructors "

        Private Sub New()
            MyBase.New()
        End Sub

#End Region

#Region " Properties "

        ''' <summary>
        ''' The overloads that take no level argument pass CompressionLevel.Medium themselves rather
        ''' than reading this property.
        ''' </summary>
        Public Shared ReadOnly Property DefaultLevel() As CompressionLevel
            Get
                Return DEFAULT_LEVEL
            End Get
        End Property

        ' Structure representing ZipEntries
        Public Structure Entry
            ''' <summary>
            ''' This is Nothing for a default Entry, so every property checks it before touching the
            ''' wrapped entry.
            ''' </summary>
            Private m_Entry As ZipEntry

            ''' <summary>
            ''' Friend, so only this assembly, as GetEntries does, wraps a library entry.
            ''' </summary>
            Friend Sub New(ByVal entry As ZipEntry)
                m_Entry = entry
            End Sub

            Public ReadOnly Property Name() As String
                Get
                    If m_Entry Is Nothing Then
                        Return Nothing
                    End If
                    Return m_Entry.Name
                End Get
            End Property

            ''' <summary>
            ''' For a default Entry, Nothing converts to 0 for a Long, so Size, CompressedSize and
            ''' Checksum read 0, while Name reads Nothing.
            ''' </summary>
            Public ReadOnly Property Size() As Long
                Get
                    If m_Entry Is Nothing Then
                        Return Nothing
                    End If
                    Return m_Entry.Size
                End Get
            End Property

            Public ReadOnly Property ModifiedDate() As Date
                Get
                    If m_Entry Is Nothing Then
                        Return Date.MinValue
                    End If
                    Return m_Entry.DateTime
                End Get
            End Property

            ''' <summary>
            ''' The external attributes are cast straight to FileAttributes, matching CompressFiles,
            ''' which stores the source file's Attributes there. A default Entry reads 0, that is,
            ''' no flags.
            ''' </summary>
            Public ReadOnly Property Attributes() As IO.FileAttributes
                Get
                    If m_Entry Is Nothing Then Return Nothing
                    Return CType(m_Entry.ExternalFileAttributes, IO.FileAttributes)
                End Get
            End Property

            Public ReadOnly Property CompressedSize() As Long
                Get
                    If m_Entry Is Nothing Then Return Nothing
                    Return m_Entry.CompressedSize
                End Get
            End Property

            Public ReadOnly Property Checksum() As Long
                Get
                    If m_Entry Is Nothing Then Return Nothing
                    Return m_Entry.Crc
                End Get
            End Property

            ''' <summary>
            ''' This is the entry's index in the archive, the value ExtractEntryByIndex takes; -1
            ''' marks a default Entry.
            ''' </summary>
            Public ReadOnly Property Index() As Integer
                Get
                    If m_Entry Is Nothing Then
                        Return -1
                    End If
                    Return m_Entry.ZipFileIndex
                End Get
            End Property

        End Structure

#End Region

#Region " Methods "

#Region " Compression "

#Region " Compress File "

        ''' <summary>
        ''' The archive name is the source with its extension changed, so "C:\a\report.txt" gives
        ''' "C:\a\report.zip". Since overwrite is False, an existing archive of that name makes
        ''' File.Open throw.
        ''' </summary>
        Public Shared Function CompressFile(ByVal sourceName As String) As Boolean
            Return CompressFiles(New String() {sourceName}, _
                IO.Path.ChangeExtension(sourceName, ".zip"), _
                CompressionLevel.Medium, PathType.Full, False, False)
        End Function

        Public Shared Function CompressFile(ByVal sourceName As String, _
                ByVal archiveName As String) As Boolean
            Return CompressFiles(New String() {sourceName}, archiveName, _
                CompressionLevel.Medium, PathType.Full, False, False)
        End Function

        ''' <summary>
        ''' includePath True maps to PathType.Full and False to PathType.None, which keeps only the
        ''' file name. IIf returns Object, hence the CType.
        ''' </summary>
        Public Shared Function CompressFile(ByVal sourceName As String, _
                ByVal archiveName As String, ByVal level As CompressionLevel, _
                ByVal includePath As Boolean, ByVal overwrite As Boolean, _
                 ByVal testData As Boolean) As Boolean
            Return CompressFiles(New String() {sourceName}, archiveName, level, _
                CType(IIf(includePath, PathType.Full, PathType.None), PathType), overwrite, testData)
        End Function

#End Region

#Region " Compress Folder "

        ''' <summary>
        ''' The archive goes beside the folder, so "C:\data" gives "C:\data.zip". Subfolders are
        ''' included and hidden files are left out.
        ''' </summary>
        Public Shared Function CompressFolder(ByVal sourceName As String) _
                As Boolean
            Return CompressFiles(GetFiles(sourceName, True, True), sourceName & ".zip", CompressionLevel.Medium, New ZipNameTransform(False), False, False)
        End Function

        Public Shared Function CompressFolder(ByVal sourceName As String, _
                ByVal archiveName As String) As Boolean
            Return CompressFiles(GetFiles(sourceName, True, True), archiveName, CompressionLevel.Medium, New ZipNameTransform(False), False, False)
        End Function

        ''' <summary>
        ''' Relative hands the transform the folder itself as its base, whereas CompressFiles with
        ''' Relative derives the base from the files' common root.
        ''' </summary>
        Public Shared Function CompressFolder(ByVal sourceName As String, _
                ByVal archiveName As String, ByVal recursive As Boolean, _
                ByVal excludeHidden As Boolean, ByVal level As CompressionLevel, _
                ByVal includePath As PathType, ByVal overwrite As Boolean, _
                ByVal testData As Boolean) As Boolean
            Dim transform As ZipNameTransform = Nothing
            Select Case includePath
                Case PathType.None
                    transform = Nothing
                Case PathType.Relative
                    transform = New ZipNameTransform(True, sourceName)
                Case PathType.Full
                    transform = New ZipNameTransform(False)
            End Select
            Return CompressFiles(GetFiles(sourceName, recursive, excludeHidden), archiveName, level, transform, overwrite, testData)
        End Function

#End Region

#Region " Compress Files "

        ''' <summary>
        ''' Uses the same transform that PathType.Full gives, at the Medium level, without overwrite
        ''' and without testing entry data.
        ''' </summary>
        Public Shared Function CompressFiles(ByVal sourceNames() As String, _
                ByVal archiveName As String) As Boolean
            Dim transform As ZipNameTransform = New ZipNameTransform(False)
            Return CompressFiles(sourceNames, archiveName, CompressionLevel.Medium, transform, False, False)
        End Function

        Public Shared Function CompressFiles(ByVal sourceNames() As String, _
                ByVal archiveName As String, ByVal level As CompressionLevel, _
                ByVal includePath As PathType, ByVal overwrite As Boolean, _
                ByVal testData As Boolean) As Boolean
            Dim transform As ZipNameTransform = Nothing
            Select Case includePath
                Case PathType.None
                    transform = Nothing
                Case PathType.Relative
                    ' GetCommonRoot gives String.Empty when the files share no folder, and the
                    ' transform then receives that.
                    transform = New ZipNameTransform(True, GetCommonRoot(sourceNames))
                Case PathType.Full
                    transform = New ZipNameTransform(False)
            End Select
            Return CompressFiles(sourceNames, archiveName, level, transform, overwrite, testData)
        End Function

        ''' <summary>
        ''' Opens the target first, so a clash with an existing archive shows before any work is
        ''' done, and holds that handle, reserving the name, until the result is known. Returns True
        ''' only if every source was added, every CRC matched and VerifyArchive passed. On False, no
        ''' file is left under archiveName.
        ''' </summary>
        Private Shared Function CompressFiles(ByVal sourceNames() As String, _
                ByVal archiveName As String, ByVal level As CompressionLevel, _
                ByVal transform As ZipNameTransform, _
                ByVal overwrite As Boolean, ByVal testData As Boolean) As Boolean

            Dim archiveFileHandle As IO.FileStream

            ' Open the archive in the appropriate read/write mode
            If overwrite Then
                ' FileMode.Create truncates an existing archive at once, so its old contents are
                ' lost whatever the outcome.
                archiveFileHandle = _
                    IO.File.Open(archiveName, IO.FileMode.Create)
            Else
                ' CreateNew throws IOException when the archive exists. That exception is not
                ' caught here and reaches the caller.
                archiveFileHandle = _
                    IO.File.Open(archiveName, IO.FileMode.CreateNew)
            End If

            ' Initialize temporary compressed archive
            Dim tempArchiveName As String = IO.Path.GetTempFileName
            Dim tempArchiveHandle As IO.FileStream
            Dim tempArchive As ZipOutputStream
            Try
                ' GetTempFileName has already made an empty file. Create truncates it, and on
                ' failure the catch deletes it along with the target that was just created or
                ' truncated.
                tempArchiveHandle = IO.File.Open(tempArchiveName, _
                    IO.FileMode.Create)
                tempArchive = New ZipOutputStream(tempArchiveHandle)
            Catch
                IO.File.Delete(tempArchiveName)
                archiveFileHandle.Close()
                IO.File.Delete(archiveName)
                Return False
            End Try
            ' Set before any entry is put, so it governs all the entries that follow.
            tempArchive.SetLevel(level)

            ' Add files to temporary compressed archive
            Dim sourceName As String, sourceHandle As IO.FileStream, _
                compressionEntry As ZipEntry, sourceFile As IO.FileInfo, _
                i As Integer
            ' An unreadable source, a failed copy or a CRC mismatch leaves the loop by Exit For
            ' with i below sourceNames.Length. A full run leaves i equal to it, for example 3 for
            ' three sources, and the validity test after the loop checks exactly that.
            For i = 0 To sourceNames.Length - 1
                sourceName = sourceNames(i)

                ' Get the source archive
                Try
                    sourceHandle = IO.File.OpenRead(sourceName)
                Catch
                    Exit For
                End Try

                ' Add file to compressed archive
                If transform Is Nothing Then
                    ' With no transform, the entry name is just the file name, so "C:\a\b\x.txt"
                    ' becomes "x.txt".
                    compressionEntry = New ZipEntry(IO.Path.GetFileName(sourceName))
                Else
                    compressionEntry = New ZipEntry(transform.TransformFile(sourceName))
                End If
                sourceFile = New IO.FileInfo(sourceName)
                ' Stores the source's timestamp and attributes, which extraction later sets back
                ' on the file it writes.
                compressionEntry.DateTime = sourceFile.LastWriteTime
                compressionEntry.ExternalFileAttributes = sourceFile.Attributes
                ' After CloseEntry, the entry holds the CRC of the data written, and the check
                ' below the copy compares it with GetChecksum of the file on disk.
                tempArchive.PutNextEntry(compressionEntry)
                Try
                    CopyStream(sourceHandle, tempArchive)
                Catch
                    Exit For
                Finally
                    ' Runs even when the copy throws, so the entry is closed and the source handle
                    ' released before Exit For.
                    tempArchive.CloseEntry()
                    sourceHandle.Close()
                End Try

                ' Verify file checksums
                If GetChecksum(sourceName) <> compressionEntry.Crc Then Exit For
            Next

            ' End archiving process
            tempArchive.Close()

            ' Verify compressed data
            Dim archiveIsValid As Boolean = _
                i = sourceNames.Length AndAlso VerifyArchive(tempArchiveName, testData)

            ' Close handles
            archiveFileHandle.Close()

            ' Overwrite original archive with compressed entries
            IO.File.Delete(archiveName)
            ' archiveIsValid needs the loop to have run to the end and the temp archive to pass
            ' VerifyArchive. The target handle is closed and the target file deleted before the
            ' move, because File.Move fails when the destination exists.
            If archiveIsValid Then
                IO.File.Move(tempArchiveName, archiveName)
                Return True
            Else
                IO.File.Delete(tempArchiveName)
                Return False
            End If
        End Function

#End Region

#Region " Helpers "

        ' Get the specified files from the specified directory
        Private Shared Function GetFiles(ByVal folder As String, _
            ByVal recursive As Boolean, ByVal excludeHidden As Boolean) As String()
            ' Top-level files come first, then each subfolder's files in turn, recursively.
            Dim files As Specialized.StringCollection = New Specialized.StringCollection
            files.AddRange(IO.Directory.GetFiles(folder))
            Dim subfolders() As String, subfoldername As String, i As Integer
            If recursive Then
                subfolders = IO.Directory.GetDirectories(folder)
                For i = 0 To subfolders.Length - 1
                    subfoldername = subfolders(i)
                    ' Recursion always passes True, since this branch runs only when recursion was
                    ' asked for.
                    files.AddRange(GetFiles(subfoldername, True, excludeHidden))
                Next
            End If
            ' Only files are filtered: hidden folders are still descended into and their
            ' non-hidden files kept. Walking backward keeps the remaining indices valid after each
            ' RemoveAt.
            If excludeHidden Then
                For i = files.Count - 1 To 0 Step -1
                    Dim f As IO.FileInfo = New IO.FileInfo(files(i))
                    If (f.Attributes And IO.FileAttributes.Hidden) = IO.FileAttributes.Hidden Then
                        files.RemoveAt(i)
                    End If
                Next
            End If
            ' With no files, the upper bound is -1, which gives an empty array rather than
            ' Nothing.
            Dim result(files.Count - 1) As String
            files.CopyTo(result, 0)
            Return result
        End Function

        ' Get the common root of the specified files
        Private Shared Function GetCommonRoot(ByVal fileNames() As String) _
            As String
            ' Without this guard, the first pass would read fileNames(0) from an empty array.
            If fileNames.Length = 0 Then Return String.Empty

            ' Start from the first file, so the first pass tests its immediate parent directory
            ' as the common root
            Dim commonRoot As String = fileNames(0)
            ' Starts False so the loop runs at least one pass. Each pass sets it True, and the
            ' scan clears it at the first file outside the prefix.
            Dim isDescendant As Boolean = False
            ' Each pass climbs one level, then tests. For "C:\a\b\x.txt" and "C:\a\b\y.txt" the
            ' result is "C:\a\b". A lone file gives its parent. Files with no common root give
            ' String.Empty, as do relative names whose climb ends at the current folder ("").
            Do Until commonRoot = String.Empty OrElse _
                    IO.Path.GetPathRoot(commonRoot) = commonRoot OrElse isDescendant
                ' Files on different drives, such as "C:\a\x.txt" and "D:\b\y.txt", test "C:\a"
                ' and then "C:\". Both tests fail, and "C:\" is a path root, so the loop stops
                ' with isDescendant False.
                commonRoot = IO.Path.GetDirectoryName(commonRoot)
                isDescendant = True
                ' The root must match up to a separator, so "C:\a\log" is no root of
                ' "C:\a\logs\x.txt".
                Dim prefix As String = commonRoot.TrimEnd(IO.Path.DirectorySeparatorChar) & _
                    IO.Path.DirectorySeparatorChar

                ' Scan file list to see if the current root is common
                ' Repeat until root is common to all files
                For i As Integer = 1 To fileNames.Length - 1
                    ' StartsWith here compares case-sensitively, so the same folder written in a
                    ' different case counts as a different folder.
                    If Not fileNames(i).StartsWith(prefix) Then
                        isDescendant = False
                        Exit For
                    End If
                Next
            Loop

            ' Return the common root to the caller
            If isDescendant Then
                Return commonRoot
            Else
                Return String.Empty
            End If

        End Function

#End Region

#End Region

#Region " Extraction "

#Region " Extract Entry by Name "

        ''' <summary>
        ''' Extracts beside the archive, keeping the entry's folders, with no overwrite and no CRC
        ''' check.
        ''' </summary>
        Public Shared Function ExtractEntryByName(ByVal archiveName As String, _
                ByVal entryName As String) As Boolean
            Return ExtractEntriesByName(archiveName, _
                IO.Path.GetDirectoryName(archiveName), New String() {entryName}, _
                PathType.Relative, False, False)
        End Function

        Public Shared Function ExtractEntryByName(ByVal archiveName As String, _
                ByVal destinationFolder As String, ByVal entryName As String) As Boolean
            Return ExtractEntriesByName(archiveName, destinationFolder, _
                New String() {entryName}, PathType.Relative, False, False)
        End Function

        Public Shared Function ExtractEntryByName(ByVal archiveName As String, _
                ByVal destinationFolder As String, ByVal entryName As String, _
                 ByVal includePath As PathType, ByVal overwrite As Boolean, _
                 ByVal verify As Boolean) As Boolean
            Return ExtractEntriesByName(archiveName, destinationFolder, _
                New String() {entryName}, includePath, overwrite, verify)
        End Function

#End Region

#Region " Extract Entry by Index "

        Public Shared Function ExtractEntryByIndex(ByVal archiveName As String, _
                ByVal index As Integer) As Boolean
            Return ExtractEntriesByIndex(archiveName, _
                IO.Path.GetDirectoryName(archiveName), New Integer() {index}, _
                PathType.Relative, False, False)
        End Function

        Public Shared Function ExtractEntryByIndex(ByVal archiveName As String, _
                ByVal destinationFolder As String, ByVal index As Integer) As Boolean
            Return ExtractEntriesByIndex(archiveName, destinationFolder, _
                New Integer() {index}, PathType.Relative, False, False)
        End Function

        Public Shared Function ExtractEntryByIndex(ByVal archiveName As String, _
                ByVal destinationFolder As String, ByVal index As Integer, _
                 ByVal includePath As PathType, ByVal overwrite As Boolean, _
                 ByVal verify As Boolean) As Boolean
            Return ExtractEntriesByIndex(archiveName, destinationFolder, _
                New Integer() {index}, includePath, overwrite, verify)
        End Function

#End Region

#Region " Extract Multiple Entries by Name "

        Public Shared Function ExtractEntriesByName(ByVal archiveName As String, _
                ByVal entryNames() As String) As Boolean
            Return ExtractEntriesByName(archiveName, _
                IO.Path.GetDirectoryName(archiveName), entryNames, PathType.Relative, _
                False, False)
        End Function

        Public Shared Function ExtractEntriesByName(ByVal archiveName As String, _
                ByVal destinationFolder As String, ByVal entryNames() As String) As Boolean
            Return ExtractEntriesByName(archiveName, destinationFolder, entryNames, _
            PathType.Relative, False, False)
        End Function

        ''' <summary>
        ''' Names become indices during one open of the archive, which is closed before
        ''' ExtractEntriesByIndex opens it again. A single unknown name fails the whole call before
        ''' anything is written.
        ''' </summary>
        Public Shared Function ExtractEntriesByName(ByVal archiveName As String, _
                ByVal destinationFolder As String, ByVal entryNames() As String, _
                 ByVal includePath As PathType, ByVal overwrite As Boolean, _
                 ByVal verify As Boolean) As Boolean

            ' Get handle to archive
            Dim archive As ZipFile
            Try
                archive = New ZipFile(archiveName)
            Catch
                Return False
            End Try

            ' Find the indices of the entries
            Dim entryIndices(entryNames.GetUpperBound(0)) As Integer
            ' An empty name array has upper bound -1 and so gives an empty index array, which
            ' ExtractEntriesByIndex finishes with True.
            Dim i As Integer
            For i = 0 To entryNames.GetUpperBound(0)
                ' FindEntry ignores case and gives -1 for a name not in the archive, which fails
                ' the extraction.
                entryIndices(i) = archive.FindEntry(entryNames(i), True)
                If entryIndices(i) = -1 Then
                    archive.Close()
                    Return False
                End If
            Next

            ' Extract the entries
            archive.Close()
            Return ExtractEntriesByIndex(archiveName, destinationFolder, _
                entryIndices, includePath, overwrite, verify)
        End Function

#End Region

#Region " Extract Multiple Entries by Index "

        Public Shared Function ExtractEntriesByIndex(ByVal archiveName As String, _
                ByVal indices() As Integer) As Boolean
            Return ExtractEntriesByIndex(archiveName, _
                IO.Path.GetDirectoryName(archiveName), indices, _
                PathType.Relative, False, False)
        End Function

        Public Shared Function ExtractEntriesByIndex(ByVal archiveName As String, _
                ByVal destinationFolder As String, ByVal indices() As Integer) As Boolean
            Return ExtractEntriesByIndex(archiveName, destinationFolder, indices, _
                PathType.Relative, False, False)
        End Function

        ''' <summary>
        ''' Works in stages so that a failure can be rolled back: an optional check that no target
        ''' exists, extraction of every entry to temp files, then moves to the targets, with any
        ''' earlier target files moved aside. The counter i tracks progress in the last two stages,
        ''' and ending short of indices.Length leads to rollback and False. An existing target
        ''' throws IOException when overwrite is False.
        ''' </summary>
        Public Shared Function ExtractEntriesByIndex(ByVal archiveName As String, _
                ByVal destinationFolder As String, ByVal indices() As Integer, _
                 ByVal includePath As PathType, ByVal overwrite As Boolean, _
                 ByVal verify As Boolean) As Boolean

            ' Get handle to archive
            Dim archive As ZipFile
            Dim entry As ZipEntry
            Dim entryName As String = ""
            Try
                archive = New ZipFile(archiveName)
            Catch
                Return False
            End Try

            ' Check for overwrite condition
            If Not overwrite Then
                ' Targets are built here exactly as in the extraction loop below, so this check
                ' tests the same paths that are later written. With destination "D:\out" and entry
                ' "data/a.txt", None gives "D:\out\a.txt", Relative gives "D:\out\data\a.txt" and
                ' Full gives "D:\data\a.txt".
                For k As Integer = 0 To indices.GetUpperBound(0)
                    entry = archive.EntryByIndex(indices(k))
                    Select Case includePath
                        Case PathType.None
                            ' Zip names use "/" as the separator, and replacing it with "\" lets
                            ' GetFileName and GetEntryPath split them as Windows paths.
                            entryName = GetEntryPath(destinationFolder, IO.Path.GetFileName(entry.Name.Replace("/"c, "\"c)))
                        Case PathType.Relative
                            entryName = GetEntryPath(destinationFolder, entry.Name.Replace("/"c, "\"c))
                        Case PathType.Full
                            entryName = GetEntryPath(IO.Path.GetPathRoot(destinationFolder), entry.Name.Replace("/"c, "\"c))
                    End Select
                    ' Nothing from GetEntryPath means the name resolves outside its base, so the
                    ' call fails before anything is written.
                    If entryName Is Nothing Then
                        archive.Close()
                        Return False
                    End If
                    If IO.File.Exists(entryName) Then
                        archive.Close()
                        Throw New IO.IOException( _
                            "The file """ & entryName & """ already exists.")
                    End If
                Next
            End If

            ' Temporarily extract files
            Dim i As Integer = 0
            ' Maps each temp file name, as the key, to its target path. GetTempFileName gives a
            ' new name on each call, so keys never collide, and Keys(i) follows insertion order,
            ' matching indices(i).
            Dim temporaryFiles As New Specialized.NameValueCollection
            Dim tempFileName As String
            Try
                Do Until i = indices.Length
                    entry = archive.EntryByIndex(indices(i))
                    Select Case includePath
                        Case PathType.None
                            entryName = GetEntryPath(destinationFolder, IO.Path.GetFileName(entry.Name.Replace("/"c, "\"c)))
                        Case PathType.Relative
                            entryName = GetEntryPath(destinationFolder, entry.Name.Replace("/"c, "\"c))
                        Case PathType.Full
                            entryName = GetEntryPath(IO.Path.GetPathRoot(destinationFolder), entry.Name.Replace("/"c, "\"c))
                    End Select
                    ' Leaving early keeps i below indices.Length, which skips the move stage and
                    ' triggers rollback.
                    If entryName Is Nothing Then Exit Do
                    tempFileName = IO.Path.GetTempFileName
                    Dim tempHandle As IO.FileStream = IO.File.Open( _
                        tempFileName, IO.FileMode.Create)
                    ' With Try/Finally and no Catch, a read or write error closes both streams and
                    ' then the archive before propagating to the caller.
                    Dim zipHandle As IO.Stream = archive.GetInputStream(entry)
                    Try
                        CopyStream(zipHandle, tempHandle)
                    Finally
                        zipHandle.Close()
                        tempHandle.Close()
                    End Try
                    ' GetChecksum gives -1 when it cannot read the file. The temp file is removed
                    ' here because it is not yet recorded in temporaryFiles, so rollback would not
                    ' find it.
                    If verify AndAlso (GetChecksum(tempFileName) <> entry.Crc) Then
                        IO.File.Delete(tempFileName)
                        Exit Do
                    End If
                    ' Restores the timestamp and attributes that CompressFiles stored from the
                    ' source file.
                    IO.File.SetLastWriteTime(tempFileName, entry.DateTime)
                    IO.File.SetAttributes(tempFileName, CType(entry.ExternalFileAttributes, IO.FileAttributes))
                    temporaryFiles.Add(tempFileName, entryName)
                    i += 1
                Loop
            Finally
                archive.Close()
            End Try

            ' Move to destination, deleting dirs as necessary
            Dim createdFolders As New Specialized.StringCollection
            ' Reached only when every entry was extracted. i restarts here, so it now counts
            ' moves.
            If i = indices.Length Then
                i = 0
                ' Any error in this stage lands in the empty Catch with i short of indices.Length,
                ' so the rollback below runs instead of the success branch.
                Try
                    Do Until i = indices.Length
                        tempFileName = temporaryFiles.Keys(i)
                        ' File.Move fails when the destination exists, so an existing target is
                        ' first moved aside beside its temp file, to be put back on failure.
                        ' Targets reaching this point passed the overwrite check or were allowed
                        ' to be overwritten.
                        If IO.File.Exists(temporaryFiles(tempFileName)) Then _
                            IO.File.Move(temporaryFiles(tempFileName), tempFileName & ".old")
                        ' Only a folder that this call creates is recorded, so rollback deletes it
                        ' and leaves alone folders that already existed.
                        If Not IO.Directory.Exists( _
                                IO.Path.GetDirectoryName(temporaryFiles(tempFileName))) Then
                            IO.Directory.CreateDirectory( _
                                IO.Path.GetDirectoryName(temporaryFiles(tempFileName)))
                            createdFolders.Add(IO.Path.GetDirectoryName( _
                                temporaryFiles(tempFileName)))
                        End If
                        ' A folder entry's target ends with a separator. Its folder is made above,
                        ' and its empty temp file is dropped.
                        If temporaryFiles(tempFileName).EndsWith(IO.Path.DirectorySeparatorChar) Then
                            IO.File.Delete(tempFileName)
                        Else
                            IO.File.Move(tempFileName, temporaryFiles(tempFileName))
                        End If
                        i += 1
                    Loop
                Catch
                End Try
            End If

            ' Make sure all files were extracted
            If i = indices.Length Then
                ' Drop the targets' earlier files that were moved aside
                For Each tempFileName In temporaryFiles.Keys
                    If IO.File.Exists(tempFileName & ".old") Then IO.File.Delete(tempFileName & ".old")
                Next
                Return True
            Else

                ' If there was an error, clean up created folders
                For Each folderName As String In createdFolders
                    ' The recursive delete also removes whatever was moved into the folder.
                    ' Targets inside it are therefore gone before the loop below, whose
                    ' File.Exists checks then skip them.
                    If IO.Directory.Exists(folderName) Then _
                        IO.Directory.Delete(folderName, True)
                Next

                ' Remove extracted temporary files that were not overwritten, last first, and put
                ' back each target's earlier file, so a target written twice gets its first one
                For k As Integer = temporaryFiles.Count - 1 To 0 Step -1
                    tempFileName = temporaryFiles.Keys(k)
                    ' A temp file that still exists was never moved, so only it is deleted;
                    ' otherwise it reached its target, and the target is deleted. Each step
                    ' swallows its own errors, so one failure does not stop the rest of the
                    ' rollback.
                    If IO.File.Exists(tempFileName) Then
                        Try
                            IO.File.Delete(tempFileName)
                        Catch

                        End Try
                    ElseIf IO.File.Exists(temporaryFiles(tempFileName)) Then
                        Try
                            IO.File.Delete(temporaryFiles(tempFileName))
                        Catch

                        End Try
                    End If
                    ' Returns the moved-aside file to its target name, which the step above has
                    ' just cleared.
                    If IO.File.Exists(tempFileName & ".old") Then
                        Try
                            IO.File.Move(tempFileName & ".old", temporaryFiles(tempFileName))
                        Catch

                        End Try
                    End If
                Next

                ' Return false to the caller
                Return False
            End If
        End Function

#End Region

#Region " Extract All Entries "

        ''' <summary>
        ''' Extracts every entry beside the archive, keeping folders, with no overwrite and no CRC
        ''' check.
        ''' </summary>
        Public Shared Function ExtractAllEntries(ByVal archiveName As String) As Boolean
            Return ExtractAllEntries(archiveName, _
                IO.Path.GetDirectoryName(archiveName), PathType.Relative, False, False)
        End Function

        Public Shared Function ExtractAllEntries(ByVal archiveName As String, _
                ByVal destinationFolder As String) As Boolean
            Return ExtractAllEntries(archiveName, destinationFolder, _
                PathType.Relative, False, False)
        End Function

        Public Shared Function ExtractAllEntries(ByVal archiveName As String, _
                ByVal destinationFolder As String, ByVal includePath As PathType, _
                 ByVal overwrite As Boolean, ByVal verify As Boolean) As Boolean

            ' Get handle to archive
            Dim archive As ZipFile
            Try
                archive = New ZipFile(archiveName)
            Catch
                Return False
            End Try

            ' Get the indices for entries
            Dim entryIndices(archive.Size - 1) As Integer
            ' The archive is opened only to count its entries. The indices 0 to Size - 1 cover all
            ' of them, and an empty archive gives an empty array, which ExtractEntriesByIndex
            ' finishes with True.
            archive.Close()
            Dim i As Integer
            For i = 0 To entryIndices.GetUpperBound(0)
                entryIndices(i) = i
            Next

            ' Extract the entries
            Return ExtractEntriesByIndex(archiveName, destinationFolder, _
                entryIndices, includePath, overwrite, verify)
        End Function

#End Region

#End Region

#Region " Entries "

        ''' <summary>
        ''' Returns Nothing when the archive cannot be opened, and an empty array for an archive
        ''' with no entries. Each Entry keeps its ZipEntry after the archive is closed, so its
        ''' properties can still be read.
        ''' </summary>
        Public Shared Function GetEntries(ByVal archiveName As String) As Entry()

            ' Get handle to archive
            Dim archive As ZipFile
            Try
                archive = New ZipFile(archiveName)
            Catch
                Return Nothing
            End Try

            ' Wrap the entries in index order, so Entry.Index is the index ExtractEntryByIndex takes
            Dim entries(archive.Size - 1) As Entry
            Dim i As Integer
            For i = 0 To entries.GetUpperBound(0)
                entries(i) = New Entry(archive.EntryByIndex(i))
            Next
            archive.Close()
            Return entries
        End Function

#End Region

#Region " Verification "

        ''' <summary>
        ''' Unlike the other entry points, a failure to open the archive is not caught here and
        ''' throws. testData goes to TestArchive, which with True checks the entry data as well as
        ''' the archive structure.
        ''' </summary>
        Public Shared Function VerifyArchive(ByVal archiveName As String, _
                ByVal testData As Boolean) As Boolean
            Dim archive As New ZipFile(archiveName)
            Dim success As Boolean = archive.TestArchive(testData)
            archive.Close()
            Return success
        End Function

#End Region

#Region " Helpers "

        ' Copy a stream
        Private Shared Sub CopyStream(ByVal input As IO.Stream, _
                ByVal output As IO.Stream)
            ' Copies from the input's current position until Read returns 0. A short read writes
            ' only the bytes it got.
            Dim copyBuffer(131071) As Byte ' 128KB
            Dim bytesRead As Integer = input.Read(copyBuffer, 0, copyBuffer.Length)
            Do Until bytesRead <= 0
                output.Write(copyBuffer, 0, bytesRead)
                bytesRead = input.Read(copyBuffer, 0, copyBuffer.Length)
            Loop
        End Sub

        ' Resolve an entry name below the specified folder, or Nothing if it lies outside
        Private Shared Function GetEntryPath(ByVal baseFolder As String, _
                ByVal relativeName As String) As String
            ' An empty or Nothing base means the current directory. GetFullPath also resolves ".."
            ' parts, so "D:\out" with "..\x.txt" gives "D:\x.txt", which lacks the "D:\out\"
            ' prefix and yields Nothing.
            Dim basePath As String = IO.Path.GetFullPath( _
                If(String.IsNullOrEmpty(baseFolder), ".", baseFolder))
            Dim fullPath As String = IO.Path.GetFullPath(IO.Path.Combine(basePath, relativeName))
            ' The trailing separator stops "C:\out" from accepting "C:\outside\x.txt". A name
            ' resolving to the base folder itself is also rejected, but for an empty name, which a
            ' folder entry gives with PathType.None: that is the base folder, as a folder.
            Dim prefix As String = basePath
            If Not prefix.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then
                prefix &= IO.Path.DirectorySeparatorChar
            End If
            ' Case is ignored, as it is on Windows file systems.
            If fullPath.StartsWith(prefix, System.StringComparison.OrdinalIgnoreCase) Then
                Return fullPath
            End If
            ' The returned prefix ends with a separator, which the move stage of
            ' ExtractEntriesByIndex treats as a folder entry.
            If relativeName = "" Then Return prefix
            Return Nothing
        End Function

        ' Get the CRC32 value for the specified file
        Private Shared Function GetChecksum(ByVal fileName As String) As Long
            ' Get handle to source file, initialize checksum object
            Dim sourceHandle As IO.FileStream
            Try
                sourceHandle = IO.File.OpenRead(fileName)
            Catch
                ' -1 lies outside the range of a computed CRC32, so a caller comparing it with an
                ' entry's CRC sees a mismatch.
                Return -1
            End Try
            Dim checksum As New Crc32, copyBuffer(131071) As Byte ' 128KB

            ' Get the checksum
            Try
                Dim bytesRead As Integer
                Do
                    bytesRead = sourceHandle.Read(copyBuffer, 0, copyBuffer.Length)
                    If bytesRead <= 0 Then Exit Do
                    checksum.Update(copyBuffer, 0, bytesRead)
                Loop
                ' The Finally still closes the file after this Return.
                Return checksum.Value
            Catch
                Return -1
            Finally
                sourceHandle.Close()
            End Try
        End Function

#End Region

#End Region

    End Class
End Namespace

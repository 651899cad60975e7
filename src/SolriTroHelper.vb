Imports System.IO

Public Class SolriTroHelper

    Private strDestPath As String = ""
    ''' <summary>
    ''' The date is fixed when the object is created in MMddyyyy form, so one instance kept past
    ''' midnight still writes to the earlier day's name unless ArchiveName is set.
    ''' </summary>
    Private strArchiveName As String = Today.ToString("MMddyyyy") & ".zip"
    Private strSearchPattern As String = "*.*"
    Private bDeleteOriginalFiles As Boolean = False

    Public Property DestinationPath() As String
        Get
            Return strDestPath
        End Get
        Set(ByVal Value As String)
            strDestPath = Value
        End Set
    End Property

    Public Property ArchiveName() As String
        Get
            Return strArchiveName
        End Get
        Set(ByVal Value As String)
            strArchiveName = Value
        End Set
    End Property

    Public Property SearchPattern() As String
        Get
            Return strSearchPattern
        End Get
        Set(ByVal Value As String)
            strSearchPattern = Value
        End Set
    End Property

    Public Property DeleteOriginalFiles() As Boolean
        Get
            Return bDeleteOriginalFiles
        End Get
        Set(ByVal Value As Boolean)
            bDeleteOriginalFiles = Value
        End Set
    End Property

    Public Sub Compress()
        Try
            ' ***** First, get an array of the files.
            Dim strFiles() As String = New String() {}
            ' DestinationPath must be set first, because DirectoryInfo rejects an empty path with
            ' an exception.
            Dim dirInfo As New DirectoryInfo(strDestPath)
            Dim fileInfo As FileInfo

            ' ***** Go through each file found that matched the pattern
            ' ***** specified and add it to the array.
            For Each fileInfo In dirInfo.GetFiles(strSearchPattern)
                ' The archive itself is written into this folder, so an earlier one of the same
                ' name is no input.
                If fileInfo.FullName.Equals(Path.GetFullPath(Path.Combine(strDestPath, strArchiveName)), StringComparison.OrdinalIgnoreCase) Then Continue For
                ' ***** Reset the size of the array and then add in the
                ' ***** next file on the list.
                ReDim Preserve strFiles(strFiles.GetUpperBound(0) + 1)
                ' An empty array has upper bound -1, so the first file goes to index 0.
                strFiles(strFiles.GetUpperBound(0)) = fileInfo.FullName
            Next

            ' ***** Compress the files.
            Dim strArchivePath As String = System.IO.Path.Combine(strDestPath, strArchiveName)
            ' The archive is written into the searched folder, so a pattern such as "*.*" also
            ' picks up other zips already there.
            Dim bCompressed As Boolean = SolriTro.Compression.Zip.CompressFiles(strFiles, strArchivePath, SolriTro.Compression.Zip.CompressionLevel.Medium, SolriTro.Compression.Zip.PathType.None, True, False)

            ' ***** See if we want to automatically delete the original files.
            If bDeleteOriginalFiles AndAlso bCompressed Then
                ' Deletion runs only once CompressFiles returns True, having written the archive,
                ' and is skipped when nothing matched.
                Dim i As Integer
                For i = 0 To strFiles.GetUpperBound(0)
                    If File.Exists(strFiles(i)) Then
                        File.Delete(strFiles(i))
                    End If
                Next
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Public Sub Extract()
        Try
            ' ***** Decompress the files.
            Dim strArchivePath As String = System.IO.Path.Combine(strDestPath, strArchiveName)
            SolriTro.Compression.Zip.ExtractAllEntries(strArchivePath)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

End Class

Imports SolriTro.Compression

' Each test works in a fresh folder under the temp path, removed afterwards.
Public MustInherit Class TempFolderTest
    Implements IDisposable

    Protected ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))

    Protected Sub New()
        IO.Directory.CreateDirectory(Folder)
    End Sub

    ' Writes text to a file below Folder, making its folders, and returns its full path
    Protected Function MakeFile(ByVal name As String, ByVal text As String) As String
        Dim path As String = IO.Path.Combine(Folder, name)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        IO.File.WriteAllText(path, text)
        Return path
    End Function

    Protected Shared Function EntryNames(ByVal archiveName As String) As String()
        Dim names() As String = Array.ConvertAll(Zip.GetEntries(archiveName), Function(e) e.Name)
        Array.Sort(names, StringComparer.Ordinal)
        Return names
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(Folder, True)
    End Sub

End Class

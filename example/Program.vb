Imports SolriTro.Compression

' Archives the files of a folder that match a pattern into today's zip, deleting them, lists the
' archive and extracts it back: SolriTro.Example.exe folder [pattern]
Module Program

    Sub Main(ByVal args() As String)
        Dim helper As New SolriTroHelper
        helper.DestinationPath = args(0)
        If args.Length > 1 Then helper.SearchPattern = args(1)
        helper.DeleteOriginalFiles = True
        helper.Compress()

        For Each entry As Zip.Entry In Zip.GetEntries(IO.Path.Combine(helper.DestinationPath, helper.ArchiveName))
            Console.WriteLine("{0}  {1,8} bytes  {2}", entry.Index, entry.Size, entry.Name)
        Next

        helper.Extract()
    End Sub

End Module

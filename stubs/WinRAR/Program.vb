' Stand-in for WinRAR.exe, as the updater calls it: WinRAR.exe x -y <archive> <folder>
' extracts the archive (RAR or ZIP) with its folders into the folder, overwriting, through SharpCompress.
Imports SharpCompress.Archives
Imports SharpCompress.Common

Module Program
    Function Main(ByVal args As String()) As Integer
        Using archive As IArchive = ArchiveFactory.Open(args(2))
            archive.WriteToDirectory(args(3), New ExtractionOptions() With {.ExtractFullPath = True, .Overwrite = True})
        End Using
        Return 0
    End Function
End Module

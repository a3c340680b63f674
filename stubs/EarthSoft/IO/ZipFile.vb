' Stand-in for the host's zip helpers, over SharpZipLib.
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip

Namespace EarthSoft.EDP.IO

    Public NotInheritable Class ZipFile
        ''' <summary>Writes the entry to a file of the same name in a new temporary folder and
        ''' returns its path.</summary>
        Public Shared Function Unzip(ByVal zipFile As ICSharpCode.SharpZipLib.Zip.ZipFile, ByVal entry As ZipEntry) As String
            Dim folder = Path.Combine(Path.GetTempPath(), "edp-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(folder)
            Dim target = Path.Combine(folder, Path.GetFileName(entry.Name))
            Using input = zipFile.GetInputStream(entry), output = File.Create(target)
                input.CopyTo(output)
            End Using
            Return target
        End Function

        ''' <summary>Puts the entry's bytes, as Base64 text, into the row's content column.</summary>
        Public Shared Sub UploadFile(ByVal row As DataRow, ByVal column As String, ByVal entry As ZipEntry, ByVal zipFile As ICSharpCode.SharpZipLib.Zip.ZipFile)
            Using input = zipFile.GetInputStream(entry), bytes As New MemoryStream()
                input.CopyTo(bytes)
                row(column) = Convert.ToBase64String(bytes.ToArray())
            End Using
        End Sub
    End Class

End Namespace

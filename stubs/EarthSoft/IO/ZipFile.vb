' Stand-in for the host's zip helpers.
Imports ICSharpCode.SharpZipLib.Zip

Namespace EarthSoft.EDP.IO

    Public NotInheritable Class ZipFile
        Public Shared Function Unzip(ByVal zipFile As ICSharpCode.SharpZipLib.Zip.ZipFile, ByVal entry As ZipEntry) As String
            Throw New NotImplementedException()
        End Function

        Public Shared Sub UploadFile(ByVal row As DataRow, ByVal column As String, ByVal entry As ZipEntry, ByVal zipFile As ICSharpCode.SharpZipLib.Zip.ZipFile)
            Throw New NotImplementedException()
        End Sub
    End Class

End Namespace

' Stand-in for the host's Excel loader.
Namespace EarthSoft.EDP.IO

    Public NotInheritable Class ExcelFile
        Public Shared Function LoadWorkbook(ByVal path As String, ByVal efd As EddFormatDefinition) As Boolean
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace

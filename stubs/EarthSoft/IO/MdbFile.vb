' Stand-in for the host's Access loader.
Namespace EarthSoft.EDP.IO

    Public NotInheritable Class MdbFile
        Public Shared Function LoadDatabase(ByVal path As String, ByVal efd As EddFormatDefinition) As Boolean
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace

' Stand-in for the host's WQX XML loader and saver.
Namespace EarthSoft.EDP.IO

    Public NotInheritable Class XmlFile
        Public Shared Function LoadFile(ByVal path As String, ByVal efd As EddFormatDefinition) As Boolean
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace

' Stand-in for the host's package: the reference tables (rt_*) a format checks against and the
' target tables (dt_*) a commit fills, read from package.xsd (schema) and package.xml (rows) in
' one folder, with the database connection (Nothing when no database is open).
Namespace EarthSoft.EDP

    Public Class Package
        Inherits DataSet

        Public Property Connection As EarthSoft.Common.Data.Connection

        Public Shared Function FromFolder(ByVal folder As String) As Package
            Dim package As New Package()
            package.ReadXmlSchema(System.IO.Path.Combine(folder, "package.xsd"))
            package.ReadXml(System.IO.Path.Combine(folder, "package.xml"), XmlReadMode.IgnoreSchema)
            package.AcceptChanges()
            Return package
        End Function
    End Class

End Namespace

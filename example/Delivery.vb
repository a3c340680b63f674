Imports EarthSoft.EDP

''' <summary>
''' Does the host's part: loads the format and the package, creates the handler, lets it add its
''' data handlers, opens the delivery's files through it and runs the check pass.
''' </summary>
Public Class Delivery
    Public ReadOnly Property Efd As EddFormatDefinition
    Public ReadOnly Property Handler As ALLAFENHandler

    Public Sub New(Optional ByVal package As Package = Nothing)
        Dim baseDir = AppDomain.CurrentDomain.BaseDirectory
        If package Is Nothing Then package = Package.FromFolder(Path.Combine(baseDir, "package"))
        Efd = EddFormatDefinition.FromFile(Path.Combine(baseDir, "Format", "ALLAFEN.xsd"), package)
        Handler = New ALLAFENHandler()
        Efd.CustomHandler = Handler
        Handler.AddDataHandlers(Efd)
    End Sub

    ''' <summary>The package with the stand-in database FILE open on it (made from database/schema.sql
    ''' when missing), its first facility selected.</summary>
    Public Shared Function PackageWithDatabase(ByVal file As String) As Package
        Dim baseDir = AppDomain.CurrentDomain.BaseDirectory
        Dim withDb = Package.FromFolder(Path.Combine(baseDir, "package"))
        withDb.Connection = EarthSoft.Common.Data.Connection.Open(file, Path.Combine(baseDir, "database", "schema.sql"))
        Return withDb
    End Function

    ''' <summary>Opens each file (a text file loads into the table named before its first dot),
    ''' then checks every cell.</summary>
    Public Shared Function Open(ByVal files As IEnumerable(Of String), Optional ByVal package As Package = Nothing) As Delivery
        Dim delivery As New Delivery(package)
        For Each file In files
            Dim name = Path.GetFileName(file)
            delivery.Handler.Open(file, delivery.Efd, name.Substring(0, If(name.IndexOf("."c) < 0, name.Length, name.IndexOf("."c))))
        Next
        delivery.Efd.CheckAll()
        Return delivery
    End Function

    ''' <summary>Runs the commit by the format's mapping (Format/ALLAFEN-map.xml); returns the target
    ''' tables it filled, in mapping order.</summary>
    Public Function Commit() As List(Of DataTable)
        Return EarthSoft.EDP.Commit.Run(Efd, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Format", "ALLAFEN-map.xml"))
    End Function

    ''' <summary>Every error: table, line, column ("(row)" for a row error), code and message.</summary>
    Public Function Errors() As List(Of String)
        Dim list As New List(Of String)
        For Each table As DataTable In Efd.Tables
            For Each row As DataRow In table.Rows
                If row.RowState = DataRowState.Deleted Then Continue For
                AddErrors(list, table, row, "(row)", row.RowError)
                For Each column In row.GetColumnsInError()
                    AddErrors(list, table, row, column.ColumnName, row.GetColumnError(column))
                Next
            Next
        Next
        Return list
    End Function

    Private Sub AddErrors(ByVal list As List(Of String), ByVal table As DataTable, ByVal row As DataRow, ByVal column As String, ByVal text As String)
        For Each code In New EddError(text, Handler).Codes
            list.Add(String.Join(vbTab, table.TableName, row("line").ToString(), column, code.ToString(), Handler.ErrorMessage(CType(code, EddErrors))))
        Next
    End Sub
End Class

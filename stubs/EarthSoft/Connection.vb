' Stand-in for the host's database connection (EarthSoft.Common.Data): a SQLite file (schema in
' stubs/database/schema.sql) through Mono.Data.Sqlite.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace EarthSoft.Common.Data

    ''' <summary>SQL text that the caller vouches for.</summary>
    Public Class SafeSqlString
        Public ReadOnly Property Text As String

        Public Sub New(ByVal sql As String)
            Text = sql
        End Sub

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    Public Class Connection
        Public Enum Ids
            dt_facility
            PrimaryKey
        End Enum

        Public Enum FillModes
            Schema
        End Enum

        Public Class Facility
            Public Property Id As Integer
        End Class

        Public Property SelectedFacility As New Facility()

        Private ReadOnly _db As SqliteConnection
        ' The last id handed out for each kind, so that ids not yet written are not handed out twice.
        Private ReadOnly _lastIds As New Dictionary(Of Ids, Integer)

        Private Sub New(ByVal db As SqliteConnection)
            _db = db
        End Sub

        ''' <summary>
        ''' Opens the database file, first making it from the schema script when it is missing, and
        ''' selects its first facility (lowest facility_id).
        ''' </summary>
        Public Shared Function Open(ByVal file As String, ByVal schemaFile As String) As Connection
            Dim isNew = Not System.IO.File.Exists(file)
            Dim db As New SqliteConnection("Data Source=" & file & ";Version=3")
            db.Open()
            Dim connection As New Connection(db)
            If isNew Then
                Using cmd = connection.CreateCommand(System.IO.File.ReadAllText(schemaFile))
                    cmd.ExecuteNonQuery()
                End Using
            End If
            Using cmd = connection.CreateCommand("select min(facility_id) from dt_facility")
                Dim id = cmd.ExecuteScalar()
                If Not IsDBNull(id) Then connection.SelectedFacility.Id = CInt(id)
            End Using
            Return connection
        End Function

        ''' <summary>Fills the table of ds with the rows the query gives.</summary>
        Public Sub Fill(ByVal ds As DataSet, ByVal table As String, ByVal sql As SafeSqlString)
            Using adapter As New SqliteDataAdapter(CType(CreateCommand(sql.Text), SqliteCommand))
                adapter.Fill(ds, table)
            End Using
        End Sub

        ''' <summary>Adds the database table's columns (no rows) to ds under the same name.</summary>
        Public Sub Fill(ByVal ds As DataSet, ByVal table As String, ByVal mode As FillModes)
            Using adapter As New SqliteDataAdapter(CType(CreateCommand("select * from " & table), SqliteCommand))
                adapter.FillSchema(ds, SchemaType.Source, table)
            End Using
        End Sub

        ''' <summary>
        ''' A command on this connection. SQL Server's isnull(a, b), which the handler's SQL uses, is
        ''' a keyword in SQLite and cannot be registered as a function, so it becomes SQLite's
        ''' ifnull(a, b), which does the same.
        ''' </summary>
        Public Function CreateCommand(ByVal sql As String) As IDbCommand
            Return New SqliteCommand(Regex.Replace(sql, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase), _db)
        End Function

        Public Function CreateDataParameter(ByVal name As String, ByVal value As Object, ByVal type As DbType) As IDataParameter
            Return New SqliteParameter(name, type) With {.Value = value}
        End Function

        Public Sub PrepareTextCommand(ByVal cmd As IDbCommand)
            cmd.CommandType = CommandType.Text
            cmd.Connection = _db
        End Sub

        ''' <summary>
        ''' An id no row of the database uses and not handed out before: facility ids after the
        ''' highest in dt_facility, primary keys (file ids) after the highest in dt_file.
        ''' </summary>
        Public Function NewId(ByVal id As Ids) As Integer
            Dim sql = If(id = Ids.dt_facility, "select max(facility_id) from dt_facility", "select max(file_id) from dt_file")
            Dim last As Integer = 0
            Using cmd = CreateCommand(sql)
                Dim max = cmd.ExecuteScalar()
                If Not IsDBNull(max) Then last = CInt(max)
            End Using
            If _lastIds.ContainsKey(id) Then last = Math.Max(last, _lastIds(id))
            _lastIds(id) = last + 1
            Return last + 1
        End Function
    End Class

End Namespace

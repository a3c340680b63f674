' Stand-in for the host's Access loader: hands on to mdbtools (mdb-tables, mdb-export).
Imports System.Diagnostics
Imports System.IO
Imports System.Text

Namespace EarthSoft.EDP.IO

    Public NotInheritable Class MdbFile
        ''' <summary>Loads each Access table named after a table of the format into that table, by
        ''' its CSV export (LoadCsv).</summary>
        Public Shared Function LoadDatabase(ByVal path As String, ByVal efd As EddFormatDefinition) As Boolean
            For Each name In Run("mdb-tables", "-1 " & Quote(path)).Split({ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries)
                If Not efd.Tables.Contains(name) Then Continue For
                Dim table = efd.GetTable(name)
                LoadCsv(Run("mdb-export", "-D %Y-%m-%d -T ""%Y-%m-%d %H:%M:%S"" " & Quote(path) & " " & Quote(name)), table)
                Loader.Finish(table)
            Next
            Return True
        End Function

        ''' <summary>Adds the rows of mdb-export's CSV text to the table: split as the text loader
        ''' splits fields (a line break inside a quoted value belongs to the value), each Access
        ''' column into the format column of the same name, the Access row number in "line".</summary>
        Friend Shared Sub LoadCsv(ByVal csv As String, ByVal table As EddTable)
            Dim lines As New List(Of String)
            For Each part In csv.Replace(vbCrLf, vbLf).Split(ChrW(10))
                If lines.Count > 0 AndAlso lines.Last().Count(Function(ch) ch = """"c) Mod 2 = 1 Then lines(lines.Count - 1) &= vbLf & part Else lines.Add(part)
            Next
            Dim columns = TextFile.SplitFields(lines(0), ","c, """"c).Select(Function(c) If(c <> "line" AndAlso table.Columns.Contains(c), table.Columns(c), Nothing)).ToList()
            For i = 1 To lines.Count - 1
                If lines(i).Trim().Length = 0 Then Continue For
                Dim fields = TextFile.SplitFields(lines(i), ","c, """"c)
                Dim row = table.NewRow()
                For c = 0 To Math.Min(fields.Count, columns.Count) - 1
                    If columns(c) IsNot Nothing AndAlso fields(c).Length > 0 Then row(columns(c)) = fields(c)
                Next
                row("line") = i.ToString()
                table.Rows.Add(row)
            Next
        End Sub

        ''' <summary>Runs an mdbtools command and returns what it wrote.</summary>
        Private Shared Function Run(ByVal command As String, ByVal arguments As String) As String
            Dim info As New ProcessStartInfo(command, arguments) With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .StandardOutputEncoding = Encoding.UTF8}
            Using p = Process.Start(info)
                Dim output = p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                If p.ExitCode <> 0 Then Throw New IOException(command & " " & arguments & " failed with exit code " & p.ExitCode)
                Return output
            End Using
        End Function

        Private Shared Function Quote(ByVal argument As String) As String
            Return """" & argument.Replace("""", "\""") & """"
        End Function
    End Class

End Namespace

' Stand-in for the host's text loader: one row per line, fields by position in the table's
' column order, the file line in "line".
Imports System.IO
Imports System.Text

Namespace EarthSoft.EDP.IO

    Public NotInheritable Class TextFile

        ''' <summary>Loads a text file, finding its separator and text delimiter first.</summary>
        Public Shared Function LoadFile(ByVal path As String, ByVal table As EddTable) As Boolean
            Dim separator, delimiter As Char
            Using reader As New StreamReader(path)
                GetFileType(reader, separator, delimiter)
            End Using
            Return LoadFile(path, table, separator, delimiter)
        End Function

        Public Shared Function LoadFile(ByVal path As String, ByVal table As EddTable, ByVal separator As Char, ByVal delimiter As Char) As Boolean
            Using reader As New StreamReader(path)
                Return LoadFile(reader, table, separator, delimiter, path)
            End Using
        End Function

        Public Shared Function LoadFile(ByVal reader As TextReader, ByVal table As EddTable, ByVal separator As Char, ByVal delimiter As Char, ByVal fileName As String) As Boolean
            If table Is Nothing Then Throw New ArgumentException("The file names no table of the format: " & fileName)
            Dim content = reader.ReadToEnd()
            Dim efd = TryCast(table.DataSet, EddFormatDefinition)
            If efd IsNot Nothing AndAlso efd.CustomHandler IsNot Nothing Then efd.CustomHandler.LoadingPreprocess(fileName, content)
            Dim lines = content.Replace(vbCrLf, vbLf).Split(ChrW(10))
            Dim fieldCount = table.Columns.Count - 1
            For i = 0 To lines.Length - 1
                If lines(i).Trim().Length = 0 Then Continue For
                Dim fields = SplitFields(lines(i), separator, delimiter)
                Dim values(table.Columns.Count - 1) As Object
                For c = 0 To fieldCount - 1
                    values(c) = If(c < fields.Count AndAlso fields(c).Length > 0, CObj(fields(c)), DBNull.Value)
                Next
                values(fieldCount) = (i + 1).ToString()
                table.Rows.Add(values)
            Next
            Loader.Finish(table)
            Return True
        End Function

        ''' <summary>Finds the field separator (tab if the first data line holds one, else comma, pipe
        ''' or semicolon, the most frequent in it) and the text delimiter (a double quote).</summary>
        Public Shared Sub GetFileType(ByVal reader As TextReader, ByRef separator As Char, ByRef delimiter As Char)
            Dim line = reader.ReadLine()
            Dim sample As String = Nothing
            While line IsNot Nothing
                If line.Trim().Length > 0 AndAlso Not line.StartsWith("#") Then sample = line : Exit While
                If sample Is Nothing Then sample = line
                line = reader.ReadLine()
            End While
            If sample Is Nothing Then sample = String.Empty
            separator = ControlChars.Tab
            If Not sample.Contains(ControlChars.Tab) Then
                Dim best = 0
                For Each candidate In {","c, "|"c, ";"c}
                    Dim count = sample.Count(Function(ch) ch = candidate)
                    If count > best Then best = count : separator = candidate
                Next
            End If
            delimiter = """"c
        End Sub

        Friend Shared Function SplitFields(ByVal line As String, ByVal separator As Char, ByVal delimiter As Char) As List(Of String)
            Dim fields As New List(Of String)
            Dim field As New StringBuilder()
            Dim quoted = False
            Dim i = 0
            While i < line.Length
                Dim ch = line(i)
                If quoted Then
                    If ch = delimiter AndAlso i + 1 < line.Length AndAlso line(i + 1) = delimiter Then
                        field.Append(ch) : i += 1
                    ElseIf ch = delimiter Then
                        quoted = False
                    Else
                        field.Append(ch)
                    End If
                ElseIf ch = delimiter AndAlso field.Length = 0 Then
                    quoted = True
                ElseIf ch = separator Then
                    fields.Add(field.ToString()) : field.Clear()
                Else
                    field.Append(ch)
                End If
                i += 1
            End While
            fields.Add(field.ToString().TrimEnd(ChrW(13)))
            Return fields
        End Function
    End Class

    ''' <summary>What every loader does when a table is filled.</summary>
    Friend Module Loader
        ''' <summary>Marks the duplicate keys, then raises the table's AfterDataLoad.</summary>
        Friend Sub Finish(ByVal table As EddTable)
            table.CheckKeys()
            table.OnAfterDataLoad()
        End Sub
    End Module

End Namespace

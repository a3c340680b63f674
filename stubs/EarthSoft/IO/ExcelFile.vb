' Stand-in for the host's Excel loader, over ExcelDataReader (.xls and .xlsx).
Imports System.Globalization
Imports System.IO
Imports ExcelDataReader

Namespace EarthSoft.EDP.IO

    Public NotInheritable Class ExcelFile
        ''' <summary>Loads each sheet named after a table of the format into that table: one row per
        ''' sheet row, cells by position in the table's column order, the sheet row in "line".</summary>
        Public Shared Function LoadWorkbook(ByVal path As String, ByVal efd As EddFormatDefinition) As Boolean
            Using stream = File.Open(path, FileMode.Open, FileAccess.Read, FileShare.Read),
                  reader = ExcelReaderFactory.CreateReader(stream)
                Do
                    If Not efd.Tables.Contains(reader.Name) Then Continue Do
                    Dim table = efd.GetTable(reader.Name)
                    Dim fieldCount = table.Columns.Count - 1
                    Dim line = 0
                    While reader.Read()
                        line += 1
                        Dim values(fieldCount) As Object
                        Dim empty = True
                        For c = 0 To fieldCount - 1
                            Dim text = If(c < reader.FieldCount, CellText(reader.GetValue(c)), String.Empty)
                            values(c) = If(text.Length > 0, CObj(text), DBNull.Value)
                            If text.Trim().Length > 0 Then empty = False
                        Next
                        If empty Then Continue While
                        values(fieldCount) = line.ToString()
                        table.Rows.Add(values)
                    End While
                    Loader.Finish(table)
                Loop While reader.NextResult()
            End Using
            Return True
        End Function

        ''' <summary>A cell as the text a text file would hold: dates as yyyy-MM-dd, times as
        ''' HH:mm:ss, numbers in the invariant culture.</summary>
        Private Shared Function CellText(ByVal value As Object) As String
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return String.Empty
            If TypeOf value Is Date Then
                Dim d = CDate(value)
                If d.TimeOfDay = TimeSpan.Zero Then Return d.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
                If d.Year < 1900 Then Return d.ToString("HH:mm:ss", CultureInfo.InvariantCulture)
                Return d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
            End If
            If TypeOf value Is IFormattable Then Return CType(value, IFormattable).ToString(Nothing, CultureInfo.InvariantCulture)
            Return value.ToString()
        End Function
    End Class

End Namespace

Imports EarthSoft.EDP

''' <summary>
''' Writes a small text delivery (rows given as column=value pairs) into a temporary folder and
''' opens it the way the example does.
''' </summary>
Public Class TestDelivery
    Private ReadOnly _rows As New Dictionary(Of String, List(Of Dictionary(Of String, String)))
    Private ReadOnly _order As New List(Of String)

    ''' <summary>Adds a row to a table; pairs are "Column=value".</summary>
    Public Function Add(ByVal table As String, ParamArray pairs As String()) As TestDelivery
        If Not _rows.ContainsKey(table) Then _rows(table) = New List(Of Dictionary(Of String, String)) : _order.Add(table)
        _rows(table).Add(pairs.ToDictionary(Function(p) p.Substring(0, p.IndexOf("="c)), Function(p) p.Substring(p.IndexOf("="c) + 1)))
        Return Me
    End Function

    ''' <summary>Writes each table as TABLE.txt (a comment line first) and returns the paths in the
    ''' order the tables were first named.</summary>
    Public Function Write() As List(Of String)
        Dim folder = Path.Combine(Path.GetTempPath(), "allafen-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim efd = New Delivery().Efd
        Dim files As New List(Of String)
        For Each table In _order
            Dim columns = efd.Tables(table).Columns.Cast(Of DataColumn)().Where(Function(c) c.ColumnName <> "line").Select(Function(c) c.ColumnName).ToList()
            For Each row In _rows(table)
                For Each key In row.Keys
                    If Not columns.Contains(key) Then Throw New ArgumentException(table & " has no column " & key)
                Next
            Next
            Dim lines = {"# " & table}.Concat(_rows(table).Select(Function(r) String.Join(vbTab, columns.Select(Function(c) If(r.ContainsKey(c), r(c), ""))))).ToList()
            Dim file = Path.Combine(folder, table & ".txt")
            System.IO.File.WriteAllLines(file, lines)
            files.Add(file)
        Next
        Return files
    End Function

    Public Function Open(Optional ByVal package As Package = Nothing) As Delivery
        Return Delivery.Open(Write(), package)
    End Function

    ''' <summary>The codes on a cell of the table's n-th data row (0-based, comment line not counted).</summary>
    Public Shared Function Codes(ByVal delivery As Delivery, ByVal table As String, ByVal index As Integer, Optional ByVal column As String = Nothing) As IList(Of Integer)
        Dim row = DataRows(delivery, table)(index)
        Return New EddError(If(column Is Nothing, row.RowError, row.GetColumnError(column)), Nothing).Codes
    End Function

    Public Shared Function DataRows(ByVal delivery As Delivery, ByVal table As String) As List(Of DataRow)
        Return delivery.Efd.Tables(table).Rows.Cast(Of DataRow)().Where(Function(r) Not r(0).ToString().StartsWith("#")).ToList()
    End Function
End Class

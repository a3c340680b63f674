''' <summary>
''' The start: Example.exe COMMAND DELIVERY... [options]. See README.md.
''' </summary>
Module Program
    Function Main(ByVal args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: Example.exe check|commit FILE... [--db FILE]")
            Return 2
        End If
        Dim files = args.Skip(1).TakeWhile(Function(a) Not a.StartsWith("--")).ToList()
        Select Case args(0)
            Case "check"
                For Each line In Delivery.Open(files).Errors()
                    Console.WriteLine(line)
                Next
            Case "commit"
                For Each table In Delivery.Open(files).Commit()
                    Console.WriteLine("{0} ({1} rows)", table.TableName, table.Rows.Count)
                    For Each row As DataRow In table.Rows
                        Console.WriteLine(vbTab & String.Join(vbTab, table.Columns.Cast(Of DataColumn)().Where(Function(c) Not row.IsNull(c)).Select(Function(c) c.ColumnName & "=" & row(c).ToString())))
                    Next
                Next
            Case Else
                Console.Error.WriteLine("unknown command: " & args(0))
                Return 2
        End Select
        Return 0
    End Function
End Module

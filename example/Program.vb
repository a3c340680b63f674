''' <summary>
''' The start: Example.exe COMMAND DELIVERY... [options]. See README.md.
''' </summary>
Module Program
    Function Main(ByVal args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: Example.exe check FILE... [--db FILE]")
            Return 2
        End If
        Dim files = args.Skip(1).TakeWhile(Function(a) Not a.StartsWith("--")).ToList()
        Select Case args(0)
            Case "check"
                For Each line In Delivery.Open(files).Errors()
                    Console.WriteLine(line)
                Next
            Case "save"
                EarthSoft.EDP.IO.XmlFile.SaveFile(files.Last(), Delivery.Open(files.Take(files.Count - 1)).Efd)
            Case Else
                Console.Error.WriteLine("unknown command: " & args(0))
                Return 2
        End Select
        Return 0
    End Function
End Module

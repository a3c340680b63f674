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
        Dim options = ParseOptions(args)
        Dim package = If(options.ContainsKey("db"), Delivery.PackageWithDatabase(options("db")), Nothing)
        Select Case args(0)
            Case "check"
                Dim d = Delivery.Open(files, package)
                For Each line In d.Errors()
                    Console.WriteLine(line)
                Next
                ' The attachments a zip delivery gave the Files rows: the handler's reference to the
                ' unzipped file, or the bytes of an entry a row names.
                For Each row As DataRow In d.Efd.Tables("Files").Rows
                    If row.IsNull("File_Content") Then Continue For
                    Dim text = System.Text.Encoding.Unicode.GetString(Convert.FromBase64String(row("File_Content").ToString()))
                    Dim content = If(text.StartsWith("edp.file::"), text.Substring(10), Convert.FromBase64String(row("File_Content").ToString()).Length & " bytes")
                    Console.WriteLine(String.Join(vbTab, "attachment", row("line").ToString(), row("File_Name_or_Resource_ID").ToString(), row("File_Type").ToString(), row("File_Date").ToString(), content))
                Next
            Case "save"
                EarthSoft.EDP.IO.XmlFile.SaveFile(files.Last(), Delivery.Open(files.Take(files.Count - 1), package).Efd)
            Case Else
                Console.Error.WriteLine("unknown command: " & args(0))
                Return 2
        End Select
        Return 0
    End Function

    ''' <summary>The "--name value" pairs after the files, by name (without the dashes).</summary>
    Function ParseOptions(ByVal args As String()) As Dictionary(Of String, String)
        Dim options As New Dictionary(Of String, String)
        For i = 1 To args.Length - 2
            If args(i).StartsWith("--") Then options(args(i).Substring(2)) = args(i + 1)
        Next
        Return options
    End Function
End Module

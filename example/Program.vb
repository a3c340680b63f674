''' <summary>
''' The start: Example.exe COMMAND DELIVERY... [options]. See README.md.
''' </summary>
Module Program
    Function Main(ByVal args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: Example.exe check|commit FILE... [--db FILE] | save FILE... OUT.xml")
            Console.Error.WriteLine("       Example.exe edit FILE... TABLE LINE COLUMN VALUE | counties FILE... LINE | attach FILE... TABLE LINE")
            Return 2
        End If
        ' The files are the arguments after the command, up to the first one starting with "--".
        ' For save, the last of these is the output path rather than a delivery file.
        Dim files = args.Skip(1).TakeWhile(Function(a) Not a.StartsWith("--")).ToList()
        Dim options = ParseOptions(args)
        ' Without --db, Delivery loads its package from the package folder with no database
        ' connection.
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
                    ' Rows without content are skipped, so only rows that got an attachment are
                    ' listed.
                    If row.IsNull("File_Content") Then Continue For
                    ' File_Content is read as Base64 of UTF-16 text to check for a reference
                    ' prefix.
                    Dim text = System.Text.Encoding.Unicode.GetString(Convert.FromBase64String(row("File_Content").ToString()))
                    ' The prefix "edp.file::" is 10 characters long, so Substring(10) leaves the
                    ' reference itself. Any other content is reported only as its decoded byte
                    ' count.
                    Dim content = If(text.StartsWith("edp.file::"), text.Substring(10), Convert.FromBase64String(row("File_Content").ToString()).Length & " bytes")
                    Console.WriteLine(String.Join(vbTab, "attachment", row("line").ToString(), row("File_Name_or_Resource_ID").ToString(), row("File_Type").ToString(), row("File_Date").ToString(), content))
                Next
            Case "save"
                ' All files but the last are opened and checked, and the result is saved to the
                ' last one.
                EarthSoft.EDP.IO.XmlFile.SaveFile(files.Last(), Delivery.Open(files.Take(files.Count - 1), package).Efd)
            Case "edit"
                ' The grid edit, then the row's errors after the re-checks.
                Dim a = args.Skip(args.Length - 4).ToArray()
                Dim d = Delivery.Open(args.Skip(1).Take(args.Length - 5))
                Dim grid As New EarthSoft.EDP.EddGrid(d.Efd)
                ' An empty VALUE is written as DBNull, which clears the cell.
                grid.Update(grid.Cell(RowAt(d, a(0), a(1)), a(2)), If(a(3).Length = 0, DBNull.Value, a(3)))
                ' Error lines start with the table and line joined by tabs, so this prefix keeps
                ' only the edited row's errors.
                For Each line In d.Errors().Where(Function(l) l.StartsWith(a(0) & vbTab & a(1) & vbTab))
                    Console.WriteLine(line)
                Next
            Case "counties"
                Dim d = Delivery.Open(args.Skip(1).Take(args.Length - 2))
                Dim grid As New EarthSoft.EDP.EddGrid(d.Efd)
                Dim cell = grid.Cell(RowAt(d, "Locations", args.Last()), "County_Code")
                ' The value list is read only after the drop-down call on the cell.
                grid.DropDown(cell)
                For Each county As DataRowView In cell.Column.ValueList.Datasource
                    Console.WriteLine(String.Join(vbTab, county("state_code"), county("county_code"), county("county_name")))
                Next
            Case "attach"
                ' The file button: Files' File_Name_or_Resource_ID or Results' Result_File_Name.
                Dim a = args.Skip(args.Length - 2).ToArray()
                Dim d = Delivery.Open(args.Skip(1).Take(args.Length - 3))
                Dim grid As New EarthSoft.EDP.EddGrid(d.Efd)
                ' The first field in each list is the cell whose button is clicked. The rest are
                ' the fields printed after the click.
                Dim fields = If(a(0) = "Files", {"File_Name_or_Resource_ID", "File_Type", "File_Date", "File_Content"},
                                {"Result_File_Name", "Result_File_Date", "Result_File_Content"})
                Dim row = RowAt(d, a(0), a(1))
                grid.ClickButton(grid.Cell(row, fields(0)))
                For Each field In fields
                    Dim text = row(field).ToString()
                    ' Long values are cut for display. A 100-character value prints its first 60
                    ' characters, then "... (100 chars)".
                    Console.WriteLine(field & vbTab & If(text.Length > 60, text.Substring(0, 60) & "... (" & text.Length & " chars)", text))
                Next
            Case "commit"
                For Each table In Delivery.Open(files, package).Commit()
                    Console.WriteLine("{0} ({1} rows)", table.TableName, table.Rows.Count)
                    For Each row As DataRow In table.Rows
                        ' Only non-null columns are printed, each as name=value.
                        Console.WriteLine(vbTab & String.Join(vbTab, table.Columns.Cast(Of DataColumn)().Where(Function(c) Not row.IsNull(c)).Select(Function(c) c.ColumnName & "=" & row(c).ToString())))
                    Next
                Next
            Case Else
                Console.Error.WriteLine("unknown command: " & args(0))
                ' Both usage errors and unknown commands return exit code 2. A run that completes
                ' returns 0.
                Return 2
        End Select
        Return 0
    End Function

    ''' <summary>The "--name value" pairs after the files, by name (without the dashes).</summary>
    Function ParseOptions(ByVal args As String()) As Dictionary(Of String, String)
        Dim options As New Dictionary(Of String, String)
        ' The loop starts after the command and stops one short of the end, so args(i + 1) always
        ' exists. A trailing "--name" with no value is ignored, and a repeated name keeps its last
        ' value.
        For i = 1 To args.Length - 2
            If args(i).StartsWith("--") Then options(args(i).Substring(2)) = args(i + 1)
        Next
        Return options
    End Function

    ''' <summary>The table's row read from the given file line.</summary>
    Private Function RowAt(ByVal d As Delivery, ByVal table As String, ByVal line As String) As DataRow
        ' The line is compared as text. First throws if no row in the table has that line.
        Return d.Efd.Tables(table).Rows.Cast(Of DataRow)().First(Function(r) r("line").ToString() = line)
    End Function
End Module

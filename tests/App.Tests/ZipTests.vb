Imports System.Text
Imports EarthSoft.EDP
Imports ICSharpCode.SharpZipLib.Zip

''' <summary>
''' Builds test deliveries as temporary files and checks which rows and attachments end up in the
''' format definition after opening them. Tab-separated text entries come from TestDelivery, and
''' .xlsx workbooks are built by hand. MakeZip and ZipBytes pack both kinds into a zip, and OpenZip
''' opens it, optionally after prepare has changed the format. Attached reads back the unzipped file
''' that a Files row points at. Every zip entry carries the shared Stamp time, which the date
''' assertion relies on.
''' </summary>
Public Class ZipTests
    ''' <summary>
    ''' ZipBytes stamps every zip entry with this value, so an attachment that no Files row names
    ''' can be checked against its date part.
    ''' </summary>
    Private Shared ReadOnly Stamp As New Date(2026, 5, 2, 13, 45, 0)
    Private Shared ReadOnly Pdf As Byte() = Encoding.ASCII.GetBytes("%PDF-1.4 report")
    Private Shared ReadOnly Png As Byte() = {137, 80, 78, 71, 13, 10, 26, 10}

    ''' <summary>
    ''' Runs once with the Files columns configured and once with their four column names blanked,
    ''' so both ways of finding the file columns must give the same rows.
    ''' </summary>
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub ZipDeliveryLoadsSectionsAndAttachments(ByVal configured As Boolean)
        ' configured: the Files table names its file columns; else the handler finds them by name.
        Dim texts = TextEntries(New TestDelivery().
            Add("Organization", "Organization_ID=ORG1", "OrganizationIdentifier=Q").
            Add("Files", "Org_Code=ORG1", "File_Name_or_Resource_ID=report.pdf", "Place_Type=Location_ID", "Place_Code=L1").
            Add("Files", "Org_Code=ORG1", "File_Name_or_Resource_ID=Organization.txt"))
        ' projects.xlsx is loaded as the Projects section rather than attached, because its sheet
        ' row ORG1, P1 fills Org_Code and Project_ID by position and Files still ends with only
        ' three rows.
        Dim zip = MakeZip(texts.Concat({("report.pdf", Pdf), ("photo.png", Png), ("projects.xlsx", Workbook(("Projects", {({"ORG1", "P1"})})))}).ToArray())
        ' Blanking the names makes the handler locate the file columns by name instead of by the
        ' definition's settings.
        Dim d = OpenZip(zip, If(configured, Nothing, Sub(efd As EddFormatDefinition)
                                                          Dim t = efd.GetTable("Files")
                                                          t.FileNameColumn = "" : t.FileContentColumn = "" : t.FileDateColumn = "" : t.FileTypeColumn = ""
                                                      End Sub))

        Assert.Equal("Q", TestDelivery.DataRows(d, "Organization").Single()("OrganizationIdentifier"))
        Assert.Equal("P1", TestDelivery.DataRows(d, "Projects").Single()("Project_ID"))
        Dim files = TestDelivery.DataRows(d, "Files")
        ' The count is three: the two written Files rows plus one added for photo.png, which no
        ' row names, while report.pdf fills its existing row.
        Assert.Equal(3, files.Count)
        Assert.Equal(Pdf, Attached(files(0)))
        ' Organization.txt is both a loaded section and a file named by a Files row, and its row
        ' holds the raw bytes in Base64 instead of an edp.file reference.
        Assert.Equal(Convert.ToBase64String(texts.First(Function(t) t.Name = "Organization.txt").Bytes), files(1)("File_Content"))
        Assert.Equal({"photo.png", ".png"}, {files(2)("File_Name_or_Resource_ID"), files(2)("File_Type")})
        ' Only the date part is compared, so the time of day need not survive into File_Date.
        Assert.Equal(Stamp.Date, CDate(files(2)("File_Date")))
        Assert.Equal(Png, Attached(files(2)))
    End Sub

    <Fact>
    Public Sub WorkbookOpensThroughOpen()
        Dim file = Path.Combine(Path.GetTempPath(), "allafen-" & Guid.NewGuid().ToString("N") & ".xlsx")
        ' The Notes sheet matches no table, and the "# Organization" row is kept as a row of its
        ' own, which gives two Organization rows.
        System.IO.File.WriteAllBytes(file, Workbook(("Organization", {({"# Organization"}), ({"ORG1", "QUABEVIK"})}), ("Notes", {({"not a table"})})))
        Dim d = Delivery.Open({file})
        Dim org = d.Efd.Tables("Organization").Rows
        Assert.Equal(2, org.Count)
        ' line holds the one-based sheet row, so the second sheet row reads "2".
        Assert.Equal({"ORG1", "QUABEVIK", "2"}, {org(1)("Organization_ID"), org(1)("OrganizationIdentifier"), org(1)("line")})
    End Sub

    <Fact>
    Public Sub HiddenSectionsEmptyAndUsrEntriesAreNeitherLoadedNorAttached()
        Dim texts = TextEntries(New TestDelivery().
            Add("Organization", "Organization_ID=ORG1").
            Add("Projects", "Org_Code=ORG1", "Project_ID=P1"))
        ' Nothing as bytes makes "docs/" a folder entry, empty.pdf has zero bytes, and the .usr
        ' entry has content, yet Files must stay empty for all three.
        Dim zip = MakeZip(texts.Concat({("empty.pdf", New Byte() {}), ("docs/", Nothing), ("settings.usr", Png)}).ToArray())
        ' Hiding Projects must keep its text entry from loading even though the zip contains it.
        Dim d = OpenZip(zip, Sub(efd As EddFormatDefinition) efd.GetTable("Projects").Visible = False)
        Assert.Single(TestDelivery.DataRows(d, "Organization"))
        Assert.Empty(d.Efd.Tables("Projects").Rows)
        Assert.Empty(d.Efd.Tables("Files").Rows)
    End Sub

    <Fact>
    Public Sub WorkbookNamedByFilesRowIsKeptAsAttachment()
        ' This workbook would load ORG9 into Organization, but because a Files row names kept.xlsx
        ' it must only be attached.
        Dim kept = Workbook(("Organization", {({"ORG9", "KEPT"})}))
        Dim texts = TextEntries(New TestDelivery().Add("Files", "Org_Code=ORG1", "File_Name_or_Resource_ID=kept.xlsx"))
        Dim zip = MakeZip(texts.Concat({("kept.xlsx", kept), ("loaded.xlsx", Workbook(("Organization", {({"ORG1", "LOADED"})})))}).ToArray())
        Dim d = OpenZip(zip)
        Assert.Equal("LOADED", TestDelivery.DataRows(d, "Organization").Single()("OrganizationIdentifier"))
        Assert.Equal(kept, Attached(TestDelivery.DataRows(d, "Files").Single()))
    End Sub

    <Fact>
    Public Sub FailedZipLoadRestoresTheLoadMode()
        Dim d As New Delivery()
        ' Open is expected to throw on the broken XML, and LoadMode must still read Preserve
        ' afterwards.
        Assert.ThrowsAny(Of Exception)(Function() d.Handler.Open(MakeZip({("broken.xml", Encoding.ASCII.GetBytes("<WQX>"))}), d.Efd))
        Assert.Equal(EddFormatDefinition.EddLoadModes.Preserve, d.Efd.LoadMode)
    End Sub

    <Fact>
    Public Sub TabFileWithCommasInAFieldIsSplitOnTabs()
        ' Splitting on commas would break the field into three, so one intact value shows that the
        ' split is on tabs.
        Dim d = New TestDelivery().Add("Organization", "Organization_ID=ORG1", "OrganizationIdentifier=Albany, NY, USA").Open()
        Dim row = TestDelivery.DataRows(d, "Organization").Single()
        Assert.Equal({"ORG1", "Albany, NY, USA"}, {row("Organization_ID"), row("OrganizationIdentifier")})
    End Sub

    <Fact>
    Public Sub TabFileWithAFieldOpeningWithAnApostropheKeepsTheLaterFields()
        ' A leading apostrophe must not open a quoted run that swallows the tab and the Latitude
        ' value after it.
        Dim d = New TestDelivery().Add("Locations", "Org_Code=ORG1", "Location_ID=L1", "Location_Name='t Veld", "Latitude=52.1").Open()
        Dim row = TestDelivery.DataRows(d, "Locations").Single()
        Assert.Equal({"'t Veld", "52.1"}, {row("Location_Name"), row("Latitude")})
    End Sub

    <Fact>
    Public Sub AccessValueWithALineBreakStaysInItsRow()
        Dim efd = New Delivery().Efd
        ' The quoted description spans a line feed, yet it stays one record and its line is still
        ' "1".
        EarthSoft.EDP.IO.MdbFile.LoadCsv("Org_Code,Project_ID,Project_Description" & vbLf & "ORG1,P1,""first" & vbLf & "second""" & vbLf, efd.GetTable("Projects"))
        Dim row = efd.Tables("Projects").Rows.Cast(Of DataRow)().Single()
        Assert.Equal({"P1", "first" & vbLf & "second", "1"}, {row("Project_ID"), row("Project_Description"), row("line")})
    End Sub

    ''' <summary>Opens the zip as the example does, after prepare (if any) has changed the format.</summary>
    Private Shared Function OpenZip(ByVal zip As String, Optional ByVal prepare As Action(Of EddFormatDefinition) = Nothing) As Delivery
        ' Without prepare this takes the same Delivery.Open path as the other tests. With prepare,
        ' the format is changed first, and Handler.Open and CheckAll are then called here.
        If prepare Is Nothing Then Return Delivery.Open({zip})
        Dim d As New Delivery()
        prepare(d.Efd)
        Assert.True(d.Handler.Open(zip, d.Efd))
        d.Efd.CheckAll()
        Return d
    End Function

    ''' <summary>The bytes of the unzipped file a Files row refers to (Base64 of UTF-16 "edp.file::" and its path).</summary>
    Private Shared Function Attached(ByVal row As DataRow) As Byte()
        ' The reference is UTF-16 text, and 10 is the length of the "edp.file::" prefix stripped
        ' before reading the path.
        Dim reference = Encoding.Unicode.GetString(Convert.FromBase64String(row("File_Content").ToString()))
        Assert.StartsWith("edp.file::", reference)
        Return File.ReadAllBytes(reference.Substring(10))
    End Function

    Private Shared Function TextEntries(ByVal delivery As TestDelivery) As List(Of (Name As String, Bytes As Byte()))
        ' Only the file name is kept so the entries sit at the zip root, and the bytes are read so
        ' a test can compare a row's content with them.
        Return delivery.Write().Select(Function(f) (Path.GetFileName(f), File.ReadAllBytes(f))).ToList()
    End Function

    ''' <summary>Writes a zip of the entries (Nothing as bytes makes a folder entry) dated Stamp.</summary>
    Private Shared Function MakeZip(ByVal entries As (Name As String, Bytes As Byte())()) As String
        ' A fresh GUID per call keeps zips from different tests from overwriting each other.
        Dim file = Path.Combine(Path.GetTempPath(), "allafen-" & Guid.NewGuid().ToString("N") & ".zip")
        System.IO.File.WriteAllBytes(file, ZipBytes(entries))
        Return file
    End Function

    Private Shared Function ZipBytes(ByVal entries As IEnumerable(Of (Name As String, Bytes As Byte()))) As Byte()
        Using buffer As New MemoryStream()
            Using zip As New ZipOutputStream(buffer)
                For Each e In entries
                    zip.PutNextEntry(New ZipEntry(e.Name) With {.DateTime = Stamp})
                    ' Nothing writes no data, so a trailing-slash name becomes a folder entry,
                    ' whereas an empty array still makes a zero-length file.
                    If e.Bytes IsNot Nothing Then zip.Write(e.Bytes, 0, e.Bytes.Length)
                Next
            End Using
            ' ToArray is called after the zip stream is disposed so the zip is complete, and it
            ' still works even if disposal has closed the MemoryStream.
            Return buffer.ToArray()
        End Using
    End Function

    ''' <summary>A minimal .xlsx: one sheet per (name, rows), every cell an inline string.</summary>
    Private Shared Function Workbook(ParamArray sheets As (Name As String, Rows As String()())()) As Byte()
        Const Main = "http://schemas.openxmlformats.org/spreadsheetml/2006/main"
        Const Rel = "http://schemas.openxmlformats.org/package/2006/relationships"
        Const Doc = "http://schemas.openxmlformats.org/officeDocument/2006/relationships"
        Dim parts As New List(Of (Name As String, Bytes As Byte()))
        Dim add = Sub(name As String, xml As String) parts.Add((name, Encoding.UTF8.GetBytes(xml)))
        add("[Content_Types].xml", "<Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/></Types>")
        add("_rels/.rels", $"<Relationships xmlns=""{Rel}""><Relationship Id=""r1"" Type=""{Doc}/officeDocument"" Target=""xl/workbook.xml""/></Relationships>")
        ' Sheet i gets sheetId i+1 and id "r{i+1}", matching the relationship written next. For
        ' example, the second sheet has id r2, which targets worksheets/sheet2.xml.
        add("xl/workbook.xml", $"<workbook xmlns=""{Main}"" xmlns:r=""{Doc}""><sheets>" &
            String.Concat(sheets.Select(Function(s, i) $"<sheet name=""{s.Name}"" sheetId=""{i + 1}"" r:id=""r{i + 1}""/>")) & "</sheets></workbook>")
        add("xl/_rels/workbook.xml.rels", $"<Relationships xmlns=""{Rel}"">" &
            String.Concat(sheets.Select(Function(s, i) $"<Relationship Id=""r{i + 1}"" Type=""{Doc}/worksheet"" Target=""worksheets/sheet{i + 1}.xml""/>")) & "</Relationships>")
        For i = 0 To sheets.Length - 1
            ' Cell columns come from ChrW(65 + c), so row n=1, column c=1 is "B2", and only 26
            ' columns (A to Z) can be addressed. Escape keeps characters like & and < from
            ' breaking the XML.
            add($"xl/worksheets/sheet{i + 1}.xml", $"<worksheet xmlns=""{Main}""><sheetData>" &
                String.Concat(sheets(i).Rows.Select(Function(r, n) $"<row r=""{n + 1}"">" &
                    String.Concat(r.Select(Function(v, c) $"<c r=""{ChrW(65 + c)}{n + 1}"" t=""inlineStr""><is><t>{Security.SecurityElement.Escape(v)}</t></is></c>")) & "</row>")) &
                "</sheetData></worksheet>")
        Next
        ' The workbook parts go through ZipBytes too, so they also carry Stamp.
        Return ZipBytes(parts)
    End Function
End Class

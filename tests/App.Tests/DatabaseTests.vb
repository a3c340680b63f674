Imports EarthSoft.EDP

''' <summary>
''' The database-backed checks and ids against the stand-in database (a new file made from
''' database/schema.sql: ORG1 = facility 1 with PRJ1, PRJ2, PARK_L1, PARK_L3, samples A9, A8 and file
''' 10 report.pdf; ORG2 = facility 2 with PRJ3, PARK_L9, sample B1). GetFacilityID keeps the last
''' Org_Code it looked up in Static locals shared by every handler; each code maps to the same id
''' in every database made from the schema, so what it keeps between tests stays right.
''' </summary>
Public Class DatabaseTests
    ''' <summary>
    ''' Each call creates a database file under a new unique name, so rows inserted or deleted by
    ''' one test never reach another.
    ''' </summary>
    Private Shared Function WithDatabase() As Package
        Return Delivery.PackageWithDatabase(Path.Combine(Path.GetTempPath(), "allafen-" & Guid.NewGuid().ToString("N") & ".db"))
    End Function

    ''' <summary>
    ''' This is the code a check puts on Project_ID or Location_ID when the referenced row is not
    ''' found.
    ''' </summary>
    Private Shared ReadOnly NoParent As Integer = EddErrors.TableReact2

    <Fact>
    Public Sub ProjectAndLocationMayBeInTheDatabaseForTheRowsFacility()
        Dim d = New TestDelivery().
            Add("Indices", "Org_Code=ORG1", "Project_ID=PRJ2", "Location_ID=PARK_L3", "Index_ID=I1").
            Add("Indices", "Org_Code=ORG1", "Project_ID=PRJ3", "Location_ID=PARK_L9", "Index_ID=I2").Open(WithDatabase())
        ' Row 0's project and location exist under facility 1, the facility of ORG1, so neither
        ' column is flagged.
        Assert.DoesNotContain(NoParent, TestDelivery.Codes(d, "Indices", 0, "Project_ID"))
        Assert.DoesNotContain(NoParent, TestDelivery.Codes(d, "Indices", 0, "Location_ID"))
        ' PRJ3 and PARK_L9 are ORG2's.
        Assert.Contains(NoParent, TestDelivery.Codes(d, "Indices", 1, "Project_ID"))
        Assert.Contains(NoParent, TestDelivery.Codes(d, "Indices", 1, "Location_ID"))
    End Sub

    <Fact>
    Public Sub FilePlaceCodeMayBeInTheDatabaseAndTheAnswerIsKept()
        Dim package = WithDatabase()
        Dim d = New TestDelivery().
            Add("Files", "Org_Code=ORG1", "File_Name_or_Resource_ID=a.pdf", "Place_Type=Organization_ID", "Place_Code=ORG1").
            Add("Files", "Org_Code=ORG1", "File_Name_or_Resource_ID=b.pdf", "Place_Type=Project_ID", "Place_Code=PRJ2").
            Add("Files", "Org_Code=ORG1", "File_Name_or_Resource_ID=c.pdf", "Place_Type=Location_ID", "Place_Code=PARK_L3").
            Add("Files", "Org_Code=ORG1", "File_Name_or_Resource_ID=d.pdf", "Place_Type=Activity_ID", "Place_Code=A8").
            Add("Files", "Org_Code=ORG1", "File_Name_or_Resource_ID=e.pdf", "Place_Type=Activity_ID", "Place_Code=B1").
            Add("Files", "Org_Code=ORG1", "File_Name_or_Resource_ID=f.pdf", "Place_Type=Organization_ID", "Place_Code=ORG9").Open(package)
        ' This is a function so that the codes are read again after CheckAll. Each row's
        ' Place_Code is looked up under the kind its Place_Type names.
        Dim place65 = Function() Enumerable.Range(0, 6).Select(Function(i) TestDelivery.Codes(d, "Files", i, "Place_Code").Contains(EddErrors.ERR65)).ToArray()
        ' Rows 0 to 3 find ORG1, PRJ2, PARK_L3 and A8 under facility 1. B1 belongs to facility 2
        ' and ORG9 is unknown, so those two get ERR65.
        Assert.Equal({False, False, False, False, True, True}, place65())
        ' With the rows gone from the database, checking again still finds them: what was asked is kept.
        For Each table In {"dt_task", "dt_location", "dt_sample"}
            ' The deletes go through the same package connection the checks read from, so a fresh
            ' query for rows 0 to 3 would now find nothing.
            package.Connection.CreateCommand("delete from " & table).ExecuteNonQuery()
        Next
        d.Efd.CheckAll()
        Assert.Equal({False, False, False, False, True, True}, place65())
    End Sub

    <Fact>
    Public Sub FilePlaceCodeWithAQuoteIsAskedAsWritten()
        Dim package = WithDatabase()
        ' The code holds an apostrophe, which is doubled inside the SQL literal.
        package.Connection.CreateCommand("insert into dt_sample (facility_id, sys_sample_code) values (1, 'O''Neil')").ExecuteNonQuery()
        Dim d = New TestDelivery().
            Add("Files", "Org_Code=ORG1", "File_Name_or_Resource_ID=a.pdf", "Place_Type=Activity_ID", "Place_Code=O'Neil").Open(package)
        ' No ERR65 appears, so the lookup finds the code with its apostrophe as written.
        Assert.DoesNotContain(CInt(EddErrors.ERR65), TestDelivery.Codes(d, "Files", 0, "Place_Code"))
    End Sub

    <Fact>
    Public Sub FacilityOfTheRowComesFromOrgCodeOrTheSelectedFacility()
        Dim package = WithDatabase()
        ' Rows without an Org_Code look in this selected facility, 2.
        package.Connection.SelectedFacility.Id = 2
        Dim d = New TestDelivery().
            Add("Indices", "Org_Code=ORG1", "Project_ID=PRJ2", "Index_ID=I1").
            Add("Indices", "Org_Code=ORG9", "Project_ID=PRJ2", "Index_ID=I2").
            Add("Indices", "Project_ID=PRJ3", "Index_ID=I3").
            Add("Indices", "Project_ID=PRJ2", "Index_ID=I4").Open(package)
        ' Row 1's ORG9 maps to no facility. Row 3 has no Org_Code, and PRJ2 is not in facility 2,
        ' so both are flagged.
        Dim flagged = Enumerable.Range(0, 4).Select(Function(i) TestDelivery.Codes(d, "Indices", i, "Project_ID").Contains(NoParent)).ToArray()
        ' Known ORG1 finds its project; unknown ORG9 finds none; no Org_Code looks in facility 2.
        Assert.Equal({False, True, False, True}, flagged)
    End Sub

    <Fact>
    Public Sub NewFacilityIdKeepsAKnownCodesIdAndAllocatesForANewOne()
        Dim d = New TestDelivery().
            Add("Organization", "Organization_ID=O2", "OrganizationIdentifier=ORG2").
            Add("Organization", "Organization_ID=O3", "OrganizationIdentifier=NEW1").
            Add("Organization", "Organization_ID=O4", "OrganizationIdentifier=NEW2").Open(WithDatabase())
        Dim rows = TestDelivery.DataRows(d, "Organization")
        ' ORG2 already has facility 2 in the database, and NEW1 and NEW2 get 3 and 4 in row order.
        Assert.Equal({2, 3, 4}, rows.Select(Function(r) d.Handler.NewFacilityID(r)).ToArray())
    End Sub

    <Fact>
    Public Sub CreateFileIdFindsTheFileInThePackageOrTheDatabaseElseAllocates()
        Dim package = WithDatabase()
        ' This file row, id 50, is placed in the package before the delivery is opened, so
        ' CreateFileID can find it there.
        Dim packaged = package.Tables("dt_file").NewRow()
        packaged("file_id") = 50 : packaged("facility_id") = 1 : packaged("file_name") = "notes.doc"
        packaged("place_type") = "Activity_ID" : packaged("place_code") = "A9"
        package.Tables("dt_file").Rows.Add(packaged)
        Dim d = New TestDelivery().
            Add("Files", "Org_Code=ORG1", "File_Name_or_Resource_ID=report.pdf", "Place_Type=Location_ID", "Place_Code=PARK_L1").
            Add("Files", "Org_Code=ORG1", "File_Name_or_Resource_ID=notes.doc", "Place_Type=Activity_ID", "Place_Code=A9").
            Add("Files", "Org_Code=ORG1", "File_Name_or_Resource_ID=report.pdf", "Place_Type=Location_ID", "Place_Code=PARK_L3").Open(package)
        Dim rows = TestDelivery.DataRows(d, "Files")
        ' report.pdf at PARK_L1 is file 10 in the database, and notes.doc at A9 matches the
        ' packaged row, 50. report.pdf at PARK_L3 matches by name but not by place, so a new id,
        ' 11, is allocated.
        Assert.Equal({10, 50, 11}, rows.Select(Function(r) d.Handler.CreateFileID(r)).ToArray())
    End Sub

    <Fact>
    Public Sub WithoutADatabaseTheChecksTakeTheirNoConnectionBranches()
        ' Open is called with no package, so there is no database to ask.
        Dim d = New TestDelivery().
            Add("Indices", "Org_Code=ORG1", "Project_ID=PRJ9", "Location_ID=PARK_L9", "Index_ID=I1").
            Add("Files", "Org_Code=ORG1", "File_Name_or_Resource_ID=b.pdf", "Place_Type=Project_ID", "Place_Code=PRJ2").Open()
        ' With no connection, the project and location checks leave PRJ9 and PARK_L9 unflagged.
        Assert.DoesNotContain(NoParent, TestDelivery.Codes(d, "Indices", 0, "Project_ID"))
        Assert.DoesNotContain(NoParent, TestDelivery.Codes(d, "Indices", 0, "Location_ID"))
        ' The file place check flags ERR65 even for a project the database would know.
        Assert.Contains(CInt(EddErrors.ERR65), TestDelivery.Codes(d, "Files", 0, "Place_Code"))
    End Sub
End Class

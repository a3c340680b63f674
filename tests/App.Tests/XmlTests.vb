Imports System.Xml
Imports EarthSoft.EDP
Imports EarthSoft.EDP.IO

Public Class XmlTests
    ''' <summary>
    ''' The namespace the saved document's root element must carry.
    ''' </summary>
    Private Const DocumentNs As String = "http://www.exchangenetwork.net/schema/v1.0/ExchangeNetworkDocument.xsd"
    ''' <summary>
    ''' The namespace the WQX element is written in, which SavingPostProcess also gives to a bare
    ''' WQX root.
    ''' </summary>
    Private Const WqxNs As String = "http://www.exchangenetwork.net/schema/wqx/2"

    ''' <summary>Saves the delivery as XML; returns the file and the document as written.</summary>
    Private Shared Function Save(ByVal d As Delivery, ByRef written As XmlDocument) As String
        Dim file = Path.Combine(Path.GetTempPath(), "allafen-" & Guid.NewGuid().ToString("N") & ".xml")
        ' XmlFile.SaveFile writes the delivery, and loading the file back keeps the namespaces as
        ' written so they can be checked.
        XmlFile.SaveFile(file, d.Efd)
        written = New XmlDocument()
        written.Load(file)
        Return file
    End Function

    ''' <summary>The saved file without its namespaces, as the handler's LoadingPreprocess leaves it.</summary>
    Private Shared Function Plain(ByVal d As Delivery, ByVal file As String) As XmlDocument
        Dim text = System.IO.File.ReadAllText(file)
        ' LoadingPreprocess rewrites text in place, dropping the namespace declarations, so XPath
        ' with no prefixes matches the elements.
        d.Handler.LoadingPreprocess(file, text)
        Dim doc As New XmlDocument()
        doc.LoadXml(text)
        Return doc
    End Function

    Private Shared Function Values(ByVal row As DataRow, ParamArray columns As String()) As String()
        Return columns.Select(Function(c) row(c).ToString()).ToArray()
    End Function

    <Fact>
    Public Sub OpensSampleXml()
        ' The sample is read from a data folder beside the test assembly.
        Dim sample = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "delivery.xml")
        Dim text = File.ReadAllText(sample)
        ' A new handler alone is enough to preprocess the text, with no delivery needed.
        Call New ALLAFENHandler().LoadingPreprocess(sample, text)
        Assert.DoesNotContain("xmlns", text)
        Assert.DoesNotContain("schemaLocation", text)

        ' Opening runs the same preprocessing and maps the elements onto table rows.
        Dim d = Delivery.Open({sample})
        Assert.Equal({"ORG1"}, Values(TestDelivery.DataRows(d, "Organization").Single(), "OrganizationIdentifier"))
        Assert.Equal({"L1"}, Values(TestDelivery.DataRows(d, "Locations").Single(), "Location_ID"))
        Assert.Equal({"B1"}, Values(TestDelivery.DataRows(d, "Activities").Single(), "Activity_ID"))
        Dim results = TestDelivery.DataRows(d, "Results")
        Assert.Equal(2, results.Count)
        ' Repeated habit elements fill Habit_Name_1 and _2 in document order, and the unused third
        ' slot reads empty.
        Assert.Equal({"Swimmer", "Clinger", ""}, Values(results(0), "Habit_Name_1", "Habit_Name_2", "Habit_Name_3"))
        Assert.Equal({"Predator", "Collector", ""}, Values(results(0), "Functional_Feeding_Group_1", "Functional_Feeding_Group_2", "Functional_Feeding_Group_3"))
        ' Each frequency class fills the descriptor, unit, lower bound and upper bound of one slot
        ' number. Two classes fill slots 1 and 2, and slot 3 stays empty.
        Assert.Equal({"Length", "cm", "10", "20", "Length", "cm", "20", "30", ""},
                     Values(results(0), "Frequency_Class_Descriptor_1", "Frequency_Class_Bounds_Unit_1", "Frequency_Class_Lower_Bound_1", "Frequency_Class_Upper_Bound_1",
                            "Frequency_Class_Descriptor_2", "Frequency_Class_Bounds_Unit_2", "Frequency_Class_Lower_Bound_2", "Frequency_Class_Upper_Bound_2", "Frequency_Class_Descriptor_3"))
        ' The second result has no habit element, so its first slot is null rather than an empty
        ' string.
        Assert.True(results(1).IsNull("Habit_Name_1"))
        ' The attachment sits under the Organization element: the place type comes from that name.
        Assert.Equal({"survey.pdf", "OrganizationIdentifier", "ORG1"}, Values(TestDelivery.DataRows(d, "Files").Single(), "File_Name_or_Resource_ID", "Place_Type", "Place_Code"))
    End Sub

    <Fact>
    Public Sub SavesDeliveryAsWqx()
        ' OrganizationIdentifier Q is the code o.pdf names under Place_Type
        ' OrganizationIdentifier, so that file belongs under the organization.
        Dim d = New TestDelivery().
            Add("Organization", "Organization_ID=ORG1", "OrganizationIdentifier=Q").
            Add("Projects", "Org_Code=ORG1", "Project_ID=P1").
            Add("Locations", "Org_Code=ORG1", "Location_ID=L1").
            Add("Activities", "Org_Code=ORG1", "Project_ID=P1", "Location_ID=L1", "Activity_ID=A1").
            Add("Results", "Org_Code=ORG1", "Activity_ID=A1", "Characteristic_Name=Count", "Habit_Name_1=Swimmer", "Habit_Name_2=Clinger",
                "Functional_Feeding_Group_1=Predator", "Functional_Feeding_Group_2=Collector",
                "Frequency_Class_Descriptor_1=Length", "Frequency_Class_Lower_Bound_1=10", "Frequency_Class_Upper_Bound_2=30").
            Add("Results", "Org_Code=ORG1", "Activity_ID=A1", "Characteristic_Name=pH").
            Add("Files", "Org_Code=ORG1", "File_Name_or_Resource_ID=o.pdf", "Place_Type=OrganizationIdentifier", "Place_Code=Q").
            Add("Files", "Org_Code=ORG1", "File_Name_or_Resource_ID=p.pdf", "Place_Type=Project_ID", "Place_Code=P1").
            Add("Files", "Org_Code=ORG1", "File_Name_or_Resource_ID=l.pdf", "Place_Type=Location_ID", "Place_Code=L1").
            Add("Files", "Org_Code=ORG1", "File_Name_or_Resource_ID=a.pdf", "Place_Type=Activity_ID", "Place_Code=A1").Open()
        Dim written As XmlDocument = Nothing
        Dim file = Save(d, written)

        ' The root must be in the document namespace, its first child must be Header, and Header's
        ' first element must hold EDP.
        Assert.Equal(DocumentNs, written.DocumentElement.NamespaceURI)
        Assert.Equal("Header", written.DocumentElement.FirstChild.LocalName)
        Assert.Equal("EDP", written.DocumentElement.FirstChild.FirstChild.InnerText)
        Assert.Equal(WqxNs, written.GetElementsByTagName("WQX")(0).NamespaceURI)

        ' Plain strips the namespaces, so the XPath below needs no prefix manager.
        Dim doc = Plain(d, file)
        Dim org = "Document/Payload/WQX/Organization"
        ' Each file is attached under the element whose identifier matches its Place_Code. The
        ' organization is found by OrganizationIdentifier, and projects, locations and activities
        ' by their own ids.
        For Each place In {org & "[OrganizationDescription/OrganizationIdentifier='Q']/AttachedBinaryObject[File_Name_or_Resource_ID='o.pdf']",
                           org & "/Projects[Project_ID='P1']/AttachedBinaryObject[File_Name_or_Resource_ID='p.pdf']",
                           org & "/Locations[MonitoringLocationIdentity/Location_ID='L1']/AttachedBinaryObject[File_Name_or_Resource_ID='l.pdf']",
                           org & "/Activities[ActivityDescription/Activity_ID='A1']/AttachedBinaryObject[File_Name_or_Resource_ID='a.pdf']"}
            Assert.Equal(1, doc.SelectNodes(place).Count)
        Next
        ' Four files give exactly four attachments, so none is written twice or left under WQX.
        Assert.Equal(4, doc.SelectNodes("//AttachedBinaryObject").Count)
        Dim description = doc.SelectSingleNode(org & "/Results[Characteristic_Name='Count']/BiologicalResultDescription")
        ' Slot 1 has a descriptor and a lower bound, while slot 2 has only an upper bound. Each
        ' slot with any filled column yields one FrequencyClassInformation, giving 2.
        Assert.Equal(2, description.SelectNodes("FrequencyClassInformation").Count)
        ' Two habit names and two feeding groups give two elements each under TaxonomicDetails.
        Assert.Equal(2, description.SelectNodes("TaxonomicDetails/HabitName").Count)
        Assert.Equal(2, description.SelectNodes("TaxonomicDetails/FunctionalFeedingGroupName").Count)
        ' The pH result fills no biological column, so it gets no BiologicalResultDescription.
        Assert.Null(doc.SelectSingleNode(org & "/Results[Characteristic_Name='pH']/BiologicalResultDescription"))

        ' Opened again, the saved file gives back the rows and the multi-slot groups.
        Dim again = Delivery.Open({file})
        ' Row counts must match table by table after reading the saved file back.
        For Each table In {"Organization", "Projects", "Locations", "Activities", "Results", "Files"}
            Assert.Equal(TestDelivery.DataRows(d, table).Count, TestDelivery.DataRows(again, table).Count)
        Next
        Dim columns = d.Efd.Tables("Results").Columns.Cast(Of DataColumn)().Where(Function(c) c.ColumnName <> "line").Select(Function(c) c.ColumnName).ToArray()
        ' Every Results column except line reads the same after the round trip, the multi-slot
        ' columns included.
        Assert.Equal(Values(TestDelivery.DataRows(d, "Results")(0), columns), Values(TestDelivery.DataRows(again, "Results")(0), columns))
        ' Sorted by code, the places come back as A1, L1, P1 and Q, each with the type it was
        ' saved under.
        Assert.Equal({"A1", "L1", "P1", "Q"}, TestDelivery.DataRows(again, "Files").Select(Function(r) r("Place_Code").ToString()).OrderBy(Function(c) c).ToArray())
        Assert.Equal({"Activity_ID", "Location_ID", "Project_ID", "OrganizationIdentifier"}, TestDelivery.DataRows(again, "Files").OrderBy(Function(r) r("Place_Code").ToString()).Select(Function(r) r("Place_Type").ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub SavesFilesWithoutPlaceOrWithUnknownCode()
        ' Three files test the fallbacks: one with no Place_Type, one naming a project that does
        ' not exist, and one whose code and name hold apostrophes.
        Dim d = New TestDelivery().
            Add("Organization", "Organization_ID=ORG1", "OrganizationIdentifier=Q").
            Add("Projects", "Org_Code=ORG1", "Project_ID=P1").
            Add("Files", "Org_Code=ORG1", "File_Name_or_Resource_ID=w.pdf", "Place_Code=X").
            Add("Files", "Org_Code=ORG1", "File_Name_or_Resource_ID=n.pdf", "Place_Type=Project_ID", "Place_Code=NOPE").
            Add("Files", "Org_Code=ORG1", "File_Name_or_Resource_ID=o'neil.pdf", "Place_Type=Project_ID", "Place_Code=P'2").Open()
        Dim written As XmlDocument = Nothing
        Dim doc = Plain(d, Save(d, written))
        ' No place type: attached straight under WQX, the code as its Identifier.
        Assert.Equal("X", doc.SelectSingleNode("Document/Payload/WQX/AttachedBinaryObject[File_Name_or_Resource_ID='w.pdf']/Identifier").InnerText)
        ' No project with that code: a new Projects element under the organization holds it, apostrophes and all.
        Dim projects = doc.SelectNodes("Document/Payload/WQX/Organization/Projects")
        ' The three Projects elements are P1 from the Projects row, then one new element for NOPE
        ' and one for P'2, in file order.
        Assert.Equal(3, projects.Count)
        Assert.Equal("NOPE", projects(1).SelectSingleNode("Project_ID").InnerText)
        Assert.Equal("n.pdf", projects(1).SelectSingleNode("AttachedBinaryObject/File_Name_or_Resource_ID").InnerText)
        ' The apostrophes come through unchanged in both the project code and the file name.
        Assert.Equal({"P'2", "o'neil.pdf"}, {projects(2).SelectSingleNode("Project_ID").InnerText, projects(2).SelectSingleNode("AttachedBinaryObject/File_Name_or_Resource_ID").InnerText})
    End Sub

    <Fact>
    Public Sub SavedFilesKeepTheirPlaceUnderTheOrganizationAndUnderWqx()
        Dim d = New TestDelivery().
            Add("Organization", "Organization_ID=ORG1", "OrganizationIdentifier=ORG1").
            Add("Files", "Org_Code=ORG1", "File_Name_or_Resource_ID=o.pdf", "Place_Type=Organization_ID", "Place_Code=ORG1").
            Add("Files", "Org_Code=ORG1", "File_Name_or_Resource_ID=w.pdf", "Place_Code=X").Open()
        Dim written As XmlDocument = Nothing
        ' The file is saved and opened again in one step, and the written XmlDocument is not used
        ' here.
        Dim again = Delivery.Open({Save(d, written)})
        Dim files = TestDelivery.DataRows(again, "Files").OrderBy(Function(r) r("File_Name_or_Resource_ID").ToString()).ToList()
        ' Organization_ID comes back under its other name, OrganizationIdentifier; no place stays none.
        Assert.Equal({"OrganizationIdentifier", "ORG1"}, Values(files(0), "Place_Type", "Place_Code"))
        ' The file with no place comes back with an empty type and keeps its code, X.
        Assert.Equal({"", "X"}, Values(files(1), "Place_Type", "Place_Code"))
        ' After reading back, no Place_Code carries an error, including the one with no place
        ' type.
        Assert.All(files, Sub(r) Assert.Equal("", r.GetColumnError("Place_Code")))
    End Sub

    <Fact>
    Public Sub SavingPostProcessKeepsHeaderAndTreatsWqxRoot()
        ' SavingPostProcess is called directly on hand-built documents, with no delivery behind
        ' them.
        Dim handler As New ALLAFENHandler()
        Dim withHeader As New XmlDocument()
        withHeader.LoadXml("<Document><Header><Author>me</Author></Header><Payload><WQX/></Payload></Document>")
        handler.SavingPostProcess("out.xml", withHeader, New XmlNamespaceManager(withHeader.NameTable))
        ' A document that already has a Header comes back unchanged, apart from how the empty WQX
        ' element is serialized.
        Assert.Equal("<Document><Header><Author>me</Author></Header><Payload><WQX /></Payload></Document>", withHeader.OuterXml)

        Dim wqxRoot As New XmlDocument()
        wqxRoot.LoadXml("<WQX><Organization/></WQX>")
        handler.SavingPostProcess("out.xml", wqxRoot, New XmlNamespaceManager(wqxRoot.NameTable))
        ' A document whose root is WQX gets the WQX namespace as its default namespace.
        Assert.Equal("<WQX xmlns=""" & WqxNs & """><Organization /></WQX>", wqxRoot.OuterXml)
    End Sub
End Class

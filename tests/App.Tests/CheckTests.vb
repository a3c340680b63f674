Imports EarthSoft.EDP

''' <summary>The check pass on text deliveries, through the handler as the example joins it.</summary>
Public Class CheckTests
    ''' <summary>
    ''' Returns whether the given code is among the codes TestDelivery.Codes reports for one cell,
    ''' the row picked by its index within the table. Every positive and negative check below goes
    ''' through it.
    ''' </summary>
    Private Shared Function Has(ByVal d As Delivery, ByVal table As String, ByVal index As Integer, ByVal column As String, ByVal code As Integer) As Boolean
        Return TestDelivery.Codes(d, table, index, column).Contains(code)
    End Function

    ''' <summary>
    ''' The three activities differ mainly in type. The results hang under A1, a routine sample, and
    ''' A3, a field measurement. The test expects three things: a routine sample without Location_ID
    ''' is flagged and a lab blank is not; a result of a sample activity needs Analytical_Method_ID
    ''' and one of a field measurement does not; the choice-list value Pool passes and Swamp is
    ''' flagged.
    ''' </summary>
    <Fact>
    Public Sub EnumerationsFillChoiceListsAndActivityTypeRules()
        Dim d = New TestDelivery().
            Add("Activities", "Activity_ID=A1", "Activity_Type=Sample-Routine", "Medium_Subdivision=S").
            Add("Activities", "Activity_ID=A2", "Activity_Type=Quality Control Sample-Lab Blank", "Medium_Subdivision=S").
            Add("Activities", "Activity_ID=A3", "Activity_Type=Field Msr/Obs", "Location_ID=L", "Medium_Subdivision=S").
            Add("Results", "Activity_ID=A1", "Characteristic_Name=Habitat (Choice List)", "Result_Text=Pool").
            Add("Results", "Activity_ID=A3", "Characteristic_Name=Habitat (Choice List)", "Result_Text=Swamp").Open()
        ' Index 0 is A1 and index 1 is A2, the lab blank. Neither has a Location_ID, so only the
        ' activity type can decide which one is flagged.
        Assert.True(Has(d, "Activities", 0, "Location_ID", EddErrors.RequiredDependent))
        Assert.False(Has(d, "Activities", 1, "Location_ID", EddErrors.RequiredDependent))
        Assert.True(Has(d, "Results", 0, "Analytical_Method_ID", EddErrors.RequiredDependent))
        Assert.False(Has(d, "Results", 1, "Analytical_Method_ID", EddErrors.RequiredDependent))
        ' Both results name the same choice-list characteristic, so only the values Pool and Swamp
        ' differ.
        Assert.False(Has(d, "Results", 0, "Result_Text", EddErrors.ResultTextChoiceList))
        Assert.True(Has(d, "Results", 1, "Result_Text", EddErrors.ResultTextChoiceList))
    End Sub

    ''' <summary>
    ''' Copies the format schema into a fresh temporary folder. String.Replace adds an enumeration
    ''' value Other, with no attribute but value, to every string restriction in the copied enum
    ''' schema. It then loads the format and joins the handler. There is no assert, so the test
    ''' passes as long as FromFile and AddDataHandlers throw nothing.
    ''' </summary>
    <Fact>
    Public Sub EnumerationsWithoutExtraAttributesLoad()
        Dim source = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Format")
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "allafen-" & Guid.NewGuid().ToString("N"))).FullName
        File.Copy(Path.Combine(source, "ALLAFEN.xsd"), Path.Combine(folder, "ALLAFEN.xsd"))
        File.WriteAllText(Path.Combine(folder, "ALLAFEN-enum.xsd"), File.ReadAllText(Path.Combine(source, "ALLAFEN-enum.xsd")).
            Replace("<xs:restriction base=""xs:string"">", "<xs:restriction base=""xs:string""><xs:enumeration value=""Other""/>"))
        Dim efd = EddFormatDefinition.FromFile(Path.Combine(folder, "ALLAFEN.xsd"), Package.FromFolder(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "package")))
        Dim handler As New ALLAFENHandler()
        ' The handler is made the definition's CustomHandler before AddDataHandlers receives that
        ' same definition.
        efd.CustomHandler = handler
        handler.AddDataHandlers(efd)
    End Sub

    ''' <summary>
    ''' The first row's Org_Code starts with #, which makes it the comment row, and it claims a
    ''' field measurement. The second row has the same Activity_ID and is a routine sample. The
    ''' result is expected to need Analytical_Method_ID, which only holds if its activity type is
    ''' read from the second row.
    ''' </summary>
    <Fact>
    Public Sub ActivityTypeIsTakenFromTheDataRowNotAnEarlierCommentRow()
        Dim d = New TestDelivery().
            Add("Activities", "Org_Code=#old", "Activity_ID=A1", "Activity_Type=Field Msr/Obs").
            Add("Activities", "Org_Code=O", "Activity_ID=A1", "Activity_Type=Sample-Routine", "Location_ID=L", "Medium_Subdivision=S").
            Add("Results", "Activity_ID=A1", "Characteristic_Name=Lead").Open()
        Assert.True(Has(d, "Results", 0, "Analytical_Method_ID", EddErrors.RequiredDependent))
    End Sub

    ''' <summary>
    ''' There are three locations: a complete one, one whose optional groups are each left half
    ''' filled, and one given with no Park_Code at all.
    ''' </summary>
    <Fact>
    Public Sub LocationChecks()
        Dim d = New TestDelivery().
            Add("Locations", "Org_Code=ORG1", "Park_Code=PARK", "Location_ID=PARK_L1", "Latitude=42", "Longitude=-73", "Lat_Lon_Method=GPS", "State_Code=NY", "County_Code=Albany").
            Add("Locations", "Org_Code=ORG1", "Park_Code=PARK", "Location_ID=XL2", "Lat_Lon_Method=Interpolation Map", "Lat_Lon_Accuracy=5",
                "Alternate_Location_ID=ALT", "Elevation_Unit=m", "State_Code=PA", "County_Code=Kings", "Aquifer_Name=Deep", "Well_Hole_Depth=9").
            Add("Locations", "Org_Code=ORG1", "Location_ID=ORG1_L3", "County_Code=Kings", "Elevation=5").Open()
        ' Assert.All passes on an empty list, and any column in error with a real name fails it,
        ' so the complete location must come out without column errors.
        Assert.All(TestDelivery.DataRows(d, "Locations")(0).GetColumnsInError(), Sub(c) Assert.Equal("", c.ColumnName))
        ' XL2 starts with neither PARK_ nor ORG1_, while PARK_L1 passes the prefix check.
        Assert.True(Has(d, "Locations", 1, "Location_ID", EddErrors.ERR35))
        ' The Interpolation Map method is given without Source_Map_Scale_Numeric.
        Assert.True(Has(d, "Locations", 1, "Source_Map_Scale_Numeric", EddErrors.ERR06))
        Assert.True(Has(d, "Locations", 1, "Lat_Lon_Accuracy", EddErrors.ERR123))
        ' Each value given without its partner is expected to flag the partner: the accuracy needs
        ' its unit, the alternate ID its context, aquifer data a Well_Type, and the hole depth its
        ' unit.
        Assert.True(Has(d, "Locations", 1, "Lat_Lon_Accuracy_Unit", EddErrors.ValueRequired))
        Assert.True(Has(d, "Locations", 1, "Alternate_Location_ID_Context", EddErrors.ValueRequired))
        Assert.True(Has(d, "Locations", 1, "Elevation_Unit", EddErrors.ERR122))
        ' County Kings given with State_Code PA is expected to fail the county reference, while
        ' the third row's Kings with no State_Code is not flagged there.
        Assert.True(Has(d, "Locations", 1, "County_Code", EddErrors.TableReact1))
        Assert.True(Has(d, "Locations", 1, "Well_Type", EddErrors.ValueRequired))
        Assert.True(Has(d, "Locations", 1, "Well_Hole_Depth_Unit", EddErrors.ValueRequired))
        ' Org_Code followed by an underscore is an accepted prefix; no Park_Code, no prefix rule.
        Assert.False(Has(d, "Locations", 2, "Location_ID", EddErrors.ERR35))
        ' ORG1_L3 has a county but no state, and an elevation but no method.
        Assert.True(Has(d, "Locations", 2, "State_Code", EddErrors.ValueRequired))
        Assert.False(Has(d, "Locations", 2, "County_Code", EddErrors.TableReact1))
        Assert.True(Has(d, "Locations", 2, "Elevation_Method", EddErrors.ValueRequired))
    End Sub

    ''' <summary>
    ''' A1 is the only activity with a result, and that result has a tissue intent. A2's end date is
    ''' one day before its start date, with zones EST and PST. A3 has an end time but no end zone.
    ''' </summary>
    <Fact>
    Public Sub ActivityChecksWithSampleChildren()
        Dim d = New TestDelivery().
            Add("Results", "Activity_ID=A1", "Characteristic_Name=pH", "Biological_Intent=Tissue", "Tissue_Anatomy=Liver").
            Add("Activities", "Activity_ID=A1", "Activity_Type=Sample-Routine", "Location_ID=L1", "Medium=Water", "Medium_Subdivision=S",
                "Collection_Method_ID=M", "Collection_Equipment_Name=Net/Horizontal Tow", "Net_Type=Backpack",
                "Activity_Start_Date=2026-05-01", "Activity_Start_Time=09:00:00", "Activity_Start_Time_Zone=EST",
                "Activity_End_Date=2026-05-01", "Activity_End_Time=10:00:00", "Activity_End_Time_Zone=EDT").
            Add("Activities", "Activity_ID=A2", "Activity_Type=Sample-Integrated Vertical Profile", "Location_ID=L1", "Medium=Biological",
                "Activity_Start_Date=2026-05-03", "Activity_Start_Time=14:00:00", "Activity_Start_Time_Zone=EST",
                "Activity_End_Date=2026-05-02", "Activity_End_Time=09:00:00", "Activity_End_Time_Zone=PST",
                "Activity_Depth=2", "Activity_Upper_Depth=1", "Activity_Depth_Unit=m", "Container_Size=1", "Boat_Speed_Unit=kn").
            Add("Activities", "Activity_ID=A3", "Activity_Type=Field Msr/Obs", "Location_ID=L1", "Medium_Subdivision=S",
                "Activity_End_Time=10:00:00", "Net_Surface_Area=2").Open()
        ' A1 has a result: no Custom16; its tissue result needs a tissue medium.
        Assert.DoesNotContain(116, TestDelivery.Codes(d, "Activities", 0))
        ' The medium Water does not suit A1's tissue result.
        Assert.True(Has(d, "Activities", 0, "Medium", EddErrors.ActivityMedium))
        Assert.True(Has(d, "Activities", 0, "Collection_Equipment_Name", EddErrors.ERR21))
        ' Custom20 is the same-region rule whose message is checked in
        ' ErrorMessageNamesTheRuleAndFallsBackToTheHost. EST paired with EDT passes it, and A2's
        ' EST paired with PST does not.
        Assert.False(Has(d, "Activities", 0, "Activity_End_Time_Zone", EddErrors.Custom20))
        Assert.Contains(116, TestDelivery.Codes(d, "Activities", 1))
        ' A2 is an integrated vertical profile with Activity_Depth 2 and Activity_Upper_Depth 1
        ' but no lower depth. Both lower-depth errors are expected, and Activity_Depth is expected
        ' to be flagged twice as well.
        Assert.True(Has(d, "Activities", 1, "Activity_Lower_Depth", EddErrors.ActivityDepthsIntgReq))
        Assert.True(Has(d, "Activities", 1, "Activity_Lower_Depth", EddErrors.ActivityLowerDepthReq))
        Assert.True(Has(d, "Activities", 1, "Activity_Depth", EddErrors.InvalidValue))
        Assert.True(Has(d, "Activities", 1, "Activity_Depth", EddErrors.ERR121))
        ' A2 has the medium Biological but no assemblage, no collection method and no
        ' Medium_Subdivision.
        Assert.True(Has(d, "Activities", 1, "Assemblage_Sampled_Name", EddErrors.ERR01))
        Assert.True(Has(d, "Activities", 1, "Collection_Method_ID", EddErrors.ERR22))
        Assert.True(Has(d, "Activities", 1, "Medium_Subdivision", EddErrors.ERR25))
        ' A2 ends at 09:00 on the day before it starts at 14:00, so its end date lies before its
        ' start.
        Assert.True(Has(d, "Activities", 1, "Activity_End_Date", EddErrors.Custom19))
        Assert.True(Has(d, "Activities", 1, "Activity_End_Time_Zone", EddErrors.Custom20))
        ' Container_Size is given without its unit and Boat_Speed_Unit without a speed, so each
        ' missing partner is required.
        Assert.True(Has(d, "Activities", 1, "Container_Size_Unit", EddErrors.ValueRequired))
        Assert.True(Has(d, "Activities", 1, "Boat_Speed", EddErrors.ValueRequired))
        ' A3 gives an end time with no zone and a Net_Surface_Area with no net. It also lacks
        ' Collection_Method_ID, yet unlike A2 it must not get ERR22.
        Assert.True(Has(d, "Activities", 2, "Activity_End_Time_Zone", EddErrors.RequiredDependent))
        Assert.True(Has(d, "Activities", 2, "Net_Type", EddErrors.ERR02))
        Assert.False(Has(d, "Activities", 2, "Collection_Method_ID", EddErrors.ERR22))
    End Sub

    <Fact>
    Public Sub ResultChecks()
        Dim d = New TestDelivery().
            Add("Activities", "Activity_ID=A1", "Activity_Type=Field Msr/Obs", "Location_ID=L", "Medium_Subdivision=S", "Medium=Water",
                "Activity_Start_Date=2026-05-02", "Activity_Start_Time=12:00:00").
            Add("Results", "Activity_ID=A1", "Characteristic_Name=Lead", "Filtered_Fraction=NA", "Result_Detection_Condition=Present Above Quantification Limit",
                "Result_Text=<0.5", "Analytical_Method_ID=200.8", "Analysis_Start_Date=2026-05-02", "Analysis_Start_Time=10:00:00", "Analysis_Start_Time_Zone=XYZ").
            Add("Results", "Activity_ID=A1", "Characteristic_Name=Nitrate", "Result_Detection_Condition=Not Detected", "Result_Text=<0.5", "Result_Unit=mg/L").
            Add("Results", "Activity_ID=A1", "Characteristic_Name=pH", "Result_Detection_Condition=Detected and Quantified", "Result_Text=0.4",
                "Method_Detection_Limit=5", "Lower_Quantification_Limit=2", "Upper_Quantification_Limit=9", "Result_Qualifier=ZZ", "Subject_Taxon=Salmo").
            Add("Results", "Activity_ID=A1", "Characteristic_Name=pH", "Result_Text=0.4", "Method_Detection_Limit=1", "Result_Qualifier=kj", "Result_Unit=u", "Result_Type=Actual").Open()
        ' Row 0, Lead, has Filtered_Fraction NA and a Present Above Quantification Limit condition
        ' beside the text "<0.5". Its analysis starts at 10:00 on the day of an activity that
        ' starts at 12:00, in the unknown zone XYZ.
        Assert.True(Has(d, "Results", 0, "Filtered_Fraction", EddErrors.FilteredFractionMustReported))
        Assert.True(Has(d, "Results", 0, "Result_Detection_Condition", EddErrors.ERR29))
        ' ERR37 is expected on Upper_Quantification_Limit although row 0 gives no upper limit at
        ' all.
        Assert.True(Has(d, "Results", 0, "Upper_Quantification_Limit", EddErrors.ERR37))
        Assert.True(Has(d, "Results", 0, "Analysis_Start_Time_Zone", EddErrors.NotInLookup))
        Assert.True(Has(d, "Results", 0, "Analysis_Start_Date", EddErrors.Custom15))
        ' The "<0.5" text under a Present condition is kept exactly as given.
        Assert.Equal("<0.5", TestDelivery.DataRows(d, "Results")(0)("Result_Text"))
        ' "<0.5" with a Not Detected condition is rewritten into the detection limit.
        Dim nitrate = TestDelivery.DataRows(d, "Results")(1)
        Assert.True(nitrate.IsNull("Result_Text"))
        Assert.Equal("0.5", nitrate("Method_Detection_Limit"))
        ' After the rewrite, the nitrate row still has no method and no speciation, and both are
        ' expected to be flagged.
        Assert.True(Has(d, "Results", 1, "Analytical_Method_ID", EddErrors.AnalyticalMethodRequired))
        Assert.True(Has(d, "Results", 1, "Method_Speciation", EddErrors.SpeciationRequired))
        ' Row 2 carries the qualifier ZZ, a detection limit of 5 above a lower quantification
        ' limit of 2, and a result of 0.4, which lies below both limits. That gives Custom17 and
        ' Custom18 on the detection limit.
        Assert.True(Has(d, "Results", 2, "Result_Qualifier", EddErrors.InvalidValue))
        Assert.True(Has(d, "Results", 2, "Method_Detection_Limit", EddErrors.Custom17))
        Assert.True(Has(d, "Results", 2, "Method_Detection_Limit", EddErrors.Custom18))
        ' Within the upper limit does not clear the error of being below the lower limits.
        Assert.True(Has(d, "Results", 2, "Result_Text", EddErrors.Custom18))
        ' The pH row has no Result_Unit, which is expected to raise both ERR125 and ValueRequired.
        ' Its Subject_Taxon without a Biological_Intent is expected to raise Custom7.
        Assert.True(Has(d, "Results", 2, "Result_Unit", EddErrors.ERR125))
        Assert.True(Has(d, "Results", 2, "Result_Unit", EddErrors.ValueRequired))
        Assert.True(Has(d, "Results", 2, "Biological_Intent", EddErrors.Custom7))
        ' Below the detection limit is allowed with a K, KJ or U qualifier, in any case.
        Assert.False(Has(d, "Results", 3, "Result_Text", EddErrors.Custom18))
    End Sub

    ''' <summary>
    ''' The delivery has one organization, one location and two activities. Only A1 has a
    ''' Location_ID, and A9 exists only as a reference.
    ''' </summary>
    <Fact>
    Public Sub SiteMetricIndexAndFileChecks()
        Dim d = New TestDelivery().
            Add("Organization", "Organization_ID=ORG1").
            Add("Locations", "Org_Code=ORG1", "Location_ID=L1").
            Add("Activities", "Org_Code=ORG1", "Activity_ID=A1", "Location_ID=L1").
            Add("Activities", "Org_Code=ORG1", "Activity_ID=A2").
            Add("ActivitySites", "Activity_ID=A1", "Latitude=42", "Longitude=-73", "Lat_Lon_Method=GPS", "Lat_Lon_Datum=NAD83").
            Add("ActivitySites", "Activity_ID=A2", "Latitude=42", "Lat_Lon_Method=Interpolation Map").
            Add("ActivitySites", "Activity_ID=A9", "Elevation=100").
            Add("Indices", "Bio_Habitat_Index_ID=IDX1", "Resource_Title_Name=Report").
            Add("Metrics", "Activity_ID=A1", "Metric_ID=IBI", "Metric_Value=5", "Metric_Value_Unit=score", "Index_ID=idx1").
            Add("Metrics", "Activity_ID=A1", "Metric_ID=EPT", "Metric_Value_Unit=score", "Index_ID=IDX9").
            Add("Files", "Org_Code=ORG1", "File_Name_or_Resource_ID=a.pdf", "File_Type=.pdf", "Place_Type=Location_ID", "Place_Code=L1").
            Add("Files", "Org_Code=ORG1", "File_Name_or_Resource_ID=b.pdf", "Place_Type=Organization_ID", "Place_Code=ORG1").
            Add("Files", "Org_Code=ORG1", "File_Name_or_Resource_ID=c.doc", "File_Type=.doc", "Place_Type=Activity_ID", "Place_Code=A9").Open()
        ' A1's site has latitude, longitude, the GPS method and a datum, and its activity has a
        ' location, so no column may be in error.
        Assert.Empty(TestDelivery.DataRows(d, "ActivitySites")(0).GetColumnsInError())
        ' A2's activity has no Location_ID. Its site also lacks Longitude and uses Interpolation
        ' Map without a map scale.
        Assert.True(Has(d, "ActivitySites", 1, "Activity_ID", EddErrors.ActivityLocationRequired))
        Assert.True(Has(d, "ActivitySites", 1, "Longitude", EddErrors.ValueRequired))
        Assert.True(Has(d, "ActivitySites", 1, "Lat_Lon_Method", EddErrors.ERR124))
        Assert.True(Has(d, "ActivitySites", 1, "Source_Map_Scale_Numeric", EddErrors.ERR06))
        ' No activity row is A9, so the site's Activity_ID fails the reference, and its Elevation
        ' lacks a unit.
        Assert.True(Has(d, "ActivitySites", 2, "Activity_ID", EddErrors.TableReact2))
        Assert.True(Has(d, "ActivitySites", 2, "Elevation_Unit", EddErrors.ValueRequired))
        ' Index IDX1 names a resource title but no file.
        Assert.True(Has(d, "Indices", 0, "File_Name_or_Resource_ID", EddErrors.RequiredPublicationLiteratureReference))
        ' Metric 0's idx1 differs from IDX1 only in case and raises nothing, so the index match is
        ' expected to ignore case. Metric 1 names IDX9, which no index has, and the Metric_ID EPT
        ' without a Metric_Value.
        Assert.Empty(TestDelivery.DataRows(d, "Metrics")(0).GetColumnsInError())
        Assert.True(Has(d, "Metrics", 1, "Metric_ID", EddErrors.ValueNotAllowed))
        Assert.True(Has(d, "Metrics", 1, "Index_ID", EddErrors.TableReact2))
        Assert.True(Has(d, "Metrics", 1, "Metric_Value", EddErrors.ValueRequired))
        ' Files row 1 has no File_Type and still passes. Row 2 places c.doc under A9, which is no
        ' activity, and its .doc type fails the lookup where row 0's .pdf passed.
        Assert.Empty(TestDelivery.DataRows(d, "Files")(0).GetColumnsInError())
        Assert.Empty(TestDelivery.DataRows(d, "Files")(1).GetColumnsInError())
        Assert.True(Has(d, "Files", 2, "Place_Code", EddErrors.ERR65))
        Assert.True(Has(d, "Files", 2, "File_Type", EddErrors.NotInLookup))
    End Sub

    ''' <summary>
    ''' Codes the handler covers get its own text. DuplicateKey must give exactly what a plain
    ''' EddCustomHandler gives.
    ''' </summary>
    <Fact>
    Public Sub ErrorMessageNamesTheRuleAndFallsBackToTheHost()
        Dim handler As New ALLAFENHandler()
        Assert.Equal("Activity_End_Time_Zone must be in the same geographic region as Activity_Start_Time_Zone.", handler.ErrorMessage(EddErrors.Custom20))
        Assert.Equal("If Activities.Medium='Biological' or 'Tissue', then Subject_Taxon is required.", handler.ErrorMessage(EddErrors.SubjectTaxonMedium))
        Assert.Equal(New EddCustomHandler().ErrorMessage(EddErrors.DuplicateKey), handler.ErrorMessage(EddErrors.DuplicateKey))
    End Sub

    ''' <summary>
    ''' Both Pb rows become Lead and then share activity, name, date and time. The second is moved
    ''' one second on and its missing zone becomes GMT. The Odor (text) row has its text moved into
    ''' the comment. The Color (text) row already reads See Remark and is left alone.
    ''' </summary>
    <Fact>
    Public Sub AfterDataLoadRemapsMovesTextAndMovesDuplicateTimes()
        Dim d = New TestDelivery().
            Add("Results", "Activity_ID=A1", "Characteristic_Name=Pb", "Analysis_Start_Date=2026-05-02", "Analysis_Start_Time=10:00:00", "Analysis_Start_Time_Zone=EST").
            Add("Results", "Activity_ID=A1", "Characteristic_Name=Pb", "Analysis_Start_Date=2026-05-02", "Analysis_Start_Time=10:00:00").
            Add("Results", "Activity_ID=A1", "Characteristic_Name=Odor (text)", "Result_Text=sweet", "Result_Comment=note").
            Add("Results", "Activity_ID=A1", "Characteristic_Name=Color (text)", "Result_Text=See Remark").Open()
        Dim rows = TestDelivery.DataRows(d, "Results")
        Assert.Equal("Lead", rows(0)("Characteristic_Name"))
        Assert.Equal("10:00:00", rows(0)("Analysis_Start_Time"))
        Assert.Equal("10:00:01", rows(1)("Analysis_Start_Time"))
        Assert.Equal("GMT", rows(1)("Analysis_Start_Time_Zone"))
        ' The original text "sweet" goes in front of the comment "note", joined by a carriage
        ' return and line feed, and Result_Text becomes the fixed "See Remark for TEXT".
        Assert.Equal("See Remark for TEXT", rows(2)("Result_Text"))
        Assert.Equal("sweet" & vbCrLf & "note", rows(2)("Result_Comment"))
        ' A text already equal to See Remark stays, and nothing is copied into the empty comment.
        Assert.Equal("See Remark", rows(3)("Result_Text"))
        Assert.True(rows(3).IsNull("Result_Comment"))
    End Sub

    ''' <summary>
    ''' The two pH rows are exact duplicates before the load finishes. The Lead and Pb rows differ
    ''' only in the name until Pb is remapped.
    ''' </summary>
    <Fact>
    Public Sub DuplicateKeysAreCheckedAgainOnTheValuesAfterTheAfterLoad()
        Dim d = New TestDelivery().
            Add("Results", "Activity_ID=A1", "Characteristic_Name=pH", "Analysis_Start_Date=2026-05-02", "Analysis_Start_Time=10:00:00").
            Add("Results", "Activity_ID=A1", "Characteristic_Name=pH", "Analysis_Start_Date=2026-05-02", "Analysis_Start_Time=10:00:00").
            Add("Results", "Activity_ID=A1", "Characteristic_Name=Lead", "Analysis_Start_Date=2026-05-02", "Analysis_Start_Time=11:00:00").
            Add("Results", "Activity_ID=A1", "Characteristic_Name=Pb", "Analysis_Start_Date=2026-05-02", "Analysis_Start_Time=11:00:00").Open()
        ' The second pH row moved to 10:00:01 is no longer a duplicate; Pb remapped to Lead is one.
        Assert.DoesNotContain(64, TestDelivery.Codes(d, "Results", 1))
        Assert.Contains(64, TestDelivery.Codes(d, "Results", 3))
    End Sub

    ''' <summary>
    ''' Only A2 lacks a result, so only it should carry code 116, even though the Results rows come
    ''' after both activities.
    ''' </summary>
    <Fact>
    Public Sub ActivityWithoutResultsIsFlaggedWhenOpenedBeforeThem()
        Dim d = New TestDelivery().
            Add("Activities", "Activity_ID=A1", "Activity_Type=Field Msr/Obs").
            Add("Activities", "Activity_ID=A2", "Activity_Type=Field Msr/Obs").
            Add("Results", "Activity_ID=A1", "Characteristic_Name=pH").Open()
        Assert.DoesNotContain(116, TestDelivery.Codes(d, "Activities", 0))
        Assert.Contains(116, TestDelivery.Codes(d, "Activities", 1))
    End Sub

    <Fact>
    Public Sub UnknownTimeZoneIsMarkedNotCompared()
        Dim d = New TestDelivery().
            Add("Activities", "Activity_ID=A1", "Activity_Start_Time_Zone=EST", "Activity_End_Time_Zone=XYZ").
            Add("Activities", "Activity_ID=A2", "Activity_Start_Time_Zone=XYZ", "Activity_End_Time_Zone=EST").Open()
        ' A1's end zone XYZ gets exactly one code, 69. Being unknown, it is not also compared with
        ' the start zone EST.
        Assert.Equal({69}, TestDelivery.Codes(d, "Activities", 0, "Activity_End_Time_Zone"))
        ' With the start zone unknown, A2's known end zone EST is not compared either.
        Assert.True(Has(d, "Activities", 1, "Activity_Start_Time_Zone", EddErrors.NotInLookup))
        Assert.False(Has(d, "Activities", 1, "Activity_End_Time_Zone", EddErrors.Custom20))
    End Sub

    ''' <summary>
    ''' Start 09:00 and end 10:00 fall on the same day in a year far ahead. The end follows the
    ''' start, so neither end column may get Custom15 merely for lying past today.
    ''' </summary>
    <Fact>
    Public Sub ActivityEndDateAfterTodayIsNotBeforeItsStart()
        Dim d = New TestDelivery().
            Add("Activities", "Activity_ID=A1", "Activity_Start_Date=2099-05-01", "Activity_Start_Time=09:00:00",
                "Activity_End_Date=2099-05-01", "Activity_End_Time=10:00:00").
            Add("Results", "Activity_ID=A1", "Characteristic_Name=pH").Open()
        Assert.False(Has(d, "Activities", 0, "Activity_End_Date", EddErrors.Custom15))
        Assert.False(Has(d, "Activities", 0, "Activity_End_Time", EddErrors.Custom15))
    End Sub

    ''' <summary>
    ''' Rows 0 and 2 share activity, name, date and 10:00:05, though with zones EST and CST, and row
    ''' 1 holds 10:00:20 in the same minute. Rows 3 and 4 are a pair whose time, soon, is no time.
    ''' </summary>
    <Fact>
    Public Sub DuplicateTimeMovesPastTheLatestInTheSameMinute()
        Dim d = New TestDelivery().
            Add("Results", "Activity_ID=A1", "Characteristic_Name=pH", "Analysis_Start_Date=2026-05-02", "Analysis_Start_Time=10:00:05", "Analysis_Start_Time_Zone=EST").
            Add("Results", "Activity_ID=A1", "Characteristic_Name=pH", "Analysis_Start_Date=2026-05-02", "Analysis_Start_Time=10:00:20").
            Add("Results", "Activity_ID=A1", "Characteristic_Name=pH", "Analysis_Start_Date=2026-05-02", "Analysis_Start_Time=10:00:05", "Analysis_Start_Time_Zone=CST").
            Add("Results", "Activity_ID=A2", "Characteristic_Name=pH", "Analysis_Start_Time=soon").
            Add("Results", "Activity_ID=A2", "Characteristic_Name=pH", "Analysis_Start_Time=soon").Open()
        Dim rows = TestDelivery.DataRows(d, "Results")
        ' 10:00:05 is taken and 10:00:20 is the latest time in the minute, so the moved row gets
        ' 10:00:20 plus one second, not 10:00:06.
        Assert.Equal("10:00:21", rows(2)("Analysis_Start_Time"))
        ' The moved row had its own zone, CST, and keeps it, unlike the zoneless row that got GMT
        ' in AfterDataLoadRemapsMovesTextAndMovesDuplicateTimes.
        Assert.Equal("CST", rows(2)("Analysis_Start_Time_Zone"))
        ' A time that does not parse is left as given, even on a duplicate.
        Assert.Equal("soon", rows(4)("Analysis_Start_Time"))
    End Sub

    <Fact>
    Public Sub RemapMatchesOneWqxRowLiterally()
        Dim d = New TestDelivery().Add("Results", "Activity_ID=A1").Open()
        Dim row = TestDelivery.DataRows(d, "Results")(0)
        Dim remap = d.Efd.package.Tables("rt_remap_detail")
        ' The rows are added to the package's remap table after Open. Each row holds, in order,
        ' WQX, the column, the value found, its replacement and A.
        remap.Rows.Add("WQX", "Result_Text", "O'Brien", "Obrien", "A")
        remap.Rows.Add("WQX", "Result_Text", "dup", "one", "A")
        remap.Rows.Add("WQX", "Result_Text", "dup", "two", "A")
        remap.Rows.Add("WQX", "Result_Unit", "%", "percent", "A")
        ' No row was added for Pb, so the Lead mapping must already be in the package's remap
        ' data.
        Assert.Equal("Lead", d.Handler.Remap("Pb", "Characteristic_Name", row, "chemical_name", Nothing))
        ' O'Brien and % are characters with meaning in DataTable filter syntax, an apostrophe that
        ' closes a string and a LIKE wildcard, yet both must match as written.
        Assert.Equal("Obrien", d.Handler.Remap("O'Brien", "Result_Text", row, "result_text", Nothing))
        Assert.Equal("percent", d.Handler.Remap("%", "Result_Unit", row, "result_unit", Nothing))
        ' dup has two targets, one and two, and with more than one match the value comes back
        ' unchanged.
        Assert.Equal("dup", d.Handler.Remap("dup", "Result_Text", row, "result_text", Nothing))
        ' The Pb mapping for Characteristic_Name does not carry over to Result_Text.
        Assert.Equal("Pb", d.Handler.Remap("Pb", "Result_Text", row, "result_text", Nothing))
        ' DBNull passes through as DBNull.
        Assert.Equal(DBNull.Value, d.Handler.Remap(DBNull.Value, "Result_Text", row, "result_text", Nothing))
    End Sub

    ''' <summary>
    ''' Writes a .csv file with a # line, a blank line, a data line with quoted fields, and a # copy
    ''' of that data line, then opens it as a delivery.
    ''' </summary>
    <Fact>
    Public Sub LoaderKeepsCommentRowsLinesAndSeparators()
        Dim folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim csv = Path.Combine(folder, "Projects.csv")
        File.WriteAllLines(csv, {"#Org_Code,Project_ID", "", "ORG1,""P,1"",""Say """"hi""""""", "#ORG1,P,1"})
        Dim d = Delivery.Open({csv})
        Dim rows = d.Efd.Tables("Projects").Rows
        ' The written text splits into five pieces, the four lines plus the empty tail after the
        ' last line break. The blank line and the tail are skipped, leaving three rows.
        Assert.Equal(3, rows.Count)
        ' The leading # line is loaded as a row like any other, and its first field is read as
        ' data.
        Assert.Equal("#Org_Code", rows(0)(0))
        ' The data line is the file's third line. The skipped blank line still counts, because the
        ' number comes from the line's position rather than the row count.
        Assert.Equal("3", rows(1)("line"))
        ' The quotes keep the comma inside P,1, and inside quotes a doubled quote gives one, so
        ' the third field becomes Say "hi".
        Assert.Equal("P,1", rows(1)("Project_ID"))
        Assert.Equal("Say ""hi""", rows(1)("Project_Name"))
        ' The data line has only three fields, so columns beyond them are DBNull.
        Assert.True(rows(1).IsNull("Project_Description"))
        ' The last row, a # copy of the data line, must carry no row error.
        Assert.Equal("", rows(2).RowError)
    End Sub
End Class

''' <summary>
''' Builds small text deliveries with TestDelivery, opens them with no database and commits them,
''' then checks the rows that reach target tables such as dt_location, dt_task, dt_sample, dt_test,
''' dt_result and dt_file. Every test goes through the Commit helper, which keys the committed
''' tables by name and lists their rows in the order the commit wrote them, so assertions can pick
''' rows by position. Sample and test ids are asserted as counters starting at 1. File ids are
''' asserted as -1, except in the last test, which opens against a new database file so that real
''' file ids are allocated.
''' </summary>
Public Class CommitTests
    ''' <summary>Commits the delivery; the rows of each target table by name.</summary>
    Private Shared Function Commit(ByVal delivery As TestDelivery) As Dictionary(Of String, List(Of DataRow))
        ' Open is called without a package, so no database sits behind the commit. ToDictionary
        ' throws if two committed tables share a TableName, and each row list keeps the table's
        ' own row order.
        Return delivery.Open().Commit().ToDictionary(Function(t) t.TableName, Function(t) t.Rows.Cast(Of DataRow)().ToList())
    End Function

    ''' <summary>
    ''' In the first location, ALBANY is matched and comes back as Albany. public_latitude falls
    ''' back to Latitude because no Public_Latitude is given, while public_longitude takes
    ''' Public_Longitude over Longitude. The description moves to remark_2, and loc_desc is set to
    ''' See Remark_2.
    ''' </summary>
    <Fact>
    Public Sub LocationsTakeCountyNamePublicCoordinatesAndDescriptionRemark()
        Dim t = Commit(New TestDelivery().
            Add("Locations", "Org_Code=ORG1", "Location_ID=P_L1", "Latitude=42.65", "Longitude=-73.75", "Public_Longitude=-73.8", "State_Code=NY", "County_Code=ALBANY", "Location_Description=Below the bridge").
            Add("Locations", "Org_Code=ORG1", "Location_ID=P_L2", "Latitude=40.4", "Longitude=-79.9", "State_Code=PA", "County_Code=Nowhere", "Drainage_Area=12", "Drainage_Area_Unit=km2"))
        Dim l = t("dt_location")
        Assert.Equal({"Albany", "42.65", "-73.8", "See Remark_2", "Below the bridge"}, {"county_code", "public_latitude", "public_longitude", "loc_desc", "remark_2"}.Select(Function(c) l(0)(c).ToString()))
        ' A county that matches nothing is kept as written, both coordinates are copied to the
        ' public columns, and with no description loc_desc is empty.
        Assert.Equal({"Nowhere", "40.4", "-79.9", ""}, {"county_code", "public_latitude", "public_longitude", "loc_desc"}.Select(Function(c) l(1)(c).ToString()))
        ' Drainage_Area and its unit become one dt_location_parameter row whose items run location
        ' id, parameter name, value and unit.
        Assert.Equal({"P_L2", "Drainage_Area", "12", "km2"}, t("dt_location_parameter")(0).ItemArray.Select(Function(v) v.ToString()))
        ' dt_well is still committed as an empty table, so looking it up in the dictionary does
        ' not throw.
        Assert.Empty(t("dt_well"))
    End Sub

    <Fact>
    Public Sub ProjectsGiveTasksAndTheirParameters()
        Dim t = Commit(New TestDelivery().
            Add("Projects", "Org_Code=ORG1", "Project_ID=PRJ1", "Project_Name=Survey", "QAPP_Summary=Plan A", "Contact=Ann"))
        ' Project_ID and Project_Name fill the task's code and name.
        Assert.Equal({"PRJ1", "Survey"}, {t("dt_task")(0)("task_code"), t("dt_task")(0)("task_name")})
        ' Each other filled project column becomes one dt_task_parameter row holding the column
        ' name as code and its value.
        Assert.Equal({"QAPP_Summary=Plan A", "Contact=Ann"}, t("dt_task_parameter").Select(Function(r) r("param_code") & "=" & r("param_value")))
    End Sub

    <Fact>
    Public Sub SamplesTakeDatesDepthsAndBiologicalSample()
        Dim t = Commit(New TestDelivery().
            Add("Activities", "Org_Code=ORG1", "Activity_ID=A1", "Medium=Water", "Activity_Start_Date=2026-05-01", "Activity_Start_Time=09:30:00", "Activity_End_Date=2026-05-02", "Activity_Upper_Depth=1", "Activity_Lower_Depth=3", "Activity_Sampler=Bo").
            Add("Activities", "Org_Code=ORG1", "Activity_ID=A2", "Medium=Biological", "Activity_Depth=2", "Activity_Lower_Depth=9", "Net_Type=Plankton Net"))
        Dim s = t("dt_sample")
        ' Samples are numbered from 1, in activity order.
        Assert.Equal({1, 2}, s.Select(Function(r) CInt(r("sample_id"))))
        ' Start date and start time combine into one DateTime, and an end date with no end time
        ' gives midnight of that day.
        Assert.Equal({New DateTime(2026, 5, 1, 9, 30, 0), New DateTime(2026, 5, 2)}, {s(0)("sample_date"), s(0)("sample_end_date")})
        ' For the first sample, upper and lower depths fill start and end. Where Activity_Depth is
        ' given, it becomes the start depth and Activity_Lower_Depth is not used, so the second
        ' sample's end depth is empty.
        Assert.Equal({"1", "3", "2", ""}, {s(0)("start_depth"), s(0)("end_depth"), s(1)("start_depth"), s(1)("end_depth")}.Select(Function(v) v.ToString()))
        ' An activity with no start date gets DateTime.MinValue rather than a null.
        Assert.Equal(DateTime.MinValue, s(1)("sample_date"))
        ' Only the water activity yields a dt_field_sample row with its sampler, while the
        ' biological activity yields a dt_biological_sample row with its net type.
        Assert.Equal({"1 Bo"}, t("dt_field_sample").Select(Function(r) r("sample_id") & " " & r("sampler")))
        Assert.Equal({"2 Plankton Net"}, t("dt_biological_sample").Select(Function(r) r("sample_id") & " " & r("net_type")))
    End Sub

    <Fact>
    Public Sub TestsAndResultsTakeIdsColumnNumbersFlagsValuesLimitsAndContainers()
        ' A0 takes sample 1, so every test and result below belongs to sample 2.
        Dim t = Commit(New TestDelivery().
            Add("Activities", "Org_Code=ORG1", "Activity_ID=A0", "Medium=Water").
            Add("Activities", "Org_Code=ORG1", "Activity_ID=A1", "Medium=Water", "Location_ID=P_L1", "Container_Type=Bottle", "Chemical_Preservative=HNO3").
            Add("Results", "Org_Code=ORG1", "Activity_ID=A1", "Characteristic_Name=Lead", "Result_Detection_Condition=Detected and Quantified", "Result_Text=5.2", "Analytical_Method_ID=200.8", "Weight_Basis=Dry").
            Add("Results", "Org_Code=ORG1", "Activity_ID=A1", "Characteristic_Name=Nitrate", "Result_Detection_Condition=Detected and Quantified", "Result_Text=7", "Analytical_Method_ID=200.8", "Weight_Basis=Wet").
            Add("Results", "Org_Code=ORG1", "Activity_ID=A1", "Characteristic_Name=pH", "Result_Detection_Condition=Not Detected", "Result_Text=Trace", "Method_Detection_Limit=0.5", "Result_Unit=mg/L",
                "DetectionQuantitationLimitTypeName=LQL", "DetectionQuantitationLimitMeasureValue=0.1", "DetectionQuantitationLimitMeasureUnitCode=ug/L", "CAS_rn=PH"))
        Dim tests = t("dt_test")
        ' Weight basis Dry gives column number 1 and Wet gives 2 here. The result with no weight
        ' basis gets NA.
        Assert.Equal({"2 1", "2 2", "2 NA"}, tests.Select(Function(r) r("sample_id") & " " & r("column_number")))
        ' The third result has no Analytical_Method_ID and gets QUABEVIK_Unspecified. Its
        ' container type and preservative come from its activity, A1.
        Assert.Equal({"QUABEVIK_Unspecified", "Bottle", "HNO3"}, {tests(2)("analytic_method"), tests(2)("container_type"), tests(2)("preservative")})
        Dim results = t("dt_result")
        ' The three results differ in their test fields, so each gets its own test, and the
        ' results point to the tests in the same order.
        Assert.Equal(tests.Select(Function(r) r("test_id")), results.Select(Function(r) r("test_id")))
        ' Detected and Quantified gives Y, and Not Detected gives N.
        Assert.Equal({"Y", "Y", "N"}, results.Select(Function(r) r("detect_flag")))
        ' The not-detected result has the non-numeric text Trace and is stored as 0.001 in
        ' result_numeric.
        Assert.Equal({"5.2", "7", "0.001"}, results.Select(Function(r) r("result_numeric").ToString()))
        ' The method detection limit, the DetectionQuantitationLimit value and unit, and CAS_rn
        ' all land on the result row. sys_loc_code comes from the activity's Location_ID.
        Assert.Equal({"0.5", "0.1", "ug/L", "PH", "Y", "P_L1"}, {"method_detection_limit", "quantitation_limit", "detection_limit_unit", "cas_rn", "reportable_result", "sys_loc_code"}.Select(Function(c) results(2)(c).ToString()))
    End Sub

    <Fact>
    Public Sub FilesTakeIdsTypesAndPlaceCodes()
        Dim t = Commit(New TestDelivery().
            Add("Activities", "Org_Code=ORG1", "Activity_ID=A1").
            Add("Results", "Org_Code=ORG1", "Activity_ID=A1", "Characteristic_Name=Lead", "Result_Detection_Condition=Detected and Quantified", "Result_Text=5", "File_Name_or_Resource_ID=ref.pdf", "Resource_Title_Name=Ref", "Result_File_Name=chart.v2.png").
            Add("Indices", "Org_Code=ORG1", "Location_ID=P_L1", "Index_ID=IBI", "File_Name_or_Resource_ID=idx.doc").
            Add("Files", "Org_Code=ORG1", "File_Name_or_Resource_ID=site.pdf", "File_Type=.pdf", "Place_Type=Location_ID", "Place_Code=P_L1"))
        Dim f = t("dt_file")
        ' Rows come first from the Files table, then from the index, then from the results. Result
        ' files take their type from the text after the last dot, so chart.v2.png gives .png,
        ' while the index file, with no File_Type, has an empty type. The index place code joins
        ' Location_ID and Index_ID with a dot, and both result files share one place code that
        ' starts with sample id 1.
        Assert.Equal({"site.pdf .pdf P_L1", "idx.doc  P_L1.IBI", "ref.pdf .pdf 1.7439-92-1", "chart.v2.png .png 1.7439-92-1"}, f.Select(Function(r) r("file_name") & " " & r("file_type") & " " & r("place_code")))
        ' Without a database CreateFileID takes its catch branch; GetFileID repeats its last id.
        Assert.Equal({-1, -1, -1, -1}, f.Select(Function(r) CInt(r("file_id"))))
    End Sub

    <Fact>
    Public Sub ATestAlreadyInDtTestIsReused()
        Dim t = Commit(New TestDelivery().
            Add("Activities", "Org_Code=ORG1", "Activity_ID=A1").
            Add("Results", "Org_Code=ORG1", "Activity_ID=A1", "Characteristic_Name=Lead", "Result_Text=5", "Weight_Basis=Dry").
            Add("Results", "Org_Code=ORG1", "Activity_ID=A1", "Characteristic_Name=Nitrate", "Result_Text=6", "Weight_Basis=Dry"))
        ' Both results are Dry on the same sample and set no other test fields, so the second
        ' reuses the first result's test instead of adding a row.
        Assert.Equal({"1 1"}, t("dt_test").Select(Function(r) r("test_id") & " " & r("column_number")))
        ' Both results therefore carry test_id 1.
        Assert.Equal({1, 1}, t("dt_result").Select(Function(r) CInt(r("test_id"))))
    End Sub

    <Fact>
    Public Sub AnUnknownActivityGivesSampleIdMinusOne()
        Dim t = Commit(New TestDelivery().
            Add("Activities", "Org_Code=ORG1", "Activity_ID=A1", "Medium=Biological").
            Add("Results", "Org_Code=ORG1", "Activity_ID=A9", "Characteristic_Name=Count", "Result_Text=3", "Subject_Taxon=Salmo trutta"))
        ' A9 matches no activity, so the test takes sample_id -1.
        Assert.Equal(-1, t("dt_test")(0)("sample_id"))
        ' With no sample there is no location for sys_loc_code.
        Assert.True(t("dt_result")(0).IsNull("sys_loc_code"))
        ' No biological result is written, even though Subject_Taxon is given and a biological
        ' activity exists under another id.
        Assert.Empty(t("dt_biological_result"))
    End Sub

    <Fact>
    Public Sub AStatisticalBasisIsCutToTenCharacters()
        Dim t = Commit(New TestDelivery().
            Add("Activities", "Org_Code=ORG1", "Activity_ID=A1").
            Add("Results", "Org_Code=ORG1", "Activity_ID=A1", "Characteristic_Name=Lead", "Result_Text=5", "Statistical_Basis=Mean of five readings"))
        ' Mean of five readings has 21 characters, and test_type keeps only the first 10.
        Assert.Equal("Mean of fi", t("dt_test")(0)("test_type"))
        ' The result is matched to its test using the cut value, so the two ids agree.
        Assert.Equal(t("dt_test")(0)("test_id"), t("dt_result")(0)("test_id"))
    End Sub

    <Fact>
    Public Sub ARemappedFractionFindsItsTest()
        Dim t = Commit(New TestDelivery().
            Add("Activities", "Org_Code=ORG1", "Activity_ID=A1").
            Add("Results", "Org_Code=ORG1", "Activity_ID=A1", "Characteristic_Name=Lead", "Result_Text=5", "Filtered_Fraction=Dissolved"))
        ' Dissolved is stored as D, and the next assertion shows the result still finds that test.
        Assert.Equal("D", t("dt_test")(0)("fraction"))
        Assert.Equal(t("dt_test")(0)("test_id"), t("dt_result")(0)("test_id"))
    End Sub

    <Fact>
    Public Sub AResultFileTakesItsOwnRowsFileId()
        ' Opening against a new database file lets CreateFileID allocate real ids instead of -1.
        Dim f = New TestDelivery().
            Add("Activities", "Org_Code=ORG1", "Activity_ID=A1").
            Add("Results", "Org_Code=ORG1", "Activity_ID=A1", "Characteristic_Name=Lead", "Result_Text=5", "File_Name_or_Resource_ID=ref1.pdf", "Result_File_Name=r1.png").
            Add("Results", "Org_Code=ORG1", "Activity_ID=A1", "Characteristic_Name=Nitrate", "Result_Text=6", "File_Name_or_Resource_ID=ref2.pdf", "Result_File_Name=r2.png").
            Open(Delivery.PackageWithDatabase(Path.Combine(Path.GetTempPath(), "allafen-" & Guid.NewGuid().ToString("N") & ".db"))).Commit().
            First(Function(t) t.TableName = "dt_file").Rows.Cast(Of DataRow)().ToDictionary(Function(r) r("file_name").ToString(), Function(r) CInt(r("file_id")))
        ' Each result file shares the id of the File_Name_or_Resource_ID on its own row.
        Assert.Equal({f("ref1.pdf"), f("ref2.pdf")}, {f("r1.png"), f("r2.png")})
        ' The two rows name different reference files, so they get different ids.
        Assert.NotEqual(f("ref1.pdf"), f("ref2.pdf"))
    End Sub
End Class

Imports EarthSoft.EDP

Public Class GridTests
    ''' <summary>An edp that records the cells the handler asks to re-check.</summary>
    Public Class RecordingEdp
        ''' <summary>
        ''' Holds column keys in the order AfterCellUpdate was called, one per cell the handler
        ''' re-checks.
        ''' </summary>
        Public ReadOnly Keys As New List(Of String)

        Public Sub AfterCellUpdate(ByVal sender As Object, ByVal cell As GridCell)
            Keys.Add(cell.Column.Key)
        End Sub
    End Class

    ''' <summary>
    ''' Reads the error text set on one column and parses it through EddError into its numeric
    ''' codes.
    ''' </summary>
    Private Shared Function Codes(ByVal row As DataRow, ByVal column As String) As IList(Of Integer)
        Return New EddError(row.GetColumnError(column), Nothing).Codes
    End Function

    <Fact>
    Public Sub LocationsEditOfStateRechecksCounty()
        Dim d = New TestDelivery().Add("Locations", "Org_Code=ORG1", "Park_Code=PARK", "Location_ID=PARK_L1", "State_Code=PA", "County_Code=Kings").Open()
        Dim row = TestDelivery.DataRows(d, "Locations")(0)
        ' Kings is not among PA's counties here, so County_Code starts with code 17.
        Assert.Contains(17, Codes(row, "County_Code"))
        Dim grid As New EddGrid(d.Efd)
        ' grid.Update sets the value and also runs the re-check, so County_Code is checked again
        ' against NY and code 17 goes.
        grid.Update(grid.Cell(row, "State_Code"), "NY")
        Assert.Equal("NY", row("State_Code"))
        Assert.DoesNotContain(17, Codes(row, "County_Code"))
    End Sub

    <Fact>
    Public Sub ActivitiesEditOfPreparationMethodMarksPreservativesOnlyAfterCellUpdate()
        Dim d = New TestDelivery().Add("Activities", "Org_Code=ORG1", "Project_ID=P1", "Activity_ID=A1").Open()
        Dim row = TestDelivery.DataRows(d, "Activities")(0)
        Dim grid As New EddGrid(d.Efd)
        Dim cell = grid.Cell(row, "Preparation_Method_ID")
        ' Setting Value directly does not run the handler, so no preservative is re-checked yet.
        cell.Value = "PM1"
        Assert.DoesNotContain(5, Codes(row, "Chemical_Preservative"))
        ' Calling the handler by hand re-checks both preservative columns, which then carry code
        ' 5.
        d.Handler.Grid_AfterCellUpdate(grid, New CellEventArgs(cell), grid.Edp)
        Assert.Contains(5, Codes(row, "Chemical_Preservative"))
        Assert.Contains(5, Codes(row, "Thermal_Preservative"))
    End Sub

    <Fact>
    Public Sub ResultsEditOfCharacteristicMarksConditionOnlyAfterCellUpdate()
        Dim d = New TestDelivery().Add("Results", "Org_Code=ORG1", "Activity_ID=A1", "Characteristic_Name=Habitat (Choice List)",
                                       "Result_Detection_Condition=Detected and Quantified", "Result_Text=<0.5").Open()
        Dim row = TestDelivery.DataRows(d, "Results")(0)
        Dim grid As New EddGrid(d.Efd)
        Dim cell = grid.Cell(row, "Characteristic_Name")
        ' Changing the characteristic through Value alone leaves the detection condition unchecked
        ' until the handler call below adds code 29.
        cell.Value = "Lead"
        Assert.DoesNotContain(29, Codes(row, "Result_Detection_Condition"))
        d.Handler.Grid_AfterCellUpdate(grid, New CellEventArgs(cell), grid.Edp)
        Assert.Contains(29, Codes(row, "Result_Detection_Condition"))
    End Sub

    <Fact>
    Public Sub EditOfAZoneMarksItsLookupBeforeTheHandlersChecks()
        Dim d = New TestDelivery().Add("Activities", "Activity_ID=A1", "Activity_Start_Time=09:00:00", "Activity_Start_Time_Zone=EST",
                                       "Activity_End_Time=10:00:00", "Activity_End_Time_Zone=EDT").Open()
        Dim row = TestDelivery.DataRows(d, "Activities")(0)
        Dim grid As New EddGrid(d.Efd)
        ' An unknown zone fails the lookup and carries 69 alone, with no code from the handler's
        ' own check on top.
        grid.Update(grid.Cell(row, "Activity_End_Time_Zone"), "XYZ")
        Assert.Equal({69}, Codes(row, "Activity_End_Time_Zone"))
        ' PST passes the lookup, so 69 goes and the handler's check leaves 120 as the only code.
        grid.Update(grid.Cell(row, "Activity_End_Time_Zone"), "PST")
        Assert.Equal({120}, Codes(row, "Activity_End_Time_Zone"))
    End Sub

    <Fact>
    Public Sub ActivitySitesEditOfActivityToAnExistingOneClearsTheMissingParent()
        ' The ActivitySites row names A9, which no activity has, so it starts with code 206.
        Dim d = New TestDelivery().Add("Activities", "Activity_ID=A1", "Location_ID=L1").Add("ActivitySites", "Activity_ID=A9").Open()
        Dim row = TestDelivery.DataRows(d, "ActivitySites")(0)
        Assert.Contains(206, Codes(row, "Activity_ID"))
        Dim grid As New EddGrid(d.Efd)
        ' Pointing the row at A1, an existing activity, clears 206.
        grid.Update(grid.Cell(row, "Activity_ID"), "A1")
        Assert.DoesNotContain(206, Codes(row, "Activity_ID"))
    End Sub

    <Fact>
    Public Sub CountyListFollowsTheState()
        Dim d = New TestDelivery().Add("Locations", "Org_Code=ORG1", "Park_Code=PARK", "Location_ID=PARK_L1").Open()
        Dim row = TestDelivery.DataRows(d, "Locations")(0)
        Dim grid As New EddGrid(d.Efd)
        Dim county = grid.Cell(row, "County_Code")
        ' This is a function so the list is read again after each DropDown, which rebuilds the
        ' column's value list.
        Dim offered = Function() county.Column.ValueList.Datasource.Cast(Of DataRowView)().Select(Function(v) v("county_name").ToString()).ToList()
        grid.Update(grid.Cell(row, "State_Code"), "PA")
        grid.DropDown(county)
        ' With PA set, only PA's two counties are offered.
        Assert.Equal({"Adams", "Allegheny"}, offered())
        grid.Update(grid.Cell(row, "State_Code"), Nothing)
        grid.DropDown(county)
        ' With no state, counties of every state are offered, in the order asserted.
        Assert.Equal({"Albany", "Kings", "Adams", "Allegheny"}, offered())
    End Sub

    <Fact>
    Public Sub AfterCellUpdateRoutesEachTableToItsRefresh()
        Dim d = New TestDelivery().
            Add("Indices", "Org_Code=ORG1").Add("Locations", "Org_Code=ORG1").Add("Activities", "Org_Code=ORG1").
            Add("ActivitySites", "Org_Code=ORG1").Add("Metrics", "Org_Code=ORG1").Add("Results", "Org_Code=ORG1").
            Add("Files", "Org_Code=ORG1").Open()
        Dim grid As New EddGrid(d.Efd)
        ' A fresh RecordingEdp is made for each call, so each result lists only the cells that one
        ' update re-checks.
        Dim recheck = Function(table As String, column As String)
                          Dim edp As New RecordingEdp()
                          Dim cell = grid.Cell(TestDelivery.DataRows(d, table)(0), column)
                          d.Handler.Grid_AfterCellUpdate(grid, New CellEventArgs(cell), edp)
                          Return String.Join(",", edp.Keys)
                      End Function
        ' For a Resource_Date edit, Indices re-checks three columns in this order, the edited
        ' column among them.
        Assert.Equal("Resource_Title_Name,File_Name_or_Resource_ID,Resource_Date", recheck("Indices", "Resource_Date"))
        Assert.Equal("County_Code", recheck("Locations", "State_Code"))
        Assert.Equal("Container_Size_Unit", recheck("Activities", "Container_Size"))
        Assert.Equal("Lat_Lon_Datum", recheck("ActivitySites", "Lat_Lon_Datum"))
        Assert.Equal("Metric_Value_Unit", recheck("Metrics", "Metric_Value"))
        Assert.Equal("Result_Depth_Height_Measure_Unit", recheck("Results", "Result_Depth_Height_Measure"))
        ' Changing Place_Type re-checks Place_Code, because the code is looked up under the type.
        Assert.Equal("Place_Code", recheck("Files", "Place_Type"))
        ' A column no refresh lists re-checks nothing.
        Assert.Equal("", recheck("Locations", "Location_Name"))
    End Sub

    <Fact>
    Public Sub RefreshThatThrowsIsSwallowed()
        Dim d = New TestDelivery().Add("Locations", "Org_Code=ORG1", "State_Code=PA").Open()
        Dim row = TestDelivery.DataRows(d, "Locations")(0)
        Dim grid As New EddGrid(d.Efd)
        Dim cell = grid.Cell(row, "State_Code")
        ' Value is set directly so that only the handler call below runs the refresh.
        cell.Value = "NY"
        ' Without an edp the refresh fails on its first re-check; the edit stands.
        d.Handler.Grid_AfterCellUpdate(grid, New CellEventArgs(cell), Nothing)
        ' The handler returns without throwing, and the new value stays on the row.
        Assert.Equal("NY", row("State_Code"))
    End Sub
End Class

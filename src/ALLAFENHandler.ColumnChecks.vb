' Validates cells of an EDD as they are edited. Column-change handlers read the changed column's
' ordinal and call one or more ERRnn rule methods. Each rule re-reads the cells it needs from the
' whole row and calls AddError or RemoveError on specific cells, so it both raises and clears its
' flag and gives the same result no matter how often it runs. Editing either side of a dependent
' pair therefore re-evaluates the pair. A row-change handler and a routine that moves a duplicate
' row's time forward by one second round out the file.
Option Explicit On
Option Strict On
Imports System.Data.OleDb
Imports System.Text.RegularExpressions
Imports EarthSoft.Common.Resources
Imports EarthSoft.Data
Imports EarthSoft.EDP
Imports EarthSoft.EDP.Checks
Imports ICSharpCode
Imports System.Text
Imports System.Data.SqlClient
Imports log4net

Partial Public Class ALLAFENHandler
    Inherits EddCustomHandler

    ''' <summary>
    ''' Site column changes are routed by ordinal, named by the ActivitySites_ layout. Moving a
    ''' column in the format sends its edits to the wrong checks.
    ''' </summary>
    Private Sub CheckActivitySites(sender As Object, e As Data.DataColumnChangeEventArgs)
        Select Case e.Column.Ordinal
            Case ActivitySites_.Activity_ID
                ERR62(e)
            Case ActivitySites_.Lat_Lon_Method
                ERR08(e)
                ERR21(e)
                ERR88(e)
            Case ActivitySites_.Lat_Lon_Datum
                ERR21(e)
                ERR88(e)
            ' Latitude and Longitude share three rules: ERR18 keeps the two coordinates paired,
            ' and ERR21 requires method and datum once both are present.
            Case ActivitySites_.Latitude, ActivitySites_.Longitude
                ERR18(e)
                ERR21(e)
                ERR88(e)
            Case ActivitySites_.Source_Map_Scale_Numeric
                ERR08(e)
            ' ERR05 is given the value and unit column names. An edit to either column of the pair
            ' re-checks both directions.
            Case ActivitySites_.Lat_Lon_Accuracy, ActivitySites_.Lat_Lon_Accuracy_Unit
                ERR05(e, "Lat_Lon_Accuracy", "Lat_Lon_Accuracy_Unit")
                ERR88(e)
            Case ActivitySites_.Elevation_Accuracy, ActivitySites_.Elevation_Accuracy_Unit
                ERR05(e, "Elevation_Accuracy", "Elevation_Accuracy_Unit")
                ERR86(e)
            ' Any of the four elevation columns runs ERR09, so clearing Elevation also withdraws
            ' the three "required" flags it raised.
            Case ActivitySites_.Elevation, ActivitySites_.Elevation_Unit, ActivitySites_.Elevation_Method, ActivitySites_.Elevation_Datum
                ERR09(e)
                ERR86(e)
        End Select
    End Sub

    ''' <summary>
    ''' Dispatches metric-row edits by ordinal, in the same way as CheckActivitySites, using the
    ''' Metrics_ layout.
    ''' </summary>
    Private Sub CheckActMetric(sender As Object, e As Data.DataColumnChangeEventArgs)
        Select Case e.Column.Ordinal
            Case Metrics_.Index_ID
                ERR52(e)
            Case Metrics_.Metric_ID
                ERR06(e)
            ' Value and unit are re-checked as a pair by ERR05 whichever of the two was edited.
            Case Metrics_.Metric_Value, Metrics_.Metric_Value_Unit
                ERR05(e, "Metric_Value", "Metric_Value_Unit")
            Case Metrics_.File_Name_or_Resource_ID, Metrics_.Resource_Date, Metrics_.Resource_Title_Name
                ERR58(e)
        End Select
    End Sub

    ''' <summary>
    ''' Dispatches result-row edits through three consecutive Select Case blocks on the same
    ''' ordinal. Each block is evaluated, so a column listed in more than one block would trigger
    ''' every matching branch in order.
    ''' </summary>
    Private Sub CheckResult(sender As Object, e As Data.DataColumnChangeEventArgs)
        Dim ord As Integer
        ord = e.Column.Ordinal

        ' Columns picked out by IsBiologicalResult get ERR45 before any per-column dispatch. This
        ' is independent of the explicit ERR45 call under Biological_Intent.
        If IsBiologicalResult(ord) Then
            ERR45(e)
        End If
        Select Case ord
            Case Results_.Activity_ID
                ERR48(e)
                ERR55(e)
                ERR65(e)
                ERR92(e)
                ' A change to Activity_ID rechecks both date and time pairs.
                ERR79(e, "Analysis_Start_Date", "Analysis_Start_Time", SampleResultRelation)
                ' The second pair of date and time columns is checked against the same
                ' SampleResultRelation passed for the analysis pair.
                ERR79(e, "Lab_Sample_Preparation_Start_Date", "Lab_Sample_Preparation_Start_Time", SampleResultRelation)
            Case Results_.Analysis_Start_Date
                ERR79(e, e.Column.ColumnName, "Analysis_Start_Time", SampleResultRelation) 'To bind time values from all fields
            Case Results_.Analysis_Start_Time
                ERR77(e)
                ERR79(e, "Analysis_Start_Date", e.Column.ColumnName, SampleResultRelation) 'To bind date values from all fields
            Case Results_.Analysis_Start_Time_Zone
                ERR77(e)
            Case Results_.Biological_Intent
                ERR29(e)
                ERR45(e)
                ERR46(e)
                ERR47(e)
                ERR48(e)
                ERR93(e)
            Case Results_.Characteristic_Name
                ERR46(e)
                ERR47(e)
                ERR54(e)
                ERR59(e)
                ERR90(e)
                ERR91(e)
            Case Results_.Data_Logger_Line_Name
                ERR65(e)
            ' Each of the three frequency-class groups has its own pair of rules. Editing any of a
            ' group's four columns re-runs only that group's pair.
            Case Results_.Frequency_Class_Descriptor_1, Results_.Frequency_Class_Bounds_Unit_1, Results_.Frequency_Class_Lower_Bound_1, Results_.Frequency_Class_Upper_Bound_1
                ERR30(e)
                ERR33(e)
            Case Results_.Frequency_Class_Descriptor_2, Results_.Frequency_Class_Bounds_Unit_2, Results_.Frequency_Class_Lower_Bound_2, Results_.Frequency_Class_Upper_Bound_2
                ERR31(e)
                ERR34(e)
            Case Results_.Frequency_Class_Descriptor_3, Results_.Frequency_Class_Bounds_Unit_3, Results_.Frequency_Class_Lower_Bound_3, Results_.Frequency_Class_Upper_Bound_3
                ERR32(e)
                ERR35(e)
            ' The unit column re-checks only the value/unit pairing. Editing the count or weight
            ' itself also runs ERR29.
            Case Results_.Group_Summary_Count_or_Weight_Unit
                ERR05(e, "Group_Summary_Count_or_Weight", "Group_Summary_Count_or_Weight_Unit")
            Case Results_.Group_Summary_Count_or_Weight
                ERR05(e, "Group_Summary_Count_or_Weight", "Group_Summary_Count_or_Weight_Unit")
                ERR29(e)
            Case Results_.Lab_Sample_Preparation_Start_Date
                ERR79(e, e.Column.ColumnName, "Lab_Sample_Preparation_Start_Time", SampleResultRelation) 'To bind time values from all fields
            Case Results_.Lab_Sample_Preparation_Start_Time
                ERR41(e)
                ERR79(e, "Lab_Sample_Preparation_Start_Date", e.Column.ColumnName, SampleResultRelation) 'To bind date values from all fields
            Case Results_.Lab_Sample_Preparation_Start_Time_Zone
                ERR41(e)
        End Select

        ' Detection- and quantification-limit columns are grouped here. Result_Detection_Condition
        ' and Result_Text, in the next block, re-run several of the same limit rules.
        Select Case ord
            Case Results_.Limit_Comment
                ERR68(e)
            Case Results_.Method_Detection_Limit
                ERR68(e)
                ERR69(e)
                ERR73(e)
                ERR81(e)
                ERR82(e)
                ERR89(e)
            Case Results_.Lower_Quantification_Limit
                ERR68(e)
                ERR71(e)
                ERR75(e)
                ERR81(e)
                ERR82(e)
                ERR89(e)
            Case Results_.Upper_Quantification_Limit
                ERR68(e)
                ERR70(e)
                ERR74(e)
                ERR81(e)
                ERR82(e)
                ERR89(e)
            Case Results_.File_Name_or_Resource_ID, Results_.Resource_Date, Results_.Resource_Title_Name
                ERR58(e)
        End Select

        ' Result_Detection_Condition fans out to every limit rule, because a change of condition
        ' can change what each limit column must hold.
        Select Case ord
            Case Results_.Analytical_Method_ID
                ERR55(e)
                ERR90(e)
            Case Results_.Result_Detection_Condition
                ERR22(e)
                ERR69(e)
                ERR70(e)
                ERR71(e)
                ERR73(e)
                ERR74(e)
                ERR75(e)
                ERR89(e)
            Case Results_.Result_Depth_Height_Measure, Results_.Result_Depth_Height_Measure_Unit
                ERR05(e, "Result_Depth_Height_Measure", "Result_Depth_Height_Measure_Unit")
            Case Results_.Result_Qualifier
                ' Qualifier codes go through resultChecker first, then ERR82, which is also called
                ' when any limit column or Result_Text changes.
                resultChecker.VerifyQualifiers(e)
                ERR82(e)
            ' Unit and type feed ERR24's numeric-result requirement, so editing either
            ' re-evaluates it.
            Case Results_.Result_Unit, Results_.Result_Type
                ERR24(e)
                ERR89(e)
            Case Results_.Result_Text
                ERR22(e)
                ERR24(e)
                ERR54(e)
                ERR69(e)
                ERR70(e)
                ERR71(e)
                ERR82(e)
            Case Results_.Filtered_Fraction
                ERR64(e)
                ERR59(e)
            Case Results_.Tissue_Anatomy
                ERR48(e)
            Case Results_.Method_Speciation
                ERR91(e)
            Case Results_.Subject_Taxon
                ERR92(e)
            Case Results_.Biological_Individual_ID
                ERR93(e)
        End Select
    End Sub

    ''' <summary>
    ''' Runs ERR80 on the whole row after every row change. e.Action is not examined, so every kind
    ''' of change takes this path.
    ''' </summary>
    Private Sub Activities_RowChanged(sender As Object, e As Data.DataRowChangeEventArgs)
        ERR80(e.Row)
    End Sub

    ''' <summary>
    ''' Gives a row flagged as a duplicate a new time, one second after the latest matching row.
    ''' Matching rows are those whose primary-key values equal this row's and whose time falls in
    ''' the same hour and minute. The row's own line value is excluded from the search.
    ''' </summary>
    Private Sub UpdateDuplicateRowTime(table As EddTable, row As DataRow)
        ' _Err is shared state. Parse loads it from this row's RowError text, and Check then reads
        ' from it.
        _Err.Parse(row.RowError)

        ' The routine changes nothing unless the parsed row error includes code 64, cast to
        ' EddErrors.
        If _Err.Check(CType(64, EddErrors)) = True Then
            Dim timeColumn As String = String.Empty
            Dim cellFormat As String = String.Empty

            Dim errorAsDateTime As DateTime

            Dim i As Int32 = 0

            ' The filter begins by excluding rows whose line value equals this row's. Each key
            ' column then appends an "and" clause.
            Dim filterString As New Text.StringBuilder(String.Format("line <> '{0}'", row("line").ToString()))

            Dim match As DataRow()

            ' If more than one key column ends with "_time", timeColumn and cellFormat keep the
            ' values of the last one processed.
            For Each col As DataColumn In table.PrimaryKey
                If col.ColumnName.ToLower().EndsWith("_time") Then
                    timeColumn = col.ColumnName

                    ' The time text must parse as a DateTime. If it does not, the method returns
                    ' before any filter is run or any cell is changed.
                    If DateTime.TryParse(row(col).ToString(), errorAsDateTime) Then
                        cellFormat = CType(col, EddColumn).Format
                        ' A column format that is empty or has no colon is treated as unusable,
                        ' and the culture's short time pattern is used instead.
                        If cellFormat.Length = 0 OrElse cellFormat.LastIndexOf(":") < 0 Then
                            cellFormat = CurrentCulture.DateTimeFormat.ShortTimePattern
                        End If

                        ' Removing three characters from the last colon drops the seconds field.
                        ' For example, "h:mm:ss tt" has its last colon at index 4, so removing
                        ' ":ss" gives "h:mm tt".
                        If cellFormat.Contains(":ss") Then cellFormat = cellFormat.Remove(cellFormat.LastIndexOf(":"), 3)
                        ' This assumes " tt" is at the end of the pattern. "h:mm tt" loses its
                        ' last three characters and becomes "h:mm", so the comparison text holds
                        ' only hours and minutes.
                        If cellFormat.Contains(" tt") Then cellFormat = cellFormat.Remove(cellFormat.Length - 3, 3)

                        ' The like clause with a trailing % matches any stored time with the same
                        ' hour and minute. For example, 10:15 matches "10:15:00" and "10:15:42".
                        Dim dateString As String = String.Format("and {0} like '{1}%' ", col.ColumnName, errorAsDateTime.ToString(cellFormat))

                        filterString.Append(dateString)
                    Else
                        ' Leaving on an unparseable time also skips the rest of the key columns,
                        ' so no partial filter is ever used.
                        Return
                    End If

                Else
                    ' A null key is matched with "is null", because an equality test against an
                    ' empty string would not select null cells.
                    If row.IsNull(col) Then
                        filterString.Append(String.Format("and {0} is null ", col.ColumnName))
                    Else
                        ' Single quotes are doubled so that a key value containing an apostrophe
                        ' does not end the filter's string literal.
                        filterString.Append(String.Format("and {0} = '{1}' ", col.ColumnName, row(col).ToString().Replace("'", "''")))
                    End If
                End If
            Next col

            ' table.Select evaluates the filter against the rows currently in the table.
            match = table.Select(filterString.ToString())

            ' Both values are set only when a time key was found and parsed, so a table with no
            ' "_time" key column leaves the row unchanged.
            If Not String.IsNullOrEmpty(timeColumn) AndAlso Not String.IsNullOrEmpty(cellFormat) Then
                ' Two or more other matches mean later seconds may already be taken, so the loop
                ' looks for the highest one.
                If match.Length > 1 Then
                    Dim latestTime As DateTime = errorAsDateTime
                    Dim matchAsTime As DateTime

                    ' The like filter has already fixed hour and minute, so comparing Second is
                    ' enough to rank the matches. For example, with this row at 10:15:00 and
                    ' matches at 10:15:00 and 10:15:01, latestTime becomes 10:15:01.
                    For Each r As DataRow In match
                        If DateTime.TryParse(CStr(r(timeColumn)), matchAsTime) _
                            AndAlso matchAsTime.TimeOfDay >= errorAsDateTime.TimeOfDay _
                            AndAlso matchAsTime.Second > latestTime.Second Then

                            latestTime = matchAsTime
                        End If
                    Next r

                    ' The new time is one second past the latest match, written as 24-hour text.
                    ' In the example above it is "10:15:02".
                    row(timeColumn) = latestTime.AddSeconds(1).ToString("HH:mm:ss")

                    ' The zone column is found by appending "_Zone" to the time column's name. It
                    ' is filled with "GMT" only when it is null, so an existing zone is kept.
                    If IsDBNull(row(timeColumn & "_Zone")) Then
                        row(timeColumn & "_Zone") = "GMT"
                    End If
                Else
                    ' With zero or one other match, the row's own time is simply moved one second
                    ' later.
                    row(timeColumn) = errorAsDateTime.AddSeconds(1).ToString("HH:mm:ss")

                    If IsDBNull(row(timeColumn & "_Zone")) Then
                        row(timeColumn & "_Zone") = "GMT"
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only Org_Code, Place_Type and Place_Code trigger ERR63.
    ''' </summary>
    Private Sub CheckFiles(sender As Object, e As DataColumnChangeEventArgs)
        Select Case e.Column.Ordinal
            Case Files_.Org_Code, Files_.Place_Type, Files_.Place_Code
                ERR63(e)
        End Select
    End Sub

    Private Sub ERR02(e As DataColumnChangeEventArgs)
        '        If Activity_Depth is not null and something is entered in Activity_Upper_Depth or Activity_Lower_Depth
        '   Then all filled fields (Activity_Depth, Activity_Upper_Depth, Activity_Lower_Depth) should return error message.

        With e.Row
            ' Values are compared as ToString() against String.Empty, so DBNull and an empty
            ' string both count as not filled.
            If Not (.Item("Activity_Depth").ToString() = String.Empty) AndAlso _
                ((.Item("Activity_Upper_Depth").ToString() <> String.Empty) OrElse _
                 (.Item("Activity_Lower_Depth").ToString() <> String.Empty)) Then
                ' Activity_Depth is flagged whenever it conflicts with either range column. Each
                ' range column is flagged only if it is filled itself.
                AddError(e.Row, e.Row.Table.Columns("Activity_Depth"), EddErrors.InvalidValue)

                If .Item("Activity_Upper_Depth").ToString() <> String.Empty Then
                    AddError(e.Row, e.Row.Table.Columns("Activity_Upper_Depth"), EddErrors.InvalidValue)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Activity_Upper_Depth"), EddErrors.InvalidValue)
                End If

                If .Item("Activity_Lower_Depth").ToString() <> String.Empty Then
                    AddError(e.Row, e.Row.Table.Columns("Activity_Lower_Depth"), EddErrors.InvalidValue)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Activity_Lower_Depth"), EddErrors.InvalidValue)
                End If
            Else
                ' With no conflict, all three flags are cleared, including any left over from an
                ' earlier conflicting edit.
                RemoveError(e.Row, e.Row.Table.Columns("Activity_Depth"), EddErrors.InvalidValue)
                RemoveError(e.Row, e.Row.Table.Columns("Activity_Upper_Depth"), EddErrors.InvalidValue)
                RemoveError(e.Row, e.Row.Table.Columns("Activity_Lower_Depth"), EddErrors.InvalidValue)
            End If
        End With
    End Sub

    Private Sub ERR03(e As DataColumnChangeEventArgs)
        '        If Net_Type and Collection_Equipment_Name are both filled in but the Net_Type value does not match any of the Equipment_Type_Desc
        '   for the corresponding Equipment_Type in the rt_equipment_type lookup table then an error message is generated.

        With e.Row
            ' The lookup is done only when both columns are filled. If either is empty, the flag
            ' on Collection_Equipment_Name is cleared.
            If (Not .IsNull("Net_Type")) AndAlso Not .IsNull("Collection_Equipment_Name") Then
                Dim rt_equipment_type_check As Data.DataTable = FormatDefinition.package.Tables("rt_equipment_type")

                ' Collection_Equipment_Name is matched against equipment_type and Net_Type against
                ' equipment_type_desc, with quotes doubled for the filter. Zero matching rows
                ' means the pair is not valid.
                If rt_equipment_type_check.Select(String.Format("equipment_type='{0}' and equipment_type_desc='{1}'", .Item("Collection_Equipment_Name").ToString().Replace("'", "''"), .Item("Net_Type").ToString().Replace("'", "''"))).Length = 0 Then
                    AddError(e.Row, e.Row.Table.Columns("Collection_Equipment_Name"), EddErrors.ERR21)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Collection_Equipment_Name"), EddErrors.ERR21)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Collection_Equipment_Name"), EddErrors.ERR21)
            End If
        End With
    End Sub

    Private Sub ERR04(e As DataColumnChangeEventArgs)
        '        Site data requirement:
        '   if County_Code field has a value filled in but State_Code field is empty then error message is displayed
        '   if something is filled only in state_Code field then no error message is generated

        With e.Row
            ' Only State_Code is ever flagged here. An empty County_Code never produces this
            ' error.
            If .IsNull("State_Code") AndAlso Not .IsNull("County_Code") Then
                AddError(e.Row, e.Row.Table.Columns("State_Code"), EddErrors.ValueRequired)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("State_Code"), EddErrors.ValueRequired)
            End If
        End With
    End Sub
    Private Sub ERR05(e As DataColumnChangeEventArgs, valueColumn As String, unitColumn As String)
        '   if a value exists for *_Measure_* then *_Measure_Unit_* no value, error message is generated
        '   The inverse is an error too

        With e.Row
            ' The first test flags a missing value when a unit is present. The second flags a
            ' missing unit when a value is present. For example, a value of 5 with no unit flags
            ' only the unit column.
            If .IsNull(valueColumn) AndAlso Not .IsNull(unitColumn) Then
                AddError(e.Row, e.Row.Table.Columns(valueColumn), EddErrors.ValueRequired)
            Else
                RemoveError(e.Row, e.Row.Table.Columns(valueColumn), EddErrors.ValueRequired)
            End If

            ' Each column's flag is set or cleared on its own, so fixing one side clears only that
            ' side's error.
            If .IsNull(unitColumn) AndAlso Not .IsNull(valueColumn) Then
                AddError(e.Row, e.Row.Table.Columns(unitColumn), EddErrors.ValueRequired)
            Else
                RemoveError(e.Row, e.Row.Table.Columns(unitColumn), EddErrors.ValueRequired)
            End If
        End With
    End Sub

    Private Sub ERR85(e As DataColumnChangeEventArgs)

        With e.Row
            ' The depth combination is judged only when Activity_Depth_Unit is filled. When the
            ' unit is null, the empty Else leaves the ERR121 flags as they are.
            If Not .IsNull("Activity_Depth_Unit") Then

                ' With a unit set, the accepted combinations are a full range with no single depth
                ' (this branch) or a single depth with no range (the next branch).
                If .IsNull("Activity_Depth") AndAlso Not .IsNull("Activity_Lower_Depth") AndAlso Not .IsNull("Activity_Upper_Depth") Then

                    RemoveError(e.Row, e.Row.Table.Columns("Activity_Depth"), EddErrors.ERR121)
                    RemoveError(e.Row, e.Row.Table.Columns("Activity_Upper_Depth"), EddErrors.ERR121)
                    RemoveError(e.Row, e.Row.Table.Columns("Activity_Lower_Depth"), EddErrors.ERR121)

                ElseIf Not .IsNull("Activity_Depth") AndAlso .IsNull("Activity_Upper_Depth") AndAlso .IsNull("Activity_Lower_Depth") Then

                    ' A single depth with neither range bound is the second accepted combination,
                    ' and all three flags are cleared.
                    RemoveError(e.Row, e.Row.Table.Columns("Activity_Depth"), EddErrors.ERR121)
                    RemoveError(e.Row, e.Row.Table.Columns("Activity_Upper_Depth"), EddErrors.ERR121)
                    RemoveError(e.Row, e.Row.Table.Columns("Activity_Lower_Depth"), EddErrors.ERR121)

                Else

                    ' Every other combination flags all three columns. For example, Depth = 5 with
                    ' Upper = 2 lands here, and so do all three left empty.
                    AddError(e.Row, e.Row.Table.Columns("Activity_Depth"), EddErrors.ERR121)
                    AddError(e.Row, e.Row.Table.Columns("Activity_Upper_Depth"), EddErrors.ERR121)
                    AddError(e.Row, e.Row.Table.Columns("Activity_Lower_Depth"), EddErrors.ERR121)

                End If

            Else

            End If
        End With

    End Sub

    'CHECK WITH REMAP LOOKUP TABLE
    Private Sub ERR06(e As DataColumnChangeEventArgs)
        '       This error is used to validate the given Activity Metrics Name and Value against the values of the wq_metric.Measure_Name column.
        '       This check is also complicated due to the fact that there tend to be factors of magnitude differences in reporting. 

        With e.Row
            ' ValueNotAllowed is cleared for a null cell. It is also cleared when rt_remap_detail
            ' has an active WQX remap row whose external_field is this column's name and whose
            ' external_value is the cell text; any other value gets it. Quotes are doubled for the
            ' Select filter.
            If Not .IsNull(e.Column) AndAlso FormatDefinition.package.Tables("rt_remap_detail").Select(String.Format("external_field='{0}' and external_value='{1}' and remap_code='WQX' and status_flag='A'", e.Column.ColumnName, e.Row(e.Column).ToString().Replace("'", "''"))).Length = 0 Then
                ' Only Metric_ID edits reach this rule, through CheckActMetric.
                AddError(e.Row, e.Column, EddErrors.ValueNotAllowed)
            Else
                RemoveError(e.Row, e.Column, EddErrors.ValueNotAllowed)
            End If
        End With
    End Sub

    Private Sub ERR07(e As DataColumnChangeEventArgs)
        '        The following error is evoked if there is an entry in the Alternate_Location_ID or Alternate_Location_ID_Context field but not both.

        With e.Row
            ' The pair is addressed by position, as the Locations_ layout numbers it.
            If .IsNull(Locations_.Alternate_Location_ID) AndAlso Not .IsNull(Locations_.Alternate_Location_ID_Context) Then
                AddError(e.Row, e.Row.Table.Columns(Locations_.Alternate_Location_ID), EddErrors.ValueRequired)
            Else
                RemoveError(e.Row, e.Row.Table.Columns(Locations_.Alternate_Location_ID), EddErrors.ValueRequired)
            End If


            ' Same two-way pairing as ERR05, but for fixed columns addressed by ordinal rather
            ' than by name.
            If .IsNull(Locations_.Alternate_Location_ID_Context) AndAlso Not .IsNull(Locations_.Alternate_Location_ID) Then
                AddError(e.Row, e.Row.Table.Columns(Locations_.Alternate_Location_ID_Context), EddErrors.ValueRequired)
            Else
                RemoveError(e.Row, e.Row.Table.Columns(Locations_.Alternate_Location_ID_Context), EddErrors.ValueRequired)
            End If
        End With
    End Sub

    Private Sub ERR08(e As DataColumnChangeEventArgs)
        '        When Source_Map_Scale_Numeric
        '   is null but "Lat_Lon_Method" field value is "Interpolation Map" then error message is generated.

        With e.Row
            ' ToUpper makes the method comparison case-insensitive. A null Lat_Lon_Method gives
            ' empty text and never matches.
            If (.IsNull("Source_Map_Scale_Numeric")) AndAlso .Item("Lat_Lon_Method").ToString.ToUpper = "INTERPOLATION MAP" Then
                AddError(e.Row, e.Row.Table.Columns("Source_Map_Scale_Numeric"), EddErrors.ERR06)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Source_Map_Scale_Numeric"), EddErrors.ERR06)
            End If
        End With
    End Sub

    Private Sub ERR09(e As DataColumnChangeEventArgs)
        '        When something is filled in Elevation
        '   but one of these fields Elevation_Unit and/or Elevation_Method and/or Elevation_Datum
        '   is empty then it returns error message.

        With e.Row
            ' The three companion fields are required only while Elevation is filled. When it is
            ' empty, all three flags are cleared.
            If Not .IsNull("Elevation") Then
                If .IsNull("Elevation_Unit") Then
                    AddError(e.Row, e.Row.Table.Columns("Elevation_Unit"), EddErrors.ValueRequired)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Elevation_Unit"), EddErrors.ValueRequired)
                End If
                If .IsNull("Elevation_Method") Then
                    AddError(e.Row, e.Row.Table.Columns("Elevation_Method"), EddErrors.ValueRequired)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Elevation_Method"), EddErrors.ValueRequired)
                End If
                If .IsNull("Elevation_Datum") Then
                    AddError(e.Row, e.Row.Table.Columns("Elevation_Datum"), EddErrors.ValueRequired)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Elevation_Datum"), EddErrors.ValueRequired)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Elevation_Unit"), EddErrors.ValueRequired)
                RemoveError(e.Row, e.Row.Table.Columns("Elevation_Method"), EddErrors.ValueRequired)
                RemoveError(e.Row, e.Row.Table.Columns("Elevation_Datum"), EddErrors.ValueRequired)
            End If
        End With
    End Sub

    Private Sub ERR10(e As DataColumnChangeEventArgs)
        '        When Well_type field value is null but Aquifer_Name or Formation_Type values are entered, then this error is generated.

        With e.Row
            ' Only Well_Type is flagged. Aquifer_Name and Formation_Type themselves are never
            ' marked by this rule.
            If .IsNull("Well_Type") AndAlso (Not .IsNull("Aquifer_Name") OrElse Not .IsNull("Formation_Type")) Then
                AddError(e.Row, e.Row.Table.Columns("Well_Type"), EddErrors.ValueRequired)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Well_Type"), EddErrors.ValueRequired)
            End If
        End With
    End Sub

    Private Sub ERR11(e As DataColumnChangeEventArgs)
        '        If any of the the following fields: Preparation_Method_ID, Preparation_Method_ID_Context, Preparation_Method_Name, is filled then if any of the OTHER two fields are null it generates an error

        With e.Row

            ' Each of the three fields is flagged when it is empty while either of the other two
            ' is filled. For example, filling only Preparation_Method_Name flags ID and Context,
            ' not Name.
            If .IsNull("Preparation_Method_ID") AndAlso _
                (Not .IsNull("Preparation_Method_ID_Context") OrElse Not .IsNull("Preparation_Method_Name")) Then
                AddError(e.Row, e.Row.Table.Columns("Preparation_Method_ID"), EddErrors.ValueRequired)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Preparation_Method_ID"), EddErrors.ValueRequired)
            End If

            If .IsNull("Preparation_Method_ID_Context") AndAlso _
                (Not .IsNull("Preparation_Method_ID") OrElse Not .IsNull("Preparation_Method_Name")) Then
                AddError(e.Row, e.Row.Table.Columns("Preparation_Method_ID_Context"), EddErrors.ValueRequired)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Preparation_Method_ID_Context"), EddErrors.ValueRequired)
            End If

            If .IsNull("Preparation_Method_Name") AndAlso _
                (Not .IsNull("Preparation_Method_ID_Context") OrElse Not .IsNull("Preparation_Method_ID")) Then
                AddError(e.Row, e.Row.Table.Columns("Preparation_Method_Name"), EddErrors.ValueRequired)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Preparation_Method_Name"), EddErrors.ValueRequired)
            End If

        End With
    End Sub

    Private Sub ERR16(e As DataColumnChangeEventArgs)
        '        if Preparation_Method_ID field is filled but Container_Type or Container_Color or Transport_Storage_Description is empty then an error message is generated.

        With e.Row
            ' A filled Preparation_Method_ID makes each container field required on its own. Each
            ' empty one is flagged, and each filled one is cleared.
            If Not .IsNull("Preparation_Method_ID") Then
                If .IsNull("Container_Type") Then
                    AddError(e.Row, e.Row.Table.Columns("Container_Type"), EddErrors.ValueRequired)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Container_Type"), EddErrors.ValueRequired)
                End If

                If .IsNull("Container_Color") Then
                    AddError(e.Row, e.Row.Table.Columns("Container_Color"), EddErrors.ValueRequired)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Container_Color"), EddErrors.ValueRequired)
                End If

                If .IsNull("Transport_Storage_Description") Then
                    AddError(e.Row, e.Row.Table.Columns("Transport_Storage_Description"), EddErrors.ValueRequired)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Transport_Storage_Description"), EddErrors.ValueRequired)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Container_Type"), EddErrors.ValueRequired)
                RemoveError(e.Row, e.Row.Table.Columns("Container_Color"), EddErrors.ValueRequired)
                RemoveError(e.Row, e.Row.Table.Columns("Transport_Storage_Description"), EddErrors.ValueRequired)
            End If
        End With
    End Sub

    Private Sub ERR17(e As DataColumnChangeEventArgs)
        '        if Preparation_Method_ID field is filled but Chemical_Preservative and Thermal_Preservative are both empty then an error message is generated.

        With e.Row
            If Not .IsNull("Preparation_Method_ID") Then
                ' Only both preservatives empty is an error, and then both are flagged. Filling
                ' either one clears both.
                If .IsNull("Chemical_Preservative") AndAlso _
                    .IsNull("Thermal_Preservative") Then
                    AddError(e.Row, e.Row.Table.Columns("Chemical_Preservative"), EddErrors.ERR05)
                    AddError(e.Row, e.Row.Table.Columns("Thermal_Preservative"), EddErrors.ERR05)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Chemical_Preservative"), EddErrors.ERR05)
                    RemoveError(e.Row, e.Row.Table.Columns("Thermal_Preservative"), EddErrors.ERR05)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Chemical_Preservative"), EddErrors.ERR05)
                RemoveError(e.Row, e.Row.Table.Columns("Thermal_Preservative"), EddErrors.ERR05)
            End If
        End With
    End Sub

    Private Sub ERR18(e As DataColumnChangeEventArgs)
        '        When latitude is empty , but Longitude value is present then error is displayed

        With e.Row
            ' Symmetric pair: whichever coordinate is missing is flagged, and the present one is
            ' cleared.
            If .IsNull("Latitude") AndAlso Not .IsNull("Longitude") Then
                AddError(e.Row, e.Row.Table.Columns("Latitude"), EddErrors.ValueRequired)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Latitude"), EddErrors.ValueRequired)
            End If

            If .IsNull("Longitude") AndAlso Not .IsNull("Latitude") Then
                AddError(e.Row, e.Row.Table.Columns("Longitude"), EddErrors.ValueRequired)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Longitude"), EddErrors.ValueRequired)
            End If
        End With
    End Sub

    Private Sub ERR19(e As DataColumnChangeEventArgs)
        '        When Medium value is biological and Assemblage_Sampled_Name is null then error message is displayed.

        With e.Row
            ' ToString on a null Medium gives empty text, so a null Medium never raises this
            ' error.
            If .IsNull("Assemblage_Sampled_Name") AndAlso .Item("Medium").ToString().ToLower = "biological" Then
                AddError(e.Row, e.Row.Table.Columns("Assemblage_Sampled_Name"), EddErrors.ERR01)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Assemblage_Sampled_Name"), EddErrors.ERR01)
            End If
        End With
    End Sub

    Private Sub ERR20(e As DataColumnChangeEventArgs)
        '        It checks whether Collection_Method_ID is null and Activity_Type value contains the text sample.If this logical statement is true then error message is generated in Collection_Method_ID field.

        With e.Row
            ' A case-insensitive substring test is used, so any Activity_Type containing "sample"
            ' anywhere requires Collection_Method_ID.
            If .IsNull("Collection_Method_ID") AndAlso _
                .Item("Activity_Type").ToString().ToUpper().Contains("SAMPLE") Then
                AddError(e.Row, e.Row.Table.Columns("Collection_Method_ID"), EddErrors.ERR22)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Collection_Method_ID"), EddErrors.ERR22)
            End If
        End With
    End Sub

    Private Sub ERR21(e As DataColumnChangeEventArgs)
        'if Latitude and Longitude have a value but Lat_Lon_Method or Lat_Lon_Datum is empty then error message is generated

        With e.Row
            ' Method and datum are required only when both coordinates are present. A lone
            ' coordinate is left to ERR18.
            If Not .IsNull("Latitude") AndAlso Not .IsNull("Longitude") Then
                If .IsNull("Lat_Lon_Method") Then
                    AddError(e.Row, e.Row.Table.Columns("Lat_Lon_Method"), EddErrors.ValueRequired)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Lat_Lon_Method"), EddErrors.ValueRequired)
                End If

                If .IsNull("Lat_Lon_Datum") Then
                    AddError(e.Row, e.Row.Table.Columns("Lat_Lon_Datum"), EddErrors.ValueRequired)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Lat_Lon_Datum"), EddErrors.ValueRequired)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Lat_Lon_Method"), EddErrors.ValueRequired)
                RemoveError(e.Row, e.Row.Table.Columns("Lat_Lon_Datum"), EddErrors.ValueRequired)
            End If
        End With
    End Sub

    Private Sub ERR22(e As DataColumnChangeEventArgs)
        '        If Result_Detection_Condition is "Detected and Quantified" and Result_Text is null,
        '   or Result_Detection_Condition has another value and Result_Text is filled in, then error message is generated.

        With e.Row

            ' A null condition clears the Result_Text flag, whatever Result_Text holds.
            If Not .IsNull("Result_Detection_Condition") Then

                Dim isDandQ As Boolean = False

                Select Case .Item("Result_Detection_Condition").ToString.ToLower
                    Case "detected and quantified"
                        isDandQ = True
                    Case Else
                        'do nothing
                End Select

                ' Text is required for "detected and quantified" and forbidden for any other
                ' condition. For example, "Not Detected" with Result_Text = "0.5" is flagged.
                If .IsNull("Result_Text") AndAlso isDandQ Then
                    AddError(e.Row, e.Row.Table.Columns("Result_Text"), EddErrors.ERR07)
                ElseIf Not .IsNull("Result_Text") AndAlso Not isDandQ Then
                    AddError(e.Row, e.Row.Table.Columns("Result_Text"), EddErrors.ERR07)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Result_Text"), EddErrors.ERR07)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Result_Text"), EddErrors.ERR07)
            End If
        End With
    End Sub

    Private Sub ERR23(e As DataColumnChangeEventArgs)
        '        This error is evoked when data exists in any one of the following fields (Net_Type, Net_Surface_Area, Net_Surface_Area_Unit, Net_Mesh_Size or  Net_Mesh_Size_Unit) and all of the corresponding 4 fields do not have a value or one of the corresponding fields is null. In other words if at least one of these fields has a value then all 5 fields must have one.

        With e.Row
            ' Not binds tighter than OrElse, so each test reads: this field is empty and at least
            ' one of the other four is filled. For example, only Net_Mesh_Size filled flags the
            ' other four.
            If .IsNull("Net_Type") AndAlso (Not _
                (.IsNull("Net_Surface_Area") AndAlso _
                .IsNull("Net_Surface_Area_Unit") AndAlso _
                .IsNull("Net_Mesh_Size")) OrElse Not _
                .IsNull("Net_Mesh_Size_Unit")) Then

                AddError(e.Row, e.Row.Table.Columns("Net_Type"), EddErrors.ERR02)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Net_Type"), EddErrors.ERR02)
            End If

            If .IsNull("Net_Surface_Area") AndAlso (Not _
                (.IsNull("Net_Type") AndAlso _
                .IsNull("Net_Surface_Area_Unit") AndAlso _
                .IsNull("Net_Mesh_Size")) OrElse Not _
                .IsNull("Net_Mesh_Size_Unit")) Then

                AddError(e.Row, e.Row.Table.Columns("Net_Surface_Area"), EddErrors.ERR02)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Net_Surface_Area"), EddErrors.ERR02)
            End If

            If .IsNull("Net_Surface_Area_Unit") AndAlso (Not _
                (.IsNull("Net_Surface_Area") AndAlso _
                .IsNull("Net_Type") AndAlso _
                .IsNull("Net_Mesh_Size")) OrElse Not _
                .IsNull("Net_Mesh_Size_Unit")) Then


                AddError(e.Row, e.Row.Table.Columns("Net_Surface_Area_Unit"), EddErrors.ERR02)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Net_Surface_Area_Unit"), EddErrors.ERR02)
            End If

            If .IsNull("Net_Mesh_Size") AndAlso (Not _
                (.IsNull("Net_Surface_Area") AndAlso _
                .IsNull("Net_Surface_Area_Unit") AndAlso _
                .IsNull("Net_Type")) OrElse Not _
                .IsNull("Net_Mesh_Size_Unit")) Then

                AddError(e.Row, e.Row.Table.Columns("Net_Mesh_Size"), EddErrors.ERR02)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Net_Mesh_Size"), EddErrors.ERR02)
            End If

            If .IsNull("Net_Mesh_Size_Unit") AndAlso (Not _
                (.IsNull("Net_Surface_Area") AndAlso _
                .IsNull("Net_Surface_Area_Unit") AndAlso _
                .IsNull("Net_Mesh_Size")) OrElse Not _
                .IsNull("Net_Type")) Then

                AddError(e.Row, e.Row.Table.Columns("Net_Mesh_Size_Unit"), EddErrors.ERR02)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Net_Mesh_Size_Unit"), EddErrors.ERR02)
            End If
        End With
    End Sub

    Private Sub ERR24(e As DataColumnChangeEventArgs)
        '        ' If Result_Text contains a numeric value and Result_Unit or Result_Type is null then an error message is displayed
        ' If Characteristic_Name has text (choice list) in any format, do not require a result unit or result type

        With e.Row
            Dim tempResult_Text As Double
            ' Double.TryParse follows the current culture. Any numeric Result_Text makes unit and
            ' type required, and text that does not parse clears both.
            If Double.TryParse(.Item("Result_Text").ToString(), tempResult_Text) Then
                If .IsNull("Result_Unit") Then
                    AddError(e.Row, e.Row.Table.Columns("Result_Unit"), EddErrors.ValueRequired)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Result_Unit"), EddErrors.ValueRequired)
                End If
                If .IsNull("Result_Type") Then
                    AddError(e.Row, e.Row.Table.Columns("Result_Type"), EddErrors.ValueRequired)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Result_Type"), EddErrors.ValueRequired)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Result_Unit"), EddErrors.ValueRequired)
                RemoveError(e.Row, e.Row.Table.Columns("Result_Type"), EddErrors.ValueRequired)
            End If
            ' Trim removes surrounding spaces before the choice-list test.
            Dim charName As String = .Item("Characteristic_Name").ToString.Trim


            ' The pattern needs at least one character before "choice list", so "Choice List" on
            ' its own does not match. This clearing must come after the numeric block, so that a
            ' choice-list characteristic ends without the flags even when its result is numeric.
            If Regex.IsMatch(charName, ".+(?i)(\(?choice list\)?)") Then 'match examples "depth category choice list", "depth (choice list)"
                RemoveError(e.Row, e.Row.Table.Columns("Result_Unit"), EddErrors.ValueRequired)
                RemoveError(e.Row, e.Row.Table.Columns("Result_Type"), EddErrors.ValueRequired)
            End If
        End With
    End Sub

End Class

' Cross-field validation rules for the rows of a loaded EDD. Each ERR method takes a column-change
' event, or for ERR80 a bare row, and tests a condition that spans several columns of that row. It
' then either adds or removes one EddErrors code on the affected columns through AddError and
' RemoveError. Because every branch either sets or clears the method's own code, running a check
' again after any edit brings that code in line with the row's current values. ERR79 keeps the
' parent activity row in the shared SampleActivityRow field between calls. ERR80 and ERR84 also
' read the sample relations, the rt_timezone lookup table and the _Err parser.
Imports EarthSoft.Common.NET
Imports EarthSoft.EDP
Imports ICSharpCode.SharpZipLib.Zip
Imports EarthSoft.Common.NET.EarthSoftException

Partial Public Class ALLAFENHandler
    Inherits EddCustomHandler

#Region " ERR Functions "

    ''' <summary>
    ''' Boat_Speed is needed only for horizontal tows. Net_Type is lower-cased before the compare,
    ''' so "NET/Horizontal Tow" matches. A null Net_Type renders as an empty string and never
    ''' matches, so Boat_Speed is then never flagged.
    ''' </summary>
    Private Sub ERR25(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            'Boat_Speed Required if Net_Type equals "NET/HORIZONTAL TOW"
            If .IsNull("Boat_Speed") AndAlso .Item("Net_Type").ToString().ToLower() = "net/horizontal tow" Then
                Me.AddError(e.Row, e.Row.Table.Columns("Boat_Speed"), EddErrors.Custom3)
            Else
                ' The Else branch clears Custom3 as soon as either Boat_Speed is filled or
                ' Net_Type changes, so an error raised by an earlier value does not linger.
                Me.RemoveError(e.Row, e.Row.Table.Columns("Boat_Speed"), EddErrors.Custom3)
            End If
        End With
    End Sub

    ''' <summary>
    ''' This is a one-way rule. Result_Status gets Custom6 when it is null while Result_Text holds
    ''' any value. A Result_Status without Result_Text is never flagged here.
    ''' </summary>
    Private Sub ERR26(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            'Result_Status Required if Result_Text present
            If .IsNull("Result_Status") AndAlso Not .IsNull("Result_Text") Then
                Me.AddError(e.Row, e.Row.Table.Columns("Result_Status"), EddErrors.Custom6)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Result_Status"), EddErrors.Custom6)
            End If
        End With
    End Sub

    ''' <summary>
    ''' The three collection-method columns form an all-or-none group, and each empty member is
    ''' flagged when either of the other two is filled. Example: only Collection_Method_Name is
    ''' filled, so Collection_Method_ID and Collection_Method_ID_Context get Custom6 while Name
    ''' itself stays clear. When all three are empty, all three are cleared.
    ''' </summary>
    Private Sub ERR27(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            'Collection_Method_ID Required if Collection_Method_ID_Context or Collection_Method_Name populated
            If .IsNull("Collection_Method_ID") AndAlso (Not .IsNull("Collection_Method_ID_Context") OrElse Not .IsNull("Collection_Method_Name")) Then
                Me.AddError(e.Row, e.Row.Table.Columns("Collection_Method_ID"), EddErrors.Custom6)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Collection_Method_ID"), EddErrors.Custom6)
            End If

            'Collection_Method_ID_Context Required if Collection_Method_ID or Collection_Method_Name populated
            If .IsNull("Collection_Method_ID_Context") AndAlso (Not .IsNull("Collection_Method_ID") OrElse Not .IsNull("Collection_Method_Name")) Then
                Me.AddError(e.Row, e.Row.Table.Columns("Collection_Method_ID_Context"), EddErrors.Custom6)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Collection_Method_ID_Context"), EddErrors.Custom6)
            End If

            'Collection_Method_Name Required if Collection_Method_ID or Collection_Method_ID_Context populated
            If .IsNull("Collection_Method_Name") AndAlso (Not .IsNull("Collection_Method_ID") OrElse Not .IsNull("Collection_Method_ID_Context")) Then
                Me.AddError(e.Row, e.Row.Table.Columns("Collection_Method_Name"), EddErrors.Custom6)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Collection_Method_Name"), EddErrors.Custom6)
            End If
        End With
    End Sub

    ''' <summary>
    ''' This is a one-way dependency. Collection_Equipment_Name is required once
    ''' Collection_Method_ID is set, but filling Collection_Equipment_Name alone raises nothing on
    ''' the method ID.
    ''' </summary>
    Private Sub ERR28(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            'Collection_Equipment_Name Required if Collection_Method_ID populated
            If .IsNull("Collection_Equipment_Name") AndAlso Not .IsNull("Collection_Method_ID") Then
                Me.AddError(e.Row, e.Row.Table.Columns("Collection_Equipment_Name"), EddErrors.Custom6)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Collection_Equipment_Name"), EddErrors.Custom6)
            End If
        End With
    End Sub

    ''' <summary>
    ''' The test reads the columns named by Results_.Biological_Intent and
    ''' Results_.Group_Summary_Count_or_Weight, not the columns named in the comment below. When the
    ''' intent, upper-cased, is "GROUP SUMMARY" and the count/weight is null, the error goes on the
    ''' count/weight column. Unlike most checks here, this one uses the general Required code rather
    ''' than a Custom code.
    ''' </summary>
    Private Sub ERR29(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            'Reporting_Level required if Lab_Sample_Prep equals "GROUP SUMMARY"
            If .Item(Results_.Biological_Intent).ToString().ToUpper = "GROUP SUMMARY" AndAlso .IsNull(Results_.Group_Summary_Count_or_Weight) Then
                Me.AddError(e.Row, e.Row.Table.Columns(Results_.Group_Summary_Count_or_Weight), EddErrors.Required)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Group_Summary_Count_or_Weight), EddErrors.Required)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Acts when Frequency_Class_Descriptor_1 is populated. With it null, Custom6 is cleared from
    ''' its unit and bounds.
    ''' </summary>
    Private Sub ERR30(ByVal e As DataColumnChangeEventArgs)
        ' Per the summary above, a null descriptor only clears. The bounds are demanded only when
        ' GetFrequencyType, called with this row and the descriptor column name, returns something
        ' whose upper-cased text is "MEASURED CHARACTERISTIC".
        With e.Row
            'Frequency_Class_Lower_Bound_1, Frequency_Class_Upper_Bound_1 and Frequency_Class_Bounds_Unit_1 required 
            'if Result_Characteristic_Type equals "MEASURED CHARACTERISTIC" and Frequency_Class_Descriptor_1 is populated
            If Not .IsNull(Results_.Frequency_Class_Descriptor_1) Then
                If Me.GetFrequencyType(e.Row, "Frequency_Class_Descriptor_1").ToString().ToUpper = "MEASURED CHARACTERISTIC" Then

                    ' Unit, lower bound and upper bound are each tested on their own, so only the
                    ' empty ones are flagged. Example: the unit and lower bound are filled and the
                    ' upper bound is null, so Custom6 goes on Frequency_Class_Upper_Bound_1 alone.
                    If .IsNull(Results_.Frequency_Class_Bounds_Unit_1) Then
                        Me.AddError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Bounds_Unit_1), EddErrors.Custom6)
                    Else
                        Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Bounds_Unit_1), EddErrors.Custom6)
                    End If

                    If .IsNull(Results_.Frequency_Class_Lower_Bound_1) Then
                        Me.AddError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Lower_Bound_1), EddErrors.Custom6)
                    Else
                        Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Lower_Bound_1), EddErrors.Custom6)
                    End If

                    If .IsNull(Results_.Frequency_Class_Upper_Bound_1) Then
                        Me.AddError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Upper_Bound_1), EddErrors.Custom6)
                    Else
                        Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Upper_Bound_1), EddErrors.Custom6)
                    End If


                Else
                    ' Any other frequency type clears all three columns. This removes errors left
                    ' from a run made while the descriptor still pointed at a measured
                    ' characteristic.
                    Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Bounds_Unit_1), EddErrors.Custom6)
                    Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Lower_Bound_1), EddErrors.Custom6)
                    Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Upper_Bound_1), EddErrors.Custom6)
                End If
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Bounds_Unit_1), EddErrors.Custom6)
                Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Lower_Bound_1), EddErrors.Custom6)
                Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Upper_Bound_1), EddErrors.Custom6)
            End If

        End With
    End Sub
    ''' <summary>
    ''' Same rule as ERR30 for the second frequency class.
    ''' </summary>
    Private Sub ERR31(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            'Frequency_Class_Lower_Bound_2, Frequency_Class_Upper_Bound_2 and Frequency_Class_Bounds_Unit_2 required if
            'Result_Characteristic_Type equals "MEASURED CHARACTERISTIC" and Frequency_Class_Descriptor_2 is populated
            If Not .IsNull(Results_.Frequency_Class_Descriptor_2) Then
                ' The descriptor column is passed to GetFrequencyType by its literal name, while
                ' the null tests use Results_ members. Both must refer to the same column for this
                ' check to stay consistent.
                If Me.GetFrequencyType(e.Row, "Frequency_Class_Descriptor_2").ToString().ToUpper = "MEASURED CHARACTERISTIC" Then
                    ' As in ERR30, each of the three second-class columns is flagged or cleared
                    ' independently of the other two.
                    If .IsNull(Results_.Frequency_Class_Bounds_Unit_2) Then
                        Me.AddError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Bounds_Unit_2), EddErrors.Custom6)
                    Else
                        Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Bounds_Unit_2), EddErrors.Custom6)
                    End If
                    If .IsNull(Results_.Frequency_Class_Lower_Bound_2) Then
                        Me.AddError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Lower_Bound_2), EddErrors.Custom6)
                    Else
                        Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Lower_Bound_2), EddErrors.Custom6)
                    End If
                    If .IsNull(Results_.Frequency_Class_Upper_Bound_2) Then
                        Me.AddError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Upper_Bound_2), EddErrors.Custom6)
                    Else
                        Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Upper_Bound_2), EddErrors.Custom6)
                    End If
                Else
                    Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Bounds_Unit_2), EddErrors.Custom6)
                    Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Lower_Bound_2), EddErrors.Custom6)
                    Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Upper_Bound_2), EddErrors.Custom6)
                End If
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Bounds_Unit_2), EddErrors.Custom6)
                Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Lower_Bound_2), EddErrors.Custom6)
                Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Upper_Bound_2), EddErrors.Custom6)
            End If


        End With
    End Sub

    ''' <summary>
    ''' Same rule as ERR30 for the third frequency class.
    ''' </summary>
    Private Sub ERR32(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            'Frequency_Class_Lower_Bound_3, Frequency_Class_Upper_Bound_3 and Frequency_Class_Bounds_Unit_3 required if
            'Result_Characteristic_Type equals "MEASURED CHARACTERISTIC" and Frequency_Class_Descriptor_3 is populated
            If Not .IsNull(Results_.Frequency_Class_Descriptor_3) Then
                ' This is the third-class copy of the measured-characteristic test. It uses the
                ' same upper-case comparison, so the case of the returned type does not matter.
                If Me.GetFrequencyType(e.Row, "Frequency_Class_Descriptor_3").ToString().ToUpper = "MEASURED CHARACTERISTIC" Then
                    If .IsNull(Results_.Frequency_Class_Bounds_Unit_3) Then
                        Me.AddError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Bounds_Unit_3), EddErrors.Custom6)
                    Else
                        Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Bounds_Unit_3), EddErrors.Custom6)
                    End If
                    If .IsNull(Results_.Frequency_Class_Lower_Bound_3) Then
                        Me.AddError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Lower_Bound_3), EddErrors.Custom6)
                    Else
                        Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Lower_Bound_3), EddErrors.Custom6)
                    End If
                    If .IsNull(Results_.Frequency_Class_Upper_Bound_3) Then
                        Me.AddError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Upper_Bound_3), EddErrors.Custom6)
                    Else
                        Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Upper_Bound_3), EddErrors.Custom6)
                    End If
                Else
                    Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Bounds_Unit_3), EddErrors.Custom6)
                    Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Lower_Bound_3), EddErrors.Custom6)
                    Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Upper_Bound_3), EddErrors.Custom6)
                End If
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Bounds_Unit_3), EddErrors.Custom6)
                Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Lower_Bound_3), EddErrors.Custom6)
                Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Frequency_Class_Upper_Bound_3), EddErrors.Custom6)
            End If

        End With
    End Sub

    ''' <summary>
    ''' This is the reverse direction of ERR30. Any one of the unit, lower bound or upper bound
    ''' being filled makes Descriptor_1 required. Example: only Frequency_Class_Lower_Bound_1 is
    ''' filled, so Custom6 goes on Frequency_Class_Descriptor_1. Together with ERR30, a measured
    ''' class then needs all four columns.
    ''' </summary>
    Private Sub ERR33(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            'Frequency_Class_Descriptor_1 required if Frequency_Class_Bounds_Unit_1, Frequency_Class_Lower_Bound_1 or Frequency_Class_Upper_Bound_1 is populated
            If .IsNull("Frequency_Class_Descriptor_1") AndAlso ((Not .IsNull("Frequency_Class_Bounds_Unit_1") OrElse Not .IsNull("Frequency_Class_Lower_Bound_1")) OrElse Not .IsNull("Frequency_Class_Upper_Bound_1")) Then
                Me.AddError(e.Row, e.Row.Table.Columns("Frequency_Class_Descriptor_1"), EddErrors.Custom6)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Frequency_Class_Descriptor_1"), EddErrors.Custom6)
            End If
        End With
    End Sub

    ''' <summary>
    ''' This is the same rule as ERR33 applied to the second frequency class. The columns are
    ''' addressed by their string names.
    ''' </summary>
    Private Sub ERR34(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            'Frequency_Class_Descriptor_2 required if Frequency_Class_Bounds_Unit_2, Frequency_Class_Lower_Bound_2 or Frequency_Class_Upper_Bound_2 is populated
            If .IsNull("Frequency_Class_Descriptor_2") AndAlso ((Not .IsNull("Frequency_Class_Bounds_Unit_2") OrElse Not .IsNull("Frequency_Class_Lower_Bound_2")) OrElse Not .IsNull("Frequency_Class_Upper_Bound_2")) Then
                Me.AddError(e.Row, e.Row.Table.Columns("Frequency_Class_Descriptor_2"), EddErrors.Custom6)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Frequency_Class_Descriptor_2"), EddErrors.Custom6)
            End If
        End With
    End Sub

    ''' <summary>
    ''' This is the same rule as ERR33 applied to the third frequency class.
    ''' </summary>
    Private Sub ERR35(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            'Frequency_Class_Descriptor_3 required if Frequency_Class_Bounds_Unit_3, Frequency_Class_Lower_Bound_3 or Frequency_Class_Upper_Bound_3 is populated
            If .IsNull("Frequency_Class_Descriptor_3") AndAlso ((Not .IsNull("Frequency_Class_Bounds_Unit_3") OrElse Not .IsNull("Frequency_Class_Lower_Bound_3")) OrElse Not .IsNull("Frequency_Class_Upper_Bound_3")) Then
                Me.AddError(e.Row, e.Row.Table.Columns("Frequency_Class_Descriptor_3"), EddErrors.Custom6)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Frequency_Class_Descriptor_3"), EddErrors.Custom6)
            End If
        End With
    End Sub
    ''' <summary>
    ''' The time and its zone are paired, but the two directions are not symmetric. A zone always
    ''' needs a time, whereas a time needs a zone only when it is not midnight.
    ''' </summary>
    Private Sub ERR77(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            'Analysis_Start_Time Required if Analysis_Start_Time_Zone is present
            If .IsNull("Analysis_Start_Time") AndAlso Not .IsNull("Analysis_Start_Time_Zone") Then
                Me.AddError(e.Row, e.Row.Table.Columns("Analysis_Start_Time"), EddErrors.Custom6)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Analysis_Start_Time"), EddErrors.Custom6)
            End If

            'Analysis_Start_Time_Zone Required if Analysis_Start_Time is present and Analysis_Start_Time is not 00:00:00 and cell is empty
            If .IsNull("Analysis_Start_Time_Zone") AndAlso Not .IsNull("Analysis_Start_Time") AndAlso Not .Item("Analysis_Start_Time").ToString().Equals("00:00:00") AndAlso Not .Item("Analysis_Start_Time").ToString().Equals("12:00:00 AM") Then
                Me.AddError(e.Row, e.Row.Table.Columns("Analysis_Start_Time_Zone"), EddErrors.Custom6)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Analysis_Start_Time_Zone"), EddErrors.Custom6)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Flags a row whose date (plus time, when present) falls strictly before its parent activity's
    ''' start date and time. Custom15 is set or cleared on both the given date column and the given
    ''' time column together. The parent row is found through the supplied relation and cached in
    ''' SampleActivityRow, so consecutive calls for rows of the same activity skip the lookup.
    ''' </summary>
    Private Sub ERR79(ByVal e As DataColumnChangeEventArgs, ByVal date_field As String, ByVal time_field As String, ByVal relation As EddRelation)
        ' With an empty Activities table the method returns at once and leaves any existing
        ' Custom15 untouched.
        If Activities.Rows.Count <= 0 Then Return
        With e.Row
            ' Any exception thrown inside this block is caught and ignored. In that case Custom15
            ' stays as it was before the call.
            Try
                ' The cache is reused only while the stored row is still attached, not deleted,
                ' and carries the same Activity_ID text as this row. Otherwise the parent is
                ' fetched again through the relation.
                If (SampleActivityRow Is Nothing _
                OrElse (SampleActivityRow.RowState = DataRowState.Deleted _
                        OrElse SampleActivityRow.RowState = DataRowState.Detached) _
                OrElse Not SampleActivityRow.Item("Activity_ID").ToString().Equals(.Item("Activity_ID"))) Then
                    SampleActivityRow = relation.GetParentRow(e.Row)
                    ' No parent activity means there is nothing to compare against. Custom15 is
                    ' cleared from the date and time columns.
                    If SampleActivityRow Is Nothing Then Me.RemoveError(e.Row, .Table.Columns(date_field), EddErrors.Custom15) : Me.RemoveError(e.Row, .Table.Columns(time_field), EddErrors.Custom15) : Return
                End If
                Dim ActivityDateTime As DateTime
                Dim SampleDateTime As DateTime
                Dim sampledatestring As String
                ' The time is joined to the date only when the field names end in "_date" and
                ' "_time" (case-insensitive) and the time is not null. In every other case the
                ' date column's text alone is parsed. Example: a date and "08:30" give "<date>
                ' 08:30".
                If date_field.ToLower.EndsWith("_date") AndAlso time_field.ToLower.EndsWith("_time") Then
                    If Not e.Row.IsNull(time_field) Then
                        sampledatestring = String.Format("{0} {1}", .Item(date_field).ToString, .Item(time_field).ToString)
                    Else
                        sampledatestring = .Item(date_field).ToString
                    End If
                Else
                    sampledatestring = .Item(date_field).ToString
                End If

                ' An error needs a non-null date, a parsable sample value, a non-null activity
                ' start date, a parsable activity start and a sample value strictly earlier than
                ' that start. Example: sample 08:00 and activity start 09:00 on the same day gives
                ' CompareTo < 0, so both columns are flagged. Equal times, or any failed parse,
                ' fall to the Else branch and clear.
                If SampleActivityRow IsNot Nothing AndAlso Not .IsNull(date_field) AndAlso DateTime.TryParse(sampledatestring, SampleDateTime) _
                AndAlso Not SampleActivityRow.IsNull("Activity_Start_Date") AndAlso DateTime.TryParse(String.Format("{0} {1}", SampleActivityRow.Item("Activity_Start_Date").ToString, SampleActivityRow.Item("Activity_Start_Time").ToString), ActivityDateTime) _
                AndAlso (SampleDateTime.CompareTo(ActivityDateTime) < 0) Then
                    Me.AddError(e.Row, .Table.Columns(date_field), EddErrors.Custom15)
                    Me.AddError(e.Row, .Table.Columns(time_field), EddErrors.Custom15)
                Else
                    Me.RemoveError(e.Row, .Table.Columns(date_field), EddErrors.Custom15)
                    Me.RemoveError(e.Row, .Table.Columns(time_field), EddErrors.Custom15)
                End If
            Catch ex As Exception
                ' pretend the issue doesn't exist if we try an convert a coulumn with
                ' any other data type other than DATE or DATETIME
            End Try


        End With
    End Sub


    ''' <summary>
    ''' Row-level Custom16: a non-comment sample must have at least one child through either the
    ''' result or the metric relation. The check is skipped while loading and for detached rows.
    ''' </summary>
    Private Sub ERR80(ByVal row As DataRow)

        ' While loading, or for a detached row, nothing is added or removed. The row keeps
        ' whatever Custom16 state it already had.
        If Me.IsLoading OrElse row.RowState = DataRowState.Detached Then Return

        ' The emptiness test counts every row of the Result and Metrics tables together, not just
        ' this sample's rows. Once even one result or metric exists anywhere, every non-comment
        ' sample must have its own child.
        If Me.IsCommentRow(row) OrElse Result.Rows.Count + Metrics.Rows.Count = 0 Then
            'Required if the "data" is blank 
            'Metric_Name The issue goes away in rows with comments, and even if there are no metrics
            Me.RemoveError(row, EddErrors.Custom16)
            Return
        End If

        'check if a child row exists for this sample result or sample result metric
        If SampleResultRelation.GetChildRows(row).Length > 0 OrElse SampleMetricRelation.GetChildRows(row).Length > 0 Then
            ' One child through either relation is enough. Example: a sample with no results but
            ' two metric rows is cleared.
            Me.RemoveError(row, EddErrors.Custom16)
            Return
        End If
        ' This is reached only for a non-comment sample, while results or metrics exist, that has
        ' no child through either relation. The error is row-level, with no column attached.
        Me.AddError(row, EddErrors.Custom16)
    End Sub

    ''' <summary>
    ''' Enforces the ordering Method_Detection_Limit ≤ Lower_Quantification_Limit ≤
    ''' Upper_Quantification_Limit. Each failing pair puts Custom17 on both of its columns. A pair
    ''' is compared only when both values are non-null and parse as Double, and equal values pass
    ''' because each test uses a strict &gt;.
    ''' </summary>
    Private Sub ERR81(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            ' All three columns are cleared up front, and later blocks only add. This way a
            ' failing pair is not undone by a later pair that passes. Example: MDL 5, LQL 2, UQL
            ' 10 fails only the MDL > LQL test, which flags MDL and LQL and leaves UQL clear.
            Me.RemoveError(e.Row, .Table.Columns("Method_Detection_Limit"), EddErrors.Custom17)
            Me.RemoveError(e.Row, .Table.Columns("Lower_Quantification_Limit"), EddErrors.Custom17)
            Me.RemoveError(e.Row, .Table.Columns("Upper_Quantification_Limit"), EddErrors.Custom17)

            Dim tmp As Double
            'Lower_Quantification_Limit Error if Lower_Quantification_Limit is greater than Upper_Quantification_Limit
            If Not .IsNull("Lower_Quantification_Limit") AndAlso Not .IsNull("Upper_Quantification_Limit") AndAlso Double.TryParse(.Item("Lower_Quantification_Limit").ToString, tmp) AndAlso Double.TryParse(.Item("Upper_Quantification_Limit").ToString, tmp) Then
                ' The comparison is strict, so LQL equal to UQL is accepted.
                If Convert.ToDouble(.Item("Lower_Quantification_Limit")).CompareTo(Convert.ToDouble(.Item("Upper_Quantification_Limit"))) > 0 Then
                    Me.AddError(e.Row, .Table.Columns("Lower_Quantification_Limit"), EddErrors.Custom17)
                    Me.AddError(e.Row, .Table.Columns("Upper_Quantification_Limit"), EddErrors.Custom17)
                End If

            End If

            'Lower_Quantification_Limit Error if Method_Detection_Limit is greater than Upper_Quantification_Limit
            If Not .IsNull("Method_Detection_Limit") AndAlso Not .IsNull("Upper_Quantification_Limit") AndAlso Double.TryParse(.Item("Method_Detection_Limit").ToString, tmp) AndAlso Double.TryParse(.Item("Upper_Quantification_Limit").ToString, tmp) Then
                ' The MDL and UQL test runs even when LQL is empty. An MDL above UQL is therefore
                ' caught without a lower limit.
                If Convert.ToDouble(.Item("Method_Detection_Limit")).CompareTo(Convert.ToDouble(.Item("Upper_Quantification_Limit"))) > 0 Then
                    Me.AddError(e.Row, .Table.Columns("Method_Detection_Limit"), EddErrors.Custom17)
                    Me.AddError(e.Row, .Table.Columns("Upper_Quantification_Limit"), EddErrors.Custom17)
                End If
            End If

            'Lower_Quantification_Limit Error if Method_Detection_Limit is greater than Lower_Quantification_Limit
            If Not .IsNull("Method_Detection_Limit") AndAlso Not .IsNull("Lower_Quantification_Limit") AndAlso Double.TryParse(.Item("Method_Detection_Limit").ToString, tmp) AndAlso Double.TryParse(.Item("Lower_Quantification_Limit").ToString, tmp) Then
                If Convert.ToDouble(.Item("Method_Detection_Limit")).CompareTo(Convert.ToDouble(.Item("Lower_Quantification_Limit"))) > 0 Then
                    Me.AddError(e.Row, .Table.Columns("Method_Detection_Limit"), EddErrors.Custom17)
                    Me.AddError(e.Row, .Table.Columns("Lower_Quantification_Limit"), EddErrors.Custom17)
                End If
            End If

        End With
    End Sub


    ''' <summary>
    ''' Compares a numeric Result_Text with the three limits. A value below MDL or below LQL is
    ''' flagged unless Result_Qualifier is one of the listed codes. A value above UQL is flagged
    ''' whatever the qualifier.
    ''' </summary>
    Private Sub ERR82(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            ' Qualifiers are matched after ToUpper, so "kj" or "u" also excuse a low result. An
            ' empty qualifier never matches.
            Dim ValidQualifiers As String() = {"K", "KJ", "U"}

            ' Clearing first removes Custom18 left from earlier values. The later Else branches
            ' clear only their limit column, so a pair that passes keeps Result_Text's error from
            ' an earlier pair.
            Me.RemoveError(e.Row, .Table.Columns("Result_Text"), EddErrors.Custom18)
            Me.RemoveError(e.Row, .Table.Columns("Method_Detection_Limit"), EddErrors.Custom18)
            Me.RemoveError(e.Row, .Table.Columns("Lower_Quantification_Limit"), EddErrors.Custom18)
            Me.RemoveError(e.Row, .Table.Columns("Upper_Quantification_Limit"), EddErrors.Custom18)
            'Result_Text Error if Result_Text is less than Method_Detection_Limit and Result_Qualifier is not "K", "KJ", or "U". Result_Text will take a backseat to Result_Qualifier
            Dim tmp As Double
            ' A Result_Text that is empty or not numeric skips every comparison. All four columns
            ' then stay clear after the resets above.
            If Double.TryParse(.Item("Result_Text").ToString, tmp) Then
                If Not .IsNull("Method_Detection_Limit") AndAlso Double.TryParse(.Item("Method_Detection_Limit").ToString, tmp) Then
                    ' Example: Result_Text 0.5, MDL 1, qualifier empty gives Result_Text and MDL
                    ' Custom18. With qualifier "U", both are cleared.
                    If Convert.ToDouble(.Item("Result_Text")).CompareTo(Convert.ToDouble(.Item("Method_Detection_Limit"))) < 0 AndAlso Not ValidQualifiers.Contains(.Item("Result_Qualifier").ToString.ToUpper) Then
                        Me.AddError(e.Row, .Table.Columns("Result_Text"), EddErrors.Custom18)
                        Me.AddError(e.Row, .Table.Columns("Method_Detection_Limit"), EddErrors.Custom18)
                    Else
                        Me.RemoveError(e.Row, .Table.Columns("Result_Text"), EddErrors.Custom18)
                        Me.RemoveError(e.Row, .Table.Columns("Method_Detection_Limit"), EddErrors.Custom18)
                    End If
                End If

                'Result_Text Error if Result_Text is less than Lower_Quantification_Limit and Result_Qualifier is not "K", "KJ", or "U". Result_Text will take a backseat to Result_Qualifier
                If Not .IsNull("Lower_Quantification_Limit") AndAlso Double.TryParse(.Item("Lower_Quantification_Limit").ToString, tmp) Then
                    ' This is the same qualifier rule against LQL. Only the LQL column is cleared
                    ' on pass, so a Result_Text error raised by the MDL test survives.
                    If Convert.ToDouble(.Item("Result_Text")).CompareTo(Convert.ToDouble(.Item("Lower_Quantification_Limit"))) < 0 AndAlso Not ValidQualifiers.Contains(.Item("Result_Qualifier").ToString.ToUpper) Then
                        Me.AddError(e.Row, .Table.Columns("Result_Text"), EddErrors.Custom18)
                        Me.AddError(e.Row, .Table.Columns("Lower_Quantification_Limit"), EddErrors.Custom18)
                    Else
                        Me.RemoveError(e.Row, .Table.Columns("Lower_Quantification_Limit"), EddErrors.Custom18)
                    End If
                End If

                'Result_Text Error if Result_Text is greater than Upper_Quantification_Limit
                If Not .IsNull("Upper_Quantification_Limit") AndAlso Double.TryParse(.Item("Upper_Quantification_Limit").ToString, tmp) Then
                    ' The upper test ignores the qualifier. Example: Result_Text 120, UQL 100,
                    ' qualifier "U" still flags Result_Text and UQL.
                    If Convert.ToDouble(.Item("Result_Text")).CompareTo(Convert.ToDouble(.Item("Upper_Quantification_Limit"))) > 0 Then
                        Me.AddError(e.Row, .Table.Columns("Result_Text"), EddErrors.Custom18)
                        Me.AddError(e.Row, .Table.Columns("Upper_Quantification_Limit"), EddErrors.Custom18)
                    Else
                        Me.RemoveError(e.Row, .Table.Columns("Upper_Quantification_Limit"), EddErrors.Custom18)
                    End If
                End If
            End If
        End With
    End Sub


    ''' <summary>
    ''' Flags an activity that ends strictly before it starts, putting Custom19 on both the start
    ''' and end date columns. Each date is joined with its time column before parsing. If either
    ''' date is null or either value fails to parse, both columns are cleared.
    ''' </summary>
    Private Sub ERR83(ByVal e As DataColumnChangeEventArgs)

        ' Comment rows return without touching Custom19, so an error set earlier on such a row
        ' stays.
        If Me.IsCommentRow(e.Row) Then
            Return
        End If

        With e.Row
            Dim ActivityEndDateTime As DateTime
            Dim ActivityStartDateTime As DateTime
            If Not .IsNull("Activity_End_Date") AndAlso Not .IsNull("Activity_Start_Date") AndAlso DateTime.TryParse(String.Format("{0} {1}", .Item("Activity_Start_Date").ToString, .Item("Activity_Start_Time").ToString), ActivityStartDateTime) _
                AndAlso DateTime.TryParse(String.Format("{0} {1}", .Item("Activity_End_Date").ToString, .Item("Activity_End_Time").ToString), ActivityEndDateTime) _
                AndAlso (ActivityEndDateTime.CompareTo(ActivityStartDateTime) < 0) Then
                Me.AddError(e.Row, .Table.Columns("Activity_Start_Date"), EddErrors.Custom19)
                Me.AddError(e.Row, .Table.Columns("Activity_End_Date"), EddErrors.Custom19)
            Else
                Me.RemoveError(e.Row, .Table.Columns("Activity_Start_Date"), EddErrors.Custom19)
                Me.RemoveError(e.Row, .Table.Columns("Activity_End_Date"), EddErrors.Custom19)
            End If
        End With
    End Sub

    ''' <summary>
    ''' Requires the start and end time zones to share the leading word of their rt_timezone names.
    ''' Only the end zone column ever receives Custom20, while the null-zone branch clears both
    ''' columns.
    ''' </summary>
    Private Sub ERR84(ByVal e As DataColumnChangeEventArgs)

        ' Comment rows, and packages without the rt_timezone table, leave Custom20 exactly as it
        ' was.
        If Me.IsCommentRow(e.Row) Then Return

        'dont validate this if the lookup table isnt there
        If Not FormatDefinition.Package.Tables.Contains("rt_timezone") Then Return

        With e.Row
            ' The zone comparison runs only when both zones are non-null. Otherwise Custom20 is
            ' cleared from both zone columns.
            If Not .IsNull("Activity_Start_Time_Zone") AndAlso Not .IsNull("Activity_End_Time_Zone") Then
                ' _Err.Check will reset the Err.exception variable to an empty string
                _Err.Parse(e.Row.GetColumnError(e.Row.Table.Columns("Activity_End_Time_Zone")) & ";" & e.Row.GetColumnError(e.Row.Table.Columns("Activity_Start_Time_Zone")))

                ' Either zone being an empty string, or error 69 already on either zone, clears
                ' Custom20 instead of comparing.
                If Not (.Item("Activity_Start_Time_Zone").ToString() <> String.Empty AndAlso .Item("Activity_End_Time_Zone").ToString() <> String.Empty) OrElse _Err.Check(CType(69, EddErrors)) Then
                    Me.RemoveError(e.Row, e.Row.Table.Columns("Activity_End_Time_Zone"), EddErrors.Custom20)
                    Return
                End If

                Dim StartTimeZone As String
                Dim EndTimeZone As String

                Dim startRows() As DataRow
                Dim endRows() As DataRow
                ' Single quotes are doubled so a code containing an apostrophe stays a valid
                ' DataTable.Select string literal. A code missing from rt_timezone clears Custom20,
                ' as error 69 does.
                startRows = rt_timezone.Select(String.Format("timezone_code = '{0}'", .Item("Activity_Start_Time_Zone").ToString().Replace("'", "''")))
                If startRows.Length = 0 Then Me.RemoveError(e.Row, e.Row.Table.Columns("Activity_End_Time_Zone"), EddErrors.Custom20) : Return
                ' Only the first matching row's timezone_name is used. Any further rows with the
                ' same code are ignored.
                StartTimeZone = CStr(startRows(0)("timezone_name"))
                endRows = rt_timezone.Select(String.Format("timezone_code = '{0}'", .Item("Activity_End_Time_Zone").ToString().Replace("'", "''")))
                If endRows.Length = 0 Then Me.RemoveError(e.Row, e.Row.Table.Columns("Activity_End_Time_Zone"), EddErrors.Custom20) : Return
                EndTimeZone = CStr(endRows(0)("timezone_name"))

                ' Each name is cut just before its first space and the two prefixes are compared.
                ' Example: "Eastern Standard Time" and "Eastern Daylight Time" both give "Eastern"
                ' and pass. Against "Central Standard Time", the prefixes differ and the end zone
                ' gets Custom20.
                If (Left(StartTimeZone, InStr(StartTimeZone, " ") - 1) <> Left(EndTimeZone, InStr(EndTimeZone, " ") - 1)) Then
                    Me.AddError(e.Row, e.Row.Table.Columns("Activity_End_Time_Zone"), EddErrors.Custom20)
                Else
                    Me.RemoveError(e.Row, e.Row.Table.Columns("Activity_End_Time_Zone"), EddErrors.Custom20)
                End If
            Else
                ' With either zone missing there is nothing to compare. Both zone columns are
                ' cleared in case an earlier comparison flagged one of them.
                Me.RemoveError(e.Row, e.Row.Table.Columns("Activity_End_Time_Zone"), EddErrors.Custom20)
                Me.RemoveError(e.Row, e.Row.Table.Columns("Activity_Start_Time_Zone"), EddErrors.Custom20)
            End If
        End With
    End Sub

    ''' <summary>
    ''' The preparation start time and its zone are strictly paired, so each one is required
    ''' whenever the other is present. Unlike ERR77, no midnight time is exempt from needing a zone.
    ''' </summary>
    Private Sub ERR41(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            'Lab_Sample_Preparation_Start_Time Required if Lab_Sample_Preparation_Time_Zone is present
            If .IsNull("Lab_Sample_Preparation_Start_Time") AndAlso Not .IsNull("Lab_Sample_Preparation_Start_Time_Zone") Then
                Me.AddError(e.Row, e.Row.Table.Columns("Lab_Sample_Preparation_Start_Time"), EddErrors.Custom6)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Lab_Sample_Preparation_Start_Time"), EddErrors.Custom6)
            End If

            'Lab_Sample_Preparation_Start_Time_Zone Required if Lab_Sample_Prep_Time is present
            If .IsNull("Lab_Sample_Preparation_Start_Time_Zone") AndAlso Not .IsNull("Lab_Sample_Preparation_Start_Time") Then
                Me.AddError(e.Row, e.Row.Table.Columns("Lab_Sample_Preparation_Start_Time_Zone"), EddErrors.Custom6)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Lab_Sample_Preparation_Start_Time_Zone"), EddErrors.Custom6)
            End If
        End With
    End Sub


    ''' <summary>
    ''' Biological_Intent gets Custom7 when it is empty while any of the listed biological, habit,
    ''' feeding-group or frequency-class columns has text. Both DBNull and an empty string count as
    ''' empty here, because each value is tested through ToString and String.IsNullOrEmpty. Example:
    ''' only Voltinism is filled, so Biological_Intent is flagged. Every column is looked up by its
    ''' string name, so a new column joins the group only by extending this OrElse chain.
    ''' </summary>
    Private Sub ERR45(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            'Biological_Intent Required if at least on column in the group of columns is not blank
            If String.IsNullOrEmpty(.Item("Biological_Intent").ToString) AndAlso (Not String.IsNullOrEmpty(.Item("Biological_Individual_ID").ToString) OrElse
            Not String.IsNullOrEmpty(.Item("Subject_Taxon").ToString) OrElse Not String.IsNullOrEmpty(.Item("Unidentified_Species_ID").ToString) OrElse
            Not String.IsNullOrEmpty(.Item("Tissue_Anatomy").ToString) OrElse Not String.IsNullOrEmpty(.Item("Group_Summary_Count_or_Weight").ToString) OrElse
            Not String.IsNullOrEmpty(.Item("Group_Summary_Count_or_Weight_Unit").ToString) OrElse Not String.IsNullOrEmpty(.Item("Cell_Form").ToString) OrElse
            Not String.IsNullOrEmpty(.Item("Cell_Shape").ToString) OrElse Not String.IsNullOrEmpty(.Item("Habit_Name_1").ToString) OrElse
            Not String.IsNullOrEmpty(.Item("Habit_Name_2").ToString) OrElse Not String.IsNullOrEmpty(.Item("Habit_Name_3").ToString) OrElse
            Not String.IsNullOrEmpty(.Item("Voltinism").ToString) OrElse Not String.IsNullOrEmpty(.Item("Pollution_Tolerance").ToString) OrElse
            Not String.IsNullOrEmpty(.Item("Pollution_Tolerance_Scale").ToString) OrElse Not String.IsNullOrEmpty(.Item("Trophic_Level").ToString) OrElse
            Not String.IsNullOrEmpty(.Item("Functional_Feeding_Group_1").ToString) OrElse Not String.IsNullOrEmpty(.Item("Functional_Feeding_Group_2").ToString) OrElse
            Not String.IsNullOrEmpty(.Item("Functional_Feeding_Group_3").ToString) OrElse Not String.IsNullOrEmpty(.Item("Frequency_Class_Descriptor_1").ToString) OrElse
            Not String.IsNullOrEmpty(.Item("Frequency_Class_Bounds_Unit_1").ToString) OrElse Not String.IsNullOrEmpty(.Item("Frequency_Class_Lower_Bound_1").ToString) OrElse
            Not String.IsNullOrEmpty(.Item("Frequency_Class_Upper_Bound_1").ToString) OrElse Not String.IsNullOrEmpty(.Item("Frequency_Class_Descriptor_2").ToString) OrElse
            Not String.IsNullOrEmpty(.Item("Frequency_Class_Bounds_Unit_2").ToString) OrElse Not String.IsNullOrEmpty(.Item("Frequency_Class_Lower_Bound_2").ToString) OrElse
            Not String.IsNullOrEmpty(.Item("Frequency_Class_Upper_Bound_2").ToString) OrElse Not String.IsNullOrEmpty(.Item("Frequency_Class_Descriptor_3").ToString) OrElse
            Not String.IsNullOrEmpty(.Item("Frequency_Class_Bounds_Unit_3").ToString) OrElse Not String.IsNullOrEmpty(.Item("Frequency_Class_Lower_Bound_3").ToString) OrElse
            Not String.IsNullOrEmpty(.Item("Frequency_Class_Upper_Bound_3").ToString)) Then
                Me.AddError(e.Row, e.Row.Table.Columns("Biological_Intent"), EddErrors.Custom7)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Biological_Intent"), EddErrors.Custom7)
            End If
        End With
    End Sub
    ''' <summary>
    ''' Columns are addressed by ordinal. Custom8 is raised when Biological_Intent is "FREQUENCY
    ''' CLASS" and Characteristic_Name is anything other than "COUNT", case-insensitive.
    ''' </summary>
    Private Sub ERR46(ByVal e As DataColumnChangeEventArgs)
        ' Example: intent "Frequency Class" with Characteristic_Name "Count" is cleared, but
        ' "Length" gets Custom8. A null Characteristic_Name renders as empty and is also flagged
        ' while the intent is a frequency class.
        With e.Row
            'Result_Measure Required if Result_Characteristic_Type equals "Frequency class" and Result_Measure_Unit equals "COUNT"
            If .Item(Results_.Biological_Intent).ToString.ToUpper = "FREQUENCY CLASS" AndAlso .Item(Results_.Characteristic_Name).ToString.ToUpper <> "COUNT" Then
                Me.AddError(e.Row, e.Row.Table.Columns(Results_.Characteristic_Name), EddErrors.Custom8)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns(Results_.Characteristic_Name), EddErrors.Custom8)
            End If
        End With
    End Sub

    ''' <summary>
    ''' For a "POPULATION CENSUS" intent, matched case-insensitively, Characteristic_Name must be
    ''' "COUNT" or "TOTAL SAMPLE WEIGHT". Anything else, including a null that renders empty, gets
    ''' Custom9. Example: "Total Sample Weight" passes, while "Biomass" is flagged. Any other intent
    ''' clears the error.
    ''' </summary>
    Private Sub ERR47(ByVal e As DataColumnChangeEventArgs)
        With e.Row
            'If Biological_Intent  = Population Census and Response_Unit does not equal count or total sample weight then throw an error
            If .Item("Biological_Intent").ToString.ToUpper = "POPULATION CENSUS" AndAlso (.Item("Characteristic_Name").ToString.ToUpper <> "COUNT" And .Item("Characteristic_Name").ToString.ToUpper <> "TOTAL SAMPLE WEIGHT") Then
                Me.AddError(e.Row, e.Row.Table.Columns("Characteristic_Name"), EddErrors.Custom9)
            Else
                Me.RemoveError(e.Row, e.Row.Table.Columns("Characteristic_Name"), EddErrors.Custom9)
            End If
        End With
    End Sub

#End Region

End Class

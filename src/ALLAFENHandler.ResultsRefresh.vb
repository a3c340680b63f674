Imports EarthSoft.EDP
Imports log4net

Partial Public Class ALLAFENHandler
    Inherits EddCustomHandler

    ''' <summary>
    ''' This routine refreshes the checks on the related cells in the same row after one result cell
    ''' is edited. The sender is passed through unchanged to every dependent re-check.
    ''' </summary>
    Private Sub Result_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' Cases 12, 13 and 14 each re-check a different pair of the three limit columns. All three
        ' also re-check Limit_Comment, Result_Detection_Condition, Result_Text and Result_Unit, so
        ' a limit edit refreshes every cross-check on the result value.
        Dim columnOrdinal As Integer = e.Cell.Column.Tag.Ordinal
        ' This check runs whatever the Select below does. If an ordinal also appears in a case
        ' that re-checks Biological_Intent (1, 47, 48 or 51), the bio check runs here and then
        ' again below.
        If IsBiologicalResult(columnOrdinal) Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Biological_Intent"))
        End If
        Select Case columnOrdinal
            Case 1
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analytical_Method_ID"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Data_Logger_Line_Name"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Subject_Taxon"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Biological_Intent"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Tissue_Anatomy"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_Preparation_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_Preparation_Start_Time"))
            Case 34
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Time"))
            Case 35
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Time_Zone"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Time"))
            Case 36
                ' A time-zone edit re-checks the zone, then the date, then the time of the
                ' analysis start.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Time_Zone"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Time"))
            Case 47
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Group_Summary_Count_or_Weight"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Characteristic_Name"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Tissue_Anatomy"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Biological_Intent"))
                ' Ordinals 41 to 43 follow the same scheme for the lab sample preparation start
                ' date, time and zone.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Biological_Individual_ID"))
            Case 2
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Text"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Filtered_Fraction"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analytical_Method_ID"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Method_Speciation"))
            Case 74
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Frequency_Class_Bounds_Unit_1"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Frequency_Class_Lower_Bound_1"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Frequency_Class_Upper_Bound_1"))
            Case 75, 76, 77
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Frequency_Class_Descriptor_1"))
            Case 78
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Frequency_Class_Bounds_Unit_2"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Frequency_Class_Lower_Bound_2"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Frequency_Class_Upper_Bound_2"))
            Case 79, 80, 81
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Frequency_Class_Descriptor_2"))
            Case 82
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Frequency_Class_Bounds_Unit_3"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Frequency_Class_Lower_Bound_3"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Frequency_Class_Upper_Bound_3"))
            Case 83, 84, 85
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Frequency_Class_Descriptor_3"))
            ' Each of these three ordinals re-checks all three resource columns, so a resource
            ' entry stays checked as a unit whichever part changes.
            Case 53
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Group_Summary_Count_or_Weight"))
            ' Ordinals 52 and 53 each re-check the other column of the group-summary pair. An edit
            ' to either one refreshes the other's check.
            Case 52
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Group_Summary_Count_or_Weight_Unit"))
            Case 40
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_Preparation_ID"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_Preparation_ID_Context"))
            Case 13
                ' Each of the three frequency-class sets spans four ordinals. The first re-checks
                ' that set's unit and bounds, and the next three re-check its descriptor. For
                ' example, set 2 starts at 74 + 4 = 78 and covers 78 to 81, and set 3 covers 82 to
                ' 85. Adding a set means keeping this stride and suffix number in step.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Limit_Comment"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Detection_Condition"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Text"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Method_Detection_Limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Upper_Quantification_Limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Unit"))
            Case 14
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Limit_Comment"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Detection_Condition"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Text"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Method_Detection_Limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lower_Quantification_Limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Unit"))
            Case 12
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Limit_Comment"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Detection_Condition"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Text"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lower_Quantification_Limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Upper_Quantification_Limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Unit"))
            ' A change here re-checks unit, type, status, detection condition and all three limit
            ' columns.
            Case 6
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Type"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Status"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Detection_Condition"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Method_Detection_Limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Upper_Quantification_Limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lower_Quantification_Limit"))
            Case 8
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Text"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Detection_Condition"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Method_Detection_Limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Upper_Quantification_Limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lower_Quantification_Limit"))
            Case 41
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_Preparation_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_Preparation_Start_Time"))
            Case 42
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_Preparation_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_Preparation_Start_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_Preparation_Start_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_Preparation_Start_Time_Zone"))
            Case 43
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_Preparation_Start_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_Preparation_Start_Time_Zone"))
            Case 66, 67, 68
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Resource_Title_Name"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("File_Name_or_Resource_ID"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Resource_Date"))
            Case 30
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analytical_Method_ID_Context"))
            ' Ordinals 27 and 28 are paired the same way for result depth/height measure and its
            ' unit.
            Case 28
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Depth_Height_Measure"))
            Case 27
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Depth_Height_Measure_Unit"))
            Case 5
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Text"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Method_Detection_Limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Upper_Quantification_Limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lower_Quantification_Limit"))
            Case 51
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Biological_Intent"))
            Case 48
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Biological_Intent"))
            Case 3
            ' The ordinals listed from here to the end run no re-check when edited. Any ordinal
            ' not listed at all behaves the same way, because the Select has no Case Else.
            Case 4
            Case 7
            Case 9
            Case 10
            Case 11
            Case 29
            Case 31
            Case 32
            Case 33
            Case 37
            Case 38
            Case 39
            Case 44
            Case 45
            Case 46
            Case 49
            Case 50
            Case 54
            Case 55
            Case 56
            Case 57
            Case 58
            Case 59
            Case 60
            Case 61
            Case 62
            Case 63
            Case 64
            Case 65
            Case 69
            Case 70
            Case 71
            Case 72
            Case 73
        End Select
    End Sub

End Class

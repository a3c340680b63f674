Imports EarthSoft.EDP
Imports log4net

Partial Public Class ALLAFENHandler
    Inherits EddCustomHandler

    ''' <summary>
    ''' This routine refreshes the checks on the related cells in the same row after one result cell
    ''' is edited. The sender is passed through unchanged to every dependent re-check.
    ''' </summary>
    Private Sub Result_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' The three limit columns each re-check the other two. All three also re-check
        ' Limit_Comment, Result_Detection_Condition, Result_Text and Result_Unit, so a limit edit
        ' refreshes every cross-check on the result value.
        Dim columnOrdinal As Integer = e.Cell.Column.Tag.Ordinal
        ' This check runs whatever the Select below does. If an ordinal also appears in a case
        ' that re-checks Biological_Intent (Activity_ID, Biological_Intent,
        ' Biological_Individual_ID or Tissue_Anatomy), the bio check runs here and then again
        ' below.
        If IsBiologicalResult(columnOrdinal) Then
            ' Each re-check looks up its target cell in the same row by column name and passes it
            ' to edp.AfterCellUpdate with the original sender. Because e and edp are typed Object,
            ' these calls bind at run time, so a wrong member or column name is not caught at
            ' compile time.
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Biological_Intent"))
        End If
        ' The Case values are Results_ members compared with the edited column's ordinal, so the
        ' enum must keep the same order as the table's columns. ERR69 to ERR71 also index the row
        ' by Results_.Characteristic_Name and rely on the same match. Only one Case runs per edit.
        Select Case columnOrdinal
            ' An Activity_ID edit re-checks nine cells in the order listed. ERR65 bases ERR26 on
            ' Data_Logger_Line_Name on the activity's type in this file, so that cell's state can
            ' change with this edit.
            Case Results_.Activity_ID
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analytical_Method_ID"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Data_Logger_Line_Name"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Subject_Taxon"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Biological_Intent"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Tissue_Anatomy"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_Preparation_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_Preparation_Start_Time"))
            ' Editing the date re-checks the date itself and then the time. The time zone is not
            ' re-checked from here, unlike after a time or zone edit.
            Case Results_.Analysis_Start_Date
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Time"))
            ' A time edit re-checks the zone first and then the date and time, the same three
            ' cells in the same order as a zone edit.
            Case Results_.Analysis_Start_Time
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Time_Zone"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Time"))
            Case Results_.Analysis_Start_Time_Zone
                ' A time-zone edit re-checks the zone, then the date, then the time of the
                ' analysis start.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Time_Zone"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Time"))
            ' Biological_Intent re-checks five cells, itself included. Tissue_Anatomy and
            ' Biological_Individual_ID in turn re-check Biological_Intent, so each side of those
            ' pairs refreshes the other.
            Case Results_.Biological_Intent
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Group_Summary_Count_or_Weight"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Characteristic_Name"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Tissue_Anatomy"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Biological_Intent"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Biological_Individual_ID"))
            ' ERR69, ERR70 and ERR71 skip their Result_Text rules when Characteristic_Name
            ' contains CHOICE LIST in any case. A name change can therefore switch those rules on
            ' or off for the same Result_Text, and re-checking Result_Text here brings it in line
            ' with the new name.
            Case Results_.Characteristic_Name
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Text"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Filtered_Fraction"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analytical_Method_ID"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Method_Speciation"))
            ' Each frequency-class descriptor re-checks its set's unit and bounds, and each of
            ' those re-checks the descriptor.
            Case Results_.Frequency_Class_Descriptor_1
                ' Editing a descriptor re-checks the other three columns of its set, in the order
                ' unit, lower bound, upper bound.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Frequency_Class_Bounds_Unit_1"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Frequency_Class_Lower_Bound_1"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Frequency_Class_Upper_Bound_1"))
            ' An edit to a unit or a bound re-checks only the descriptor of its own set. Within
            ' this method, set 1 never reaches sets 2 or 3.
            Case Results_.Frequency_Class_Bounds_Unit_1, Results_.Frequency_Class_Lower_Bound_1, Results_.Frequency_Class_Upper_Bound_1
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Frequency_Class_Descriptor_1"))
            ' Sets 2 and 3 repeat the set-1 pattern with their own numbered columns.
            Case Results_.Frequency_Class_Descriptor_2
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Frequency_Class_Bounds_Unit_2"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Frequency_Class_Lower_Bound_2"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Frequency_Class_Upper_Bound_2"))
            Case Results_.Frequency_Class_Bounds_Unit_2, Results_.Frequency_Class_Lower_Bound_2, Results_.Frequency_Class_Upper_Bound_2
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Frequency_Class_Descriptor_2"))
            Case Results_.Frequency_Class_Descriptor_3
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Frequency_Class_Bounds_Unit_3"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Frequency_Class_Lower_Bound_3"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Frequency_Class_Upper_Bound_3"))
            Case Results_.Frequency_Class_Bounds_Unit_3, Results_.Frequency_Class_Lower_Bound_3, Results_.Frequency_Class_Upper_Bound_3
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Frequency_Class_Descriptor_3"))
            ' The two group-summary columns each re-check the other.
            Case Results_.Group_Summary_Count_or_Weight_Unit
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Group_Summary_Count_or_Weight"))
            Case Results_.Group_Summary_Count_or_Weight
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Group_Summary_Count_or_Weight_Unit"))
            ' The ID re-checks itself and then its context.
            Case Results_.Lab_Sample_Preparation_ID
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_Preparation_ID"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_Preparation_ID_Context"))
            ' ERR68 puts ERR28 on Limit_Comment only while all three limits are null. ERR89 puts
            ' ERR125 on a null Result_Unit once any limit is present. For example, with a
            ' Limit_Comment and no limits, entering 0.5 here removes the condition for ERR28. If
            ' Result_Unit is empty, the same entry meets the condition for ERR125.
            Case Results_.Lower_Quantification_Limit
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Limit_Comment"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Detection_Condition"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Text"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Method_Detection_Limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Upper_Quantification_Limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Unit"))
            ' This is the same set as for the lower limit, with Lower_Quantification_Limit in
            ' place of the upper one.
            Case Results_.Upper_Quantification_Limit
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Limit_Comment"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Detection_Condition"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Text"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Method_Detection_Limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lower_Quantification_Limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Unit"))
            ' This is the same set again, with both quantification limits as the other two limit
            ' columns.
            Case Results_.Method_Detection_Limit
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Limit_Comment"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Detection_Condition"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Text"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lower_Quantification_Limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Upper_Quantification_Limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Unit"))
            ' A change here re-checks unit, type, status, detection condition and all three limit
            ' columns.
            Case Results_.Result_Text
                ' ERR69, ERR70 and ERR71 can rewrite the row from this column. With an empty
                ' condition and Method_Detection_Limit, "<0.5" becomes condition "Not Detected",
                ' limit "0.5" and a null Result_Text. The re-checks below include the condition
                ' and all three limits, which covers every cell those rewrites write.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Type"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Status"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Detection_Condition"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Method_Detection_Limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Upper_Quantification_Limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lower_Quantification_Limit"))
            ' A qualifier edit re-checks Result_Text, the detection condition and the three
            ' limits. Unlike a Result_Text edit, it leaves unit, type and status alone.
            Case Results_.Result_Qualifier
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Text"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Detection_Condition"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Method_Detection_Limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Upper_Quantification_Limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lower_Quantification_Limit"))
            ' The preparation start date re-checks itself and its time. The zone is reached only
            ' from time and zone edits.
            Case Results_.Lab_Sample_Preparation_Start_Date
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_Preparation_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_Preparation_Start_Time"))
            Case Results_.Lab_Sample_Preparation_Start_Time
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_Preparation_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_Preparation_Start_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_Preparation_Start_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_Preparation_Start_Time_Zone"))
            ' A zone edit re-checks the time before the zone. This is the reverse of the analysis
            ' zone case, which checks the zone first.
            Case Results_.Lab_Sample_Preparation_Start_Time_Zone
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_Preparation_Start_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_Preparation_Start_Time_Zone"))
            ' Each of the three resource columns re-checks all three, so a resource entry stays
            ' checked as a unit whichever part changes.
            Case Results_.File_Name_or_Resource_ID, Results_.Resource_Date, Results_.Resource_Title_Name
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Resource_Title_Name"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("File_Name_or_Resource_ID"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Resource_Date"))
            ' Only the context is re-checked here. Activity_ID and Characteristic_Name edits
            ' re-check Analytical_Method_ID itself.
            Case Results_.Analytical_Method_ID
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analytical_Method_ID_Context"))
            ' Result_Depth_Height_Measure and its unit re-check each other.
            Case Results_.Result_Depth_Height_Measure_Unit
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Depth_Height_Measure"))
            Case Results_.Result_Depth_Height_Measure
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Depth_Height_Measure_Unit"))
            ' ERR73, ERR74 and ERR75 each tie one condition to one limit. For example, a condition
            ' changed to "Not Detected" while Method_Detection_Limit is null meets the rule for
            ' ERR36 on that limit. This is why all three limits are re-checked.
            Case Results_.Result_Detection_Condition
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Result_Text"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Method_Detection_Limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Upper_Quantification_Limit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lower_Quantification_Limit"))
            ' Tissue_Anatomy re-checks only Biological_Intent, and Biological_Intent edits
            ' re-check Tissue_Anatomy in return.
            Case Results_.Tissue_Anatomy
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Biological_Intent"))
            ' Biological_Individual_ID opens the range that IsBiologicalResult treats as
            ' biological, so this re-check repeats the one made before the Select.
            Case Results_.Biological_Individual_ID
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Biological_Intent"))
            ' The columns listed from here to the end run no re-check when edited. Any column
            ' not listed at all behaves the same way, because the Select has no Case Else.
            Case Results_.Method_Speciation
            Case Results_.Filtered_Fraction
            ' Result_Unit is re-checked by edits to Result_Text and to each of the three limits,
            ' but an edit to it re-checks no other cell.
            Case Results_.Result_Unit
            Case Results_.Result_Status
            Case Results_.Result_Type
            Case Results_.Result_Comment
            Case Results_.Result_Depth_Altitude_Reference_Point
            Case Results_.Analytical_Remark
            Case Results_.Lab_ID
            Case Results_.Lab_Remark_Code
            Case Results_.Lab_Accreditation_Indicator
            Case Results_.Lab_Accreditation_Authority_Name
            Case Results_.Lab_Batch_ID
            Case Results_.Dilution_Factor
            Case Results_.Num_of_Replicates
            ' Activity_ID edits re-check Data_Logger_Line_Name, but editing it re-checks nothing.
            Case Results_.Data_Logger_Line_Name
            Case Results_.Subject_Taxon
            Case Results_.Unidentified_Species_ID
            Case Results_.Cell_Form
            Case Results_.Cell_Shape
            Case Results_.Habit_Name_1
            Case Results_.Habit_Name_2
            Case Results_.Habit_Name_3
            Case Results_.Voltinism
            Case Results_.Pollution_Tolerance
            Case Results_.Pollution_Tolerance_Scale
            Case Results_.Trophic_Level
            Case Results_.Functional_Feeding_Group_1
            Case Results_.Functional_Feeding_Group_2
            ' Functional_Feeding_Group_3 closes the range that IsBiologicalResult treats as
            ' biological. This empty case therefore still follows the Biological_Intent re-check
            ' made before the Select.
            Case Results_.Functional_Feeding_Group_3
            Case Results_.Resource_Creator_Name
            Case Results_.Resource_Publisher_Name
            Case Results_.Resource_Publication_Year
            Case Results_.Resource_Volume_Pages
            Case Results_.Resource_Subject_Text
        End Select
    End Sub

End Class

' Cross-table validation rules that run on a changed row and compare it with other tables held by
' the handler (Activities, Result, Indices, Projects, Locations) and with reference tables
' (rt_county, dtResultValue, dtActivityType, rt_analyte_detail). Some rules also query the
' database through HasDatabaseRecord. Each rule works out one condition and then calls AddError or
' RemoveError for its error code on the affected column. Because the "not applicable" branches
' call RemoveError too, running a rule again after an edit can take back an error it set earlier.
' Every Select filter doubles single quotes in the row's values, and comment rows found by
' IsCommentRow are not counted as matching parents. ERR57 works on the row-level error string
' through the shared RowError parser instead of on a column.
Imports EarthSoft.EDP
Imports EarthSoft.Common.Data
Imports log4net
Imports System.Text.RegularExpressions

Partial Public Class ALLAFENHandler
    Inherits EddCustomHandler


#Region "ERR-48 Tissue Sample contents do not match activity medium"
    ''' <summary>
    ''' The changed row's table name picks which side of the tissue link is checked, so the same
    ''' rule runs for edits to both Activities and Results.
    ''' </summary>
    Private Sub ERR48(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim eddRow As DataRow = e.Row
        Select Case eddRow.Table.TableName.ToLower
            Case "activities"
                ' An activity is flagged on Medium when its Medium is blank or not TISSUE and any
                ' result under the same Activity_ID has Biological_Intent 'Tissue'. For example,
                ' Medium 'Water' with one such result is flagged, and Medium 'tissue' is cleared
                ' through the outer Else because the ToUpper compare ignores case.
                If Not eddRow.IsNull("Activity_ID") AndAlso eddRow("Activity_ID").ToString.Length > 0 AndAlso (eddRow.IsNull("Medium") OrElse eddRow("Medium").ToString.ToUpper <> "TISSUE") Then
                    ' The literal 'Tissue' inside a DataTable.Select expression follows the Result
                    ' table's CaseSensitive setting, not the ToUpper compare used on the row
                    ' itself.
                    Dim ResultRows() As DataRow = Result.Select(String.Format("Activity_ID='{0}' and Biological_Intent='Tissue'", eddRow("Activity_ID").ToString.Replace("'", "''")))
                    If ResultRows.Length > 0 Then
                        AddError(e.Row, e.Row.Table.Columns("Medium"), EddErrors.ActivityMedium)
                    Else
                        RemoveError(e.Row, e.Row.Table.Columns("Medium"), EddErrors.ActivityMedium)
                    End If
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Medium"), EddErrors.ActivityMedium)
                End If
            ' On the result side, a result whose intent is not Tissue under an activity with
            ' Medium 'Tissue' is flagged on both Tissue_Anatomy and Biological_Intent, so the
            ' mismatch shows on either column.
            Case "results"
                If Not eddRow.IsNull("Activity_ID") AndAlso eddRow("Activity_ID").ToString.Length > 0 Then
                    If eddRow.IsNull("Biological_Intent") OrElse eddRow("Biological_Intent").ToString.ToUpper <> "TISSUE" Then
                        Dim activityRows() As DataRow = Activities.Select(String.Format("Activity_ID='{0}' and Medium='Tissue'", eddRow("Activity_ID").ToString.Replace("'", "''")))
                        If activityRows.Length > 0 Then
                            AddError(e.Row, e.Row.Table.Columns("Tissue_Anatomy"), EddErrors.ActivityMedium)
                            AddError(e.Row, e.Row.Table.Columns("Biological_Intent"), EddErrors.ActivityMedium)
                        Else
                            RemoveError(e.Row, e.Row.Table.Columns("Biological_Intent"), EddErrors.ActivityMedium)
                            RemoveError(e.Row, e.Row.Table.Columns("Tissue_Anatomy"), EddErrors.ActivityMedium)
                        End If
                    ElseIf eddRow("Biological_Intent").ToString.ToUpper = "TISSUE" Then
                        ' With intent Tissue, the only thing still required is Tissue_Anatomy, and
                        ' Biological_Intent is cleared because it now agrees with the activity.
                        If eddRow.IsNull("Tissue_Anatomy") Then
                            AddError(e.Row, e.Row.Table.Columns("Tissue_Anatomy"), EddErrors.ActivityMedium)
                            RemoveError(e.Row, e.Row.Table.Columns("Biological_Intent"), EddErrors.ActivityMedium)
                        Else
                            RemoveError(e.Row, e.Row.Table.Columns("Tissue_Anatomy"), EddErrors.ActivityMedium)
                            RemoveError(e.Row, e.Row.Table.Columns("Biological_Intent"), EddErrors.ActivityMedium)
                        End If
                    Else
                        RemoveError(e.Row, e.Row.Table.Columns("Tissue_Anatomy"), EddErrors.ActivityMedium)
                        RemoveError(e.Row, e.Row.Table.Columns("Biological_Intent"), EddErrors.ActivityMedium)
                    End If
                Else
                    ' Without an Activity_ID there is no activity to compare against, so only the
                    ' anatomy requirement for a Tissue intent is left. A DBNull intent gives an
                    ' empty string from ToString and ends in the clearing branch.
                    RemoveError(e.Row, e.Row.Table.Columns("Biological_Intent"), EddErrors.ActivityMedium)

                    If eddRow("Biological_Intent").ToString.ToUpper = "TISSUE" Then
                        If eddRow.IsNull("Tissue_Anatomy") Then
                            AddError(e.Row, e.Row.Table.Columns("Tissue_Anatomy"), EddErrors.ActivityMedium)
                        Else
                            RemoveError(e.Row, e.Row.Table.Columns("Tissue_Anatomy"), EddErrors.ActivityMedium)
                        End If
                    Else
                        RemoveError(e.Row, e.Row.Table.Columns("Tissue_Anatomy"), EddErrors.ActivityMedium)
                    End If
                End If
        End Select
    End Sub
#End Region

#Region "ERR-50 Activity Lower Depth is required if Activity Upper Depth has a value and vice versa."
    ''' <summary>
    ''' The two depths go as a pair. Each column is flagged only when it is empty and the other one
    ''' is filled, and both columns use ActivityLowerDepthReq. For example, Upper 5 with Lower empty
    ''' flags Lower and clears Upper, while both empty or both filled clears both. ToString is
    ''' compared with String.Empty, so DBNull counts as empty here.
    ''' </summary>
    Private Sub ERR50(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim eddRow As DataRow = e.Row
        If eddRow("Activity_Upper_Depth").ToString = String.Empty AndAlso eddRow("Activity_Lower_Depth").ToString <> String.Empty Then
            AddError(e.Row, e.Row.Table.Columns("Activity_Upper_Depth"), EddErrors.ActivityLowerDepthReq)

        Else
            RemoveError(e.Row, e.Row.Table.Columns("Activity_Upper_Depth"), EddErrors.ActivityLowerDepthReq)
        End If
        If eddRow("Activity_Lower_Depth").ToString = String.Empty AndAlso eddRow("Activity_Upper_Depth").ToString <> String.Empty Then
            AddError(e.Row, e.Row.Table.Columns("Activity_Lower_Depth"), EddErrors.ActivityLowerDepthReq)

        Else
            RemoveError(e.Row, e.Row.Table.Columns("Activity_Lower_Depth"), EddErrors.ActivityLowerDepthReq)
        End If
    End Sub
#End Region

#Region "ERR-51 Activity Depths are required for sample-integrated vertical profile"
    ''' <summary>
    ''' Only Activity_Type 'Sample-Integrated Vertical Profile' (any case) makes the depths
    ''' required, and each missing depth is flagged on its own column. Any other type clears both,
    ''' so changing the type takes back earlier errors. IsNull is used, so an empty non-null string
    ''' passes here, unlike in ERR50.
    ''' </summary>
    Private Sub ERR51(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim eddRow As DataRow = e.Row
        If eddRow("Activity_Type").ToString.ToUpper = "SAMPLE-INTEGRATED VERTICAL PROFILE" Then
            If eddRow.IsNull("Activity_Upper_Depth") Then
                AddError(e.Row, e.Row.Table.Columns("Activity_Upper_Depth"), EddErrors.ActivityDepthsIntgReq)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Activity_Upper_Depth"), EddErrors.ActivityDepthsIntgReq)
            End If
            If eddRow.IsNull("Activity_Lower_Depth") Then
                AddError(e.Row, e.Row.Table.Columns("Activity_Lower_Depth"), EddErrors.ActivityDepthsIntgReq)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Activity_Lower_Depth"), EddErrors.ActivityDepthsIntgReq)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Activity_Upper_Depth"), EddErrors.ActivityDepthsIntgReq)
            RemoveError(e.Row, e.Row.Table.Columns("Activity_Lower_Depth"), EddErrors.ActivityDepthsIntgReq)
        End If
    End Sub
#End Region

#Region "ERR-52 DataField Activity.Index_ID must have a matching parent record in dt_bio_habitat_index.sys_char_code"
    ''' <summary>
    ''' Index_ID is matched without regard to case against non-comment rows of
    ''' Indices.Bio_Habitat_Index_ID by a linear scan that stops at the first hit. When Indices has
    ''' no rows the rule clears instead of flagging, so a row is flagged only when index rows exist
    ''' and none match. For example, 'abc' matches 'ABC'.
    ''' </summary>
    Private Sub ERR52(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim eddRow As DataRow = e.Row
        If Not eddRow.IsNull("Index_ID") AndAlso Indices.Rows.Count > 0 Then

            Dim notFound As Boolean = True
            For Each indexRow As DataRow In Indices.Rows
                If indexRow("Bio_Habitat_Index_ID").ToString.ToUpper = eddRow("Index_ID").ToString.ToUpper AndAlso Not IsCommentRow(indexRow) Then
                    notFound = False
                    Exit For
                End If
            Next
            If notFound Then
                AddError(e.Row, e.Row.Table.Columns("Index_ID"), EddErrors.TableReact2)

            Else
                RemoveError(e.Row, e.Row.Table.Columns("Index_ID"), EddErrors.TableReact2)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Index_ID"), EddErrors.TableReact2)
        End If
    End Sub
#End Region

#Region "ERR-53 County_Code must have a matching parent record in rt_county.county_name relative to State_Code"
    Private Sub ERR53(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim eddRow As DataRow = e.Row

        ' Skip validation if rt_county table is not in the EDD package
        ' In DB context, the table is not in the table list
        If Not FormatDefinition.package.Tables.Contains("rt_county") Then
            Exit Sub
        End If

        ' The current error text of County_Code is parsed into the shared _Err parser so that a
        ' CommentNotAllow code already on the column stops the lookup. This must run before
        ' _Err.Check, because _Err holds whatever was parsed last.
        _Err.Parse(e.Row.GetColumnError(e.Row.Table.Columns("County_Code")))
        'The field has IsRequiredDependent="true" or "Table_Counties.State_Code <> EMPTY and County_Code <> EMPTY "
        If eddRow("State_Code").ToString <> String.Empty AndAlso eddRow("County_Code").ToString <> String.Empty AndAlso Not _Err.Check(EddErrors.CommentNotAllow) Then
            ' A match needs county_name and state_code to both equal the row's values, so a county
            ' name listed only under a different State_Code is still flagged. If either code is
            ' empty the rule clears instead.
            Dim rows() As DataRow = rt_county.Select(String.Format("county_name = '{0}' and state_code = '{1}'", e.Row("County_Code").ToString.Replace("'", "''"), e.Row("State_Code").ToString.Replace("'", "''")))
            If rows.Count() <= 0 Then
                AddError(e.Row, e.Row.Table.Columns("County_Code"), EddErrors.TableReact1)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("County_Code"), EddErrors.TableReact1)
            End If

        Else
            RemoveError(e.Row, e.Row.Table.Columns("County_Code"), EddErrors.TableReact1)

        End If
    End Sub
#End Region

#Region "ERR-54 DataField Results.Result_Text must have a matching parent record in dt_result_value.result_code relative to Characteristic_Name"
    ''' <summary>
    ''' Result_Text is limited only for characteristics named as choice lists. A null Result_Text or
    ''' Characteristic_Name clears the error.
    ''' </summary>
    Private Sub ERR54(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim eddRow As DataRow = e.Row
        If eddRow.IsNull("Result_Text") OrElse eddRow.IsNull("Characteristic_Name") Then
            RemoveError(e.Row, e.Row.Table.Columns("Result_Text"), EddErrors.ResultTextChoiceList)
        Else
            Dim characteristicName As String = eddRow("Characteristic_Name").ToString.Trim()
            ' The pattern needs at least one character before "choice list". The inline (?i) makes
            ' the rest of the match ignore case, and the parentheses are optional. "Habitat
            ' (Choice List)" matches, but a trimmed "Choice List" on its own does not, so it is
            ' never checked.
            If Regex.IsMatch(characteristicName, ".+(?i)(\(?choice list\)?)") Then
                ' Both the characteristic name and Result_Text are trimmed before the lookup. The
                ' pair must appear together as characteristic_name and result_code in
                ' dtResultValue.
                Dim rsltVals() As DataRow = dtResultValue.Select(String.Format("characteristic_name = '{0}' and result_code='{1}'", characteristicName.Replace("'", "''"), eddRow("Result_Text").ToString.Trim.Replace("'", "''")))
                If rsltVals.Length > 0 Then
                    RemoveError(e.Row, e.Row.Table.Columns("Result_Text"), EddErrors.ResultTextChoiceList)

                Else
                    AddError(e.Row, e.Row.Table.Columns("Result_Text"), EddErrors.ResultTextChoiceList)

                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Result_Text"), EddErrors.ResultTextChoiceList)
            End If
        End If
    End Sub
#End Region

#Region "ERR-55 Analytical_Method_ID is required if the Activity_Type requires an analytical method"
    ''' <summary>
    ''' The requirement comes from the activity's type. Activity_ID leads to the first non-comment
    ''' Activities row, whose Activity_Type leads to dtActivityType.activity_code. If any link is
    ''' missing (Activity_ID is null, Activities is empty, only comment rows match, or no type row
    ''' exists), the error is cleared.
    ''' </summary>
    Private Sub ERR55(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim eddRow As DataRow = e.Row
        If eddRow.IsNull("Analytical_Method_ID") AndAlso Not eddRow.IsNull("Activity_ID") AndAlso Activities.Rows.Count > 0 Then
            Dim activityRows() As DataRow = Activities.Select(String.Format("Activity_ID='{0}'", eddRow("Activity_ID").ToString.Replace("'", "''")))
            Dim activityRow As DataRow = Nothing
            For Each aRow As DataRow In activityRows
                If Not IsCommentRow(aRow) Then
                    activityRow = aRow
                    Exit For
                End If
            Next
            If activityRow IsNot Nothing Then
                Dim activityTypeRows() As DataRow = dtActivityType.Select(String.Format("activity_code='{0}'", activityRow("Activity_Type").ToString.Replace("'", "''")))
                If activityTypeRows.Length > 0 Then
                    ' Only the first matching activity type row is read, and only "Y" (any case)
                    ' makes Analytical_Method_ID required.
                    If activityTypeRows(0)("analytical_method_required").ToString.ToUpper = "Y" Then
                        AddError(e.Row, e.Row.Table.Columns("Analytical_Method_ID"), EddErrors.RequiredDependent)
                    Else
                        RemoveError(e.Row, e.Row.Table.Columns("Analytical_Method_ID"), EddErrors.RequiredDependent)
                    End If
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Analytical_Method_ID"), EddErrors.RequiredDependent)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Analytical_Method_ID"), EddErrors.RequiredDependent)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Analytical_Method_ID"), EddErrors.RequiredDependent)
        End If
    End Sub
#End Region

#Region "ERR56 Required if Activity_Type is not for field generated data only"
    ''' <summary>
    ''' Unlike ERR55, the activity type is read from this row's own Activity_Type column. A type
    ''' that is not found in dtActivityType clears the error, and so does a filled Location_ID.
    ''' </summary>
    Private Sub ERR56(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim eddRow As DataRow = e.Row
        If eddRow.IsNull("Location_ID") AndAlso Not eddRow.IsNull("Activity_Type") Then
            Dim activityTypeRows() As DataRow = dtActivityType.Select(String.Format("activity_code='{0}'", eddRow("Activity_Type").ToString.Replace("'", "''")))
            If activityTypeRows.Length > 0 Then
                If activityTypeRows(0)("location_required").ToString.ToUpper = "Y" Then
                    AddError(e.Row, e.Row.Table.Columns("Location_ID"), EddErrors.RequiredDependent)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Location_ID"), EddErrors.RequiredDependent)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Location_ID"), EddErrors.RequiredDependent)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Location_ID"), EddErrors.RequiredDependent)
        End If
    End Sub
#End Region

#Region "ERR57 A row following a data row is expected to be a comment row"
    ''' <summary>
    ''' A non-comment row is flagged when any earlier row in the table is also a non-comment row, so
    ''' only the first data row may follow comment rows. For example, in [comment, data] row 1
    ''' passes, while in [data, comment, data] row 2 is flagged because row 0 is data. The row error
    ''' string is parsed and rebuilt so that other codes in RowError are kept.
    ''' </summary>
    Public Sub ERR57(ByVal e As System.Data.DataRowChangeEventArgs)
        Dim eddTable As EddTable = e.Row.Table
        Dim rowIndex As Integer = e.Row.Table.Rows.IndexOf(e.Row)
        If rowIndex > 0 And Not IsCommentRow(e.Row) Then
            ' The scan walks backward from the previous row and stops at the first non-comment row
            ' it finds. Exit Sub then skips the removal at the end.
            For i As Integer = rowIndex - 1 To 0 Step -1
                If Not IsCommentRow(eddTable.Rows(i)) Then
                    RowError.Parse(e.Row.RowError)
                    RowError.Add(EddErrors.ExpectedComment)
                    e.Row.RowError = RowError.ToString()
                    Exit Sub
                End If
            Next
        End If
        ' This is reached for the first row, for a comment row, or for a data row with only
        ' comment rows above it, and removes ExpectedComment in each of these cases.
        RowError.Parse(e.Row.RowError)
        RowError.Remove(EddErrors.ExpectedComment)
        e.Row.RowError = RowError.ToString()
    End Sub
#End Region


#Region "ERR58 Some data required for publication or literature reference"
    ''' <summary>
    ''' The three reference fields go together. Any one filled makes the other two required, and
    ''' each missing one is flagged on its own column. For example, only Resource_Date filled flags
    ''' the title and the file name and clears the date, and all three blank clears all three.
    ''' </summary>
    Private Sub ERR58(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim eddRow As DataRow = e.Row
        If eddRow.IsNull("Resource_Title_Name") AndAlso (Not eddRow.IsNull("File_Name_or_Resource_ID") OrElse Not eddRow.IsNull("Resource_Date")) Then
            AddError(e.Row, e.Row.Table.Columns("Resource_Title_Name"), EddErrors.RequiredPublicationLiteratureReference)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Resource_Title_Name"), EddErrors.RequiredPublicationLiteratureReference)
        End If

        If eddRow.IsNull("File_Name_or_Resource_ID") AndAlso (Not eddRow.IsNull("Resource_Title_Name") OrElse Not eddRow.IsNull("Resource_Date")) Then
            AddError(e.Row, e.Row.Table.Columns("File_Name_or_Resource_ID"), EddErrors.RequiredPublicationLiteratureReference)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("File_Name_or_Resource_ID"), EddErrors.RequiredPublicationLiteratureReference)
        End If
        If eddRow.IsNull("Resource_Date") AndAlso (Not eddRow.IsNull("File_Name_or_Resource_ID") OrElse Not eddRow.IsNull("Resource_Title_Name")) Then
            AddError(e.Row, e.Row.Table.Columns("Resource_Date"), EddErrors.RequiredPublicationLiteratureReference)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Resource_Date"), EddErrors.RequiredPublicationLiteratureReference)
        End If

    End Sub
#End Region

#Region "ERR59 Fraction is required if value of CAS_RN (dt_analyte_detail) needs fraction type"
    ''' <summary>
    ''' GetCasRn turns the row's characteristic into a CAS number, which is looked up in
    ''' rt_analyte_detail. The rule clears when that table is not loaded, Characteristic_Name is
    ''' null, no CAS number results, or no analyte row matches.
    ''' </summary>
    Private Sub ERR59(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim eddRow As DataRow = e.Row
        If rt_analyte_detail IsNot Nothing AndAlso Not eddRow.IsNull("Characteristic_Name") Then
            Dim casrn = GetCasRn(e.Row)
            If Not String.IsNullOrEmpty(casrn) Then
                Dim aRows() As DataRow = rt_analyte_detail.Select(String.Format("cas_rn = '{0}'", casrn.Replace("'", "''")))
                If aRows.Length > 0 Then
                    ' fraction_required_yn is compared with "Y" case-sensitively, unlike ERR55.
                    ' The Filtered_Fraction value is passed through Remap with the analyte row,
                    ' and it is that result, upper-cased, that must not be "NA".
                    If aRows(0)("fraction_required_yn").ToString = "Y" AndAlso Remap(eddRow("Filtered_Fraction"), "Filtered_Fraction", e.Row, "fraction", aRows(0)).ToString.ToUpper = "NA" Then
                        AddError(e.Row, e.Row.Table.Columns("Filtered_Fraction"), EddErrors.FilteredFractionMustReported)
                    Else
                        RemoveError(e.Row, e.Row.Table.Columns("Filtered_Fraction"), EddErrors.FilteredFractionMustReported)
                    End If
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Filtered_Fraction"), EddErrors.FilteredFractionMustReported)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Filtered_Fraction"), EddErrors.FilteredFractionMustReported)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Filtered_Fraction"), EddErrors.FilteredFractionMustReported)
        End If
    End Sub
#End Region

#Region "ERR90 Analytical_Method_ID is required if CAS_RN (dt_analyte_detail) requires method to be reported"
    ''' <summary>
    ''' This uses the same CAS lookup chain as ERR59. Here method_required_yn "Y" with an empty
    ''' Analytical_Method_ID is flagged with AnalyticalMethodRequired, a different code from the
    ''' RequiredDependent that ERR55 sets on the same column.
    ''' </summary>
    Private Sub ERR90(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim eddRow As DataRow = e.Row
        If rt_analyte_detail IsNot Nothing AndAlso Not eddRow.IsNull("Characteristic_Name") Then
            Dim casrn = GetCasRn(e.Row)
            If Not String.IsNullOrEmpty(casrn) Then
                Dim aRows() As DataRow = rt_analyte_detail.Select(String.Format("cas_rn = '{0}'", casrn.Replace("'", "''")))
                If aRows.Length > 0 Then
                    If aRows(0)("method_required_yn").ToString = "Y" AndAlso String.IsNullOrEmpty(eddRow("Analytical_Method_ID").ToString) Then
                        AddError(e.Row, e.Row.Table.Columns("Analytical_Method_ID"), EddErrors.AnalyticalMethodRequired)
                    Else
                        RemoveError(e.Row, e.Row.Table.Columns("Analytical_Method_ID"), EddErrors.AnalyticalMethodRequired)
                    End If
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Analytical_Method_ID"), EddErrors.AnalyticalMethodRequired)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Analytical_Method_ID"), EddErrors.AnalyticalMethodRequired)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Analytical_Method_ID"), EddErrors.AnalyticalMethodRequired)
        End If

    End Sub
#End Region

#Region "ERR91 Method_Speciation is required if CAS_RN (dt_analyte_detail) requires speciation to be reported"
    ''' <summary>
    ''' This uses the same CAS lookup chain. When speciation_required_yn is "Y", a Method_Speciation
    ''' of "NONE" (any case) is treated the same as a missing value.
    ''' </summary>
    Private Sub ERR91(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim eddRow As DataRow = e.Row
        If rt_analyte_detail IsNot Nothing AndAlso Not eddRow.IsNull("Characteristic_Name") Then
            Dim casrn = GetCasRn(e.Row)
            If Not String.IsNullOrEmpty(casrn) Then
                Dim aRows() As DataRow = rt_analyte_detail.Select(String.Format("cas_rn = '{0}'", casrn.Replace("'", "''")))
                If aRows.Length > 0 Then
                    If aRows(0)("speciation_required_yn").ToString = "Y" AndAlso (eddRow.IsNull("Method_Speciation") Or eddRow("Method_Speciation").ToString.ToUpper = "NONE") Then
                        AddError(e.Row, e.Row.Table.Columns("Method_Speciation"), EddErrors.SpeciationRequired)
                    Else
                        RemoveError(e.Row, e.Row.Table.Columns("Method_Speciation"), EddErrors.SpeciationRequired)
                    End If
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Method_Speciation"), EddErrors.SpeciationRequired)
                End If
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Method_Speciation"), EddErrors.SpeciationRequired)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Method_Speciation"), EddErrors.SpeciationRequired)
        End If

    End Sub
#End Region

#Region "ERR92 Subject Taxon is required when medium is Biological or Tissue"
    ''' <summary>
    ''' Subject_Taxon is required when the result's activity has Medium 'Biological' or 'Tissue'.
    ''' The two media are looked up by separate Selects, Biological first. A blank Activity_ID or a
    ''' filled Subject_Taxon clears the error.
    ''' </summary>
    Private Sub ERR92(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim eddRow As DataRow = e.Row
        If Not eddRow.IsNull("Activity_ID") AndAlso eddRow("Activity_ID").ToString.Length > 0 AndAlso String.IsNullOrEmpty(eddRow("Subject_Taxon").ToString) Then
            Dim activityId = eddRow("Activity_ID").ToString.Replace("'", "''")
            Dim activityRows() As DataRow = Activities.Select(String.Format("Activity_ID='{0}' and Medium='Biological'", activityId))
            If activityRows.Length > 0 Then
                AddError(e.Row, e.Row.Table.Columns("Subject_Taxon"), EddErrors.SubjectTaxonMedium)
            Else
                activityRows = Activities.Select(String.Format("Activity_ID='{0}' and Medium='Tissue'", activityId))
                If activityRows.Length > 0 Then
                    AddError(e.Row, e.Row.Table.Columns("Subject_Taxon"), EddErrors.SubjectTaxonMedium)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Subject_Taxon"), EddErrors.SubjectTaxonMedium)
                End If
            End If

        Else
            RemoveError(e.Row, e.Row.Table.Columns("Subject_Taxon"), EddErrors.SubjectTaxonMedium)
        End If
    End Sub
#End Region

#Region "ERR93 Biological_Individual_ID is required when Biological_Intent is Individual"
    ''' <summary>
    ''' Biological_Intent 'Individual' (any case) makes Biological_Individual_ID required. ToString
    ''' turns DBNull into an empty string, so a null ID counts as missing.
    ''' </summary>
    Private Sub ERR93(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim eddRow As DataRow = e.Row
        If eddRow("Biological_Intent").ToString.ToUpper = "INDIVIDUAL" AndAlso String.IsNullOrEmpty(eddRow("Biological_Individual_ID").ToString) Then
            AddError(e.Row, e.Row.Table.Columns("Biological_Individual_ID"), EddErrors.BlnkIndvdReprted)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Biological_Individual_ID"), EddErrors.BlnkIndvdReprted)
        End If
    End Sub
#End Region

#Region "ERR67 Project_ID should exist in dt_task.task_code"
    ''' <summary>
    ''' The rule runs only when the package has a database connection. A non-comment Projects row
    ''' with the same Project_ID is enough. Otherwise a dt_task.task_code for the row's facility
    ''' must exist, and both branches below fall back to that same database check.
    ''' </summary>
    Private Sub ERR67(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim eddRow As DataRow = e.Row
        If Not eddRow.IsNull("Project_ID") AndAlso Not (FormatDefinition.package.Connection Is Nothing) Then
            Dim projectId As String = eddRow("Project_ID").ToString()
            Dim rows() As DataRow = Projects.Select(String.Format("Project_ID='{0}'", projectId.Replace("'", "''")))
            If rows.Length > 0 Then
                ' There's a new record or a record existig in database with a corresponding record in dt_task
                For Each row As DataRow In rows
                    If IsCommentRow(row) Then
                        Continue For
                    End If
                    RemoveError(e.Row, e.Row.Table.Columns("Project_ID"), EddErrors.TableReact2)
                    Exit Sub
                Next
                If HasDatabaseRecord(e.Row, "dt_task", "task_code", projectId) Then
                    RemoveError(e.Row, e.Row.Table.Columns("Project_ID"), EddErrors.TableReact2)
                Else
                    AddError(e.Row, e.Row.Table.Columns("Project_ID"), EddErrors.TableReact2)
                End If
            Else ' No records in Projects Table
                ' There's no record in the Projects table, so a corresponding record in dt_task is required
                If HasDatabaseRecord(e.Row, "dt_task", "task_code", projectId) Then
                    RemoveError(e.Row, e.Row.Table.Columns("Project_ID"), EddErrors.TableReact2)
                Else
                    AddError(e.Row, e.Row.Table.Columns("Project_ID"), EddErrors.TableReact2)
                End If
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Project_ID"), EddErrors.TableReact2)
        End If
    End Sub
#End Region

#Region "ERR60 Location_ID should exist in dt_locations.sys_loc_code"
    ''' <summary>
    ''' This follows the same pattern as ERR67. A non-comment Locations row with the same
    ''' Location_ID is enough, and otherwise dt_location.sys_loc_code must hold the value for the
    ''' row's facility.
    ''' </summary>
    Private Sub ERR60(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim eddRow As DataRow = e.Row
        If Not eddRow.IsNull("Location_ID") AndAlso Not (FormatDefinition.package.Connection Is Nothing) Then
            Dim locationId As String = eddRow("Location_ID").ToString()
            Dim rows() As DataRow = Locations.Select(String.Format("Location_ID='{0}'", locationId.Replace("'", "''")))
            If rows.Length > 0 Then
                ' There's a new record or a record existing in database with a corresponding record in dt_location
                For Each row As DataRow In rows
                    If IsCommentRow(row) Then
                        Continue For
                    End If
                    RemoveError(e.Row, e.Row.Table.Columns("Location_ID"), EddErrors.TableReact2)
                    Exit Sub
                Next
                If HasDatabaseRecord(e.Row, "dt_location", "sys_loc_code", locationId) Then
                    RemoveError(e.Row, e.Row.Table.Columns("Location_ID"), EddErrors.TableReact2)
                Else
                    AddError(e.Row, e.Row.Table.Columns("Location_ID"), EddErrors.TableReact2)
                End If
            Else ' No records in Locations Table
                ' There's no record in the Locations table, so a corresponding record in dt_location is required
                If HasDatabaseRecord(e.Row, "dt_location", "sys_loc_code", locationId) Then
                    RemoveError(e.Row, e.Row.Table.Columns("Location_ID"), EddErrors.TableReact2)
                Else
                    AddError(e.Row, e.Row.Table.Columns("Location_ID"), EddErrors.TableReact2)
                End If
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Location_ID"), EddErrors.TableReact2)
        End If

    End Sub

    ''' <summary>
    ''' The function returns True only when a query on tableName, filtered by the row's facility_id
    ''' and by columnName equal to value, returns at least one row. It returns False without
    ''' querying when there is no connection or the facility id is negative.
    ''' </summary>
    Private Function HasDatabaseRecord(ByVal eddRow As DataRow, ByVal tableName As String, ByVal columnName As String, ByVal value As String) As Boolean
        If FormatDefinition.package.Connection Is Nothing Then
            Return False
        End If
        Dim facilityId As String = CStr(GetFacilityID(eddRow))
        ' The facility id is converted to a string and then parsed as a number. A negative result,
        ' for example -1, means no facility, and the function returns False before any SQL is
        ' built.
        If CDbl(facilityId) < 0 Then Return False
        Dim sql As String = String.Format("select * from {0} where facility_id = {1} and {2} = '{3}'", tableName, facilityId, columnName, value.Replace("'", "''"))
        Dim tablefromDb As New DataSet()
        ' The results are loaded into a new DataSet under tableName, and the row count is read
        ' from that same table name.
        FormatDefinition.package.Connection.Fill(tablefromDb, tableName, New SafeSqlString(sql))
        If tablefromDb.Tables(tableName).Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "ERR76 Either Time of Day and Time Zone must be reported or both must be blank if either one is present"
    ''' <summary>
    ''' Start time and its zone go as a pair. Each column is flagged only when it is null and the
    ''' other one is set, so both set or both null clears both.
    ''' </summary>
    Public Sub ERR76(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim eddRow As DataRow = e.Row
        If eddRow.IsNull("Activity_Start_Time") AndAlso Not eddRow.IsNull("Activity_Start_Time_Zone") Then
            AddError(e.Row, e.Row.Table.Columns("Activity_Start_Time"), EddErrors.RequiredDependent)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Activity_Start_Time"), EddErrors.RequiredDependent)
        End If
        If eddRow.IsNull("Activity_Start_Time_Zone") AndAlso Not eddRow.IsNull("Activity_Start_Time") Then
            AddError(e.Row, e.Row.Table.Columns("Activity_Start_Time_Zone"), EddErrors.RequiredDependent)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Activity_Start_Time_Zone"), EddErrors.RequiredDependent)
        End If
    End Sub
#End Region

#Region "ERR61 Either Time of Day and Time Zone must be reported or both must be blank if either one is present"
    ''' <summary>
    ''' This is the same pairing as ERR76, applied to the end time and end time zone columns.
    ''' </summary>
    Public Sub ERR61(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim eddRow As DataRow = e.Row
        If eddRow.IsNull("Activity_End_Time") AndAlso Not eddRow.IsNull("Activity_End_Time_Zone") Then
            AddError(e.Row, e.Row.Table.Columns("Activity_End_Time"), EddErrors.RequiredDependent)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Activity_End_Time"), EddErrors.RequiredDependent)
        End If
        If eddRow.IsNull("Activity_End_Time_Zone") AndAlso Not eddRow.IsNull("Activity_End_Time") Then
            AddError(e.Row, e.Row.Table.Columns("Activity_End_Time_Zone"), EddErrors.RequiredDependent)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Activity_End_Time_Zone"), EddErrors.RequiredDependent)
        End If
    End Sub
#End Region

#Region "ERR62 Activity_ID must not exist in dt_activity.activity_code if Location_ID is not blank"
    ''' <summary>
    ''' An Activity_ID with no rows in Activities gets TableReact2; any other clears it. If rows
    ''' exist but none is a non-comment row with a Location_ID, it gets ActivityLocationRequired.
    ''' A blank Activity_ID clears both.
    ''' </summary>
    Public Sub ERR62(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim eddRow As DataRow = e.Row
        ' TableReact2 is cleared first, so only the branch with no matching activity has to add it
        ' back. ActivityLocationRequired is then settled in each branch.
        RemoveError(e.Row, e.Row.Table.Columns("Activity_ID"), EddErrors.TableReact2)
        If eddRow("Activity_ID").ToString <> String.Empty Then
            Dim activityRows() As DataRow = Activities.Select(String.Format("Activity_ID='{0}'", eddRow("Activity_ID").ToString.Replace("'", "''")))
            If activityRows.Length > 0 Then
                ' One non-comment row with a Location_ID is enough. If the only row with a
                ' location is a comment row, the Activity_ID is still flagged.
                For Each activityRow As DataRow In activityRows
                    If activityRow("Location_ID").ToString <> String.Empty AndAlso Not IsCommentRow(activityRow) Then
                        RemoveError(e.Row, e.Row.Table.Columns("Activity_ID"), EddErrors.ActivityLocationRequired)
                        Exit Sub
                    End If
                Next
                AddError(e.Row, e.Row.Table.Columns("Activity_ID"), EddErrors.ActivityLocationRequired)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Activity_ID"), EddErrors.ActivityLocationRequired)
                AddError(e.Row, e.Row.Table.Columns("Activity_ID"), EddErrors.TableReact2)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Activity_ID"), EddErrors.ActivityLocationRequired)
        End If
    End Sub
#End Region
End Class

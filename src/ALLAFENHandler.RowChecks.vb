' Validates rows of the handler's data tables as their columns change. Each private routine takes
' a DataColumnChangeEventArgs, tests one rule across the columns of e.Row, and calls AddError or
' RemoveError so the flag on the named column follows the row's current values. Place codes are
' looked up first in the in-memory Organization, Projects, Locations and Activities tables and
' then in the database. Each database answer, found or not, is kept in dbCachedData so that a
' facility and code pair is queried only once. The routines that rewrite the row are the
' result-prefix parsers and the analyte name and CAS population. They guard against re-entry with
' the skipErr69, skipErr70, skipErr71 and skipAnalytePopulate flags, which are set just before
' their writes and cleared just after. Small helpers look up CAS numbers, recognise comment rows
' and classify result column ordinals as biological.
Imports EarthSoft.EDP
Imports EarthSoft.Common

Partial Public Class ALLAFENHandler
    Inherits EddCustomHandler


#Region "Row-level Error Checking"
    ''' <summary>
    ''' Flags Place_Code with ERR65 when it names no record of the kind that Place_Type selects. The
    ''' file's own tables are searched first, and the database is consulted only when no file row
    ''' matches. When any of Place_Type, Place_Code or Org_Code is null the error is cleared,
    ''' because there is nothing to check.
    ''' </summary>
    Private Sub ERR63(ByVal e As DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row

        If Not r.IsNull("Place_Type") AndAlso Not r.IsNull("Place_Code") AndAlso Not r.IsNull("Org_Code") Then
            ' Single quotes are doubled where the values are put inside DataTable.Select filter
            ' literals, where a lone quote would end the string. For example, O'Neil becomes
            ' O''Neil. The database parameters and the cache take the code as it is.
            Dim code As String = r.Item("Place_Code").ToString()
            ' Org_Code is escaped once here because three of the filters below reuse it.
            Dim orgCode As String = r.Item("Org_Code").ToString().Replace("'", "''")
            Dim resultRows() As DataRow = Nothing
            ' A Place_Type other than these five leaves resultRows as Nothing. The row then goes
            ' to the database branch, where the same value matches no case either, so an unknown
            ' type always ends in ERR65.
            Select Case r.Item("Place_Type").ToString
                Case "Organization_ID", "OrganizationIdentifier"
                    ' Organizations are matched on Organization_ID alone, while the other three
                    ' kinds must also share the row's Org_Code.
                    resultRows = Organization.Select(String.Format("Organization_ID='{0}'", code.Replace("'", "''")))
                Case "Project_ID"
                    resultRows = Projects.Select(String.Format("Project_ID='{0}' and Org_Code='{1}'", code.Replace("'", "''"), orgCode))
                Case "Location_ID"
                    resultRows = Locations.Select(String.Format("Location_ID='{0}' and Org_Code='{1}'", code.Replace("'", "''"), orgCode))
                Case "Activity_ID"
                    resultRows = Activities.Select(String.Format("Activity_ID='{0}' and Org_Code='{1}'", code.Replace("'", "''"), orgCode))
            End Select
            ' A match counts only if at least one matching row is not a comment line. A code found
            ' only in comment rows therefore raises ERR65 without any database lookup.
            If resultRows IsNot Nothing AndAlso resultRows.Length > 0 Then
                Dim hasDataRow As Boolean = False
                For Each tmpRow As DataRow In resultRows
                    If Not Me.IsCommentRow(tmpRow) Then
                        hasDataRow = True
                        Exit For
                    End If
                Next
                If hasDataRow Then
                    RemoveError(e.Row, e.Row.Table.Columns("Place_Code"), EddErrors.ERR65)
                Else
                    AddError(e.Row, e.Row.Table.Columns("Place_Code"), EddErrors.ERR65)
                End If
            Else
                ' With no database connection, foundInDatabase stays False, so a code that is
                ' absent from the file is always flagged.
                Dim foundInDatabase As Boolean = False
                If FormatDefinition.package.Connection IsNot Nothing Then
                    Dim cmd As IDbCommand = Nothing
                    Dim dr As DataRow
                    ' The cache tables are searched with Rows.Find on the pair (facility id,
                    ' code). Each needs a two-column primary key in that order, plus the third
                    ' "found" column that the rows added below fill in.
                    Dim facilityId As Integer = GetFacilityID(e.Row)
                    Select Case r.Item("Place_Type").ToString
                        Case "Project_ID"
                            ' Project_ID codes are checked against dt_task.task_code. A cached row
                            ' answers without a query, whether it records True or False.
                            dr = dbCachedData.Tables("dt_task").Rows.Find(New Object() {facilityId, code})

                            If dr IsNot Nothing Then
                                If CType(dr.Item("found"), Boolean) Then
                                    foundInDatabase = True
                                End If
                            Else
                                ' The query is parameterised, so the raw code is passed as it is,
                                ' without the quote doubling used in the Select filters.
                                cmd = FormatDefinition.package.Connection.CreateCommand("select count(*) from dt_task where facility_id = @facility_id and task_code = @task_code")
                                cmd.Parameters.Add(FormatDefinition.package.Connection.CreateDataParameter("@facility_id", facilityId, DbType.Int32))
                                cmd.Parameters.Add(FormatDefinition.package.Connection.CreateDataParameter("@task_code", code, DbType.String))
                                FormatDefinition.package.Connection.PrepareTextCommand(cmd)
                                ' A count of 1 or more means found. The answer is cached either
                                ' way, so later checks of the same facility and code skip the
                                ' query.
                                If CType(cmd.ExecuteScalar(), Integer) > 0 Then
                                    foundInDatabase = True
                                    dbCachedData.Tables("dt_task").Rows.Add(New Object() {facilityId, code, True})
                                Else
                                    dbCachedData.Tables("dt_task").Rows.Add(New Object() {facilityId, code, False})
                                End If
                            End If

                        Case "Location_ID"
                            ' Location_ID codes are checked against dt_location.sys_loc_code,
                            ' using the same cache-then-query pattern as the project case.
                            dr = dbCachedData.Tables("dt_location").Rows.Find(New Object() {facilityId, code})

                            If dr IsNot Nothing Then
                                If CType(dr.Item("found"), Boolean) Then
                                    foundInDatabase = True
                                End If
                            Else
                                cmd = FormatDefinition.package.Connection.CreateCommand("select count(*) from dt_location where facility_id = @facility_id and sys_loc_code = @sys_loc_code")
                                cmd.Parameters.Add(FormatDefinition.package.Connection.CreateDataParameter("@facility_id", facilityId, DbType.Int32))
                                cmd.Parameters.Add(FormatDefinition.package.Connection.CreateDataParameter("@sys_loc_code", code, DbType.String))
                                FormatDefinition.package.Connection.PrepareTextCommand(cmd)
                                If CType(cmd.ExecuteScalar(), Integer) > 0 Then
                                    foundInDatabase = True
                                    dbCachedData.Tables("dt_location").Rows.Add(New Object() {facilityId, code, True})
                                Else
                                    dbCachedData.Tables("dt_location").Rows.Add(New Object() {facilityId, code, False})
                                End If
                            End If
                        Case "Activity_ID"
                            ' Activity_ID codes are checked against dt_sample.sys_sample_code.
                            dr = dbCachedData.Tables("dt_sample").Rows.Find(New Object() {facilityId, code})

                            If dr IsNot Nothing Then
                                If CType(dr.Item("found"), Boolean) Then
                                    foundInDatabase = True
                                End If
                            Else
                                cmd = FormatDefinition.package.Connection.CreateCommand("select count(*) from dt_sample where facility_id = @facility_id and sys_sample_code = @sys_sample_code")
                                cmd.Parameters.Add(FormatDefinition.package.Connection.CreateDataParameter("@facility_id", facilityId, DbType.Int32))
                                cmd.Parameters.Add(FormatDefinition.package.Connection.CreateDataParameter("@sys_sample_code", code, DbType.String))
                                FormatDefinition.package.Connection.PrepareTextCommand(cmd)
                                If CType(cmd.ExecuteScalar(), Integer) > 0 Then
                                    foundInDatabase = True
                                    dbCachedData.Tables("dt_sample").Rows.Add(New Object() {facilityId, code, True})
                                Else
                                    dbCachedData.Tables("dt_sample").Rows.Add(New Object() {facilityId, code, False})
                                End If
                            End If
                        Case "Organization_ID", "OrganizationIdentifier"
                            ' Organization codes are cached per facility id in dt_facility, just
                            ' like the other kinds.
                            dr = dbCachedData.Tables("dt_facility").Rows.Find(New Object() {facilityId, code})

                            If dr IsNot Nothing Then
                                If CType(dr.Item("found"), Boolean) Then
                                    foundInDatabase = True
                                End If
                            Else
                                ' The organization code must be the facility's own code.
                                cmd = FormatDefinition.package.Connection.CreateCommand("select count(*) from dt_facility where facility_id = @facility_id and facility_code = @facility_code")
                                cmd.Parameters.Add(FormatDefinition.package.Connection.CreateDataParameter("@facility_id", facilityId, DbType.Int32))
                                cmd.Parameters.Add(FormatDefinition.package.Connection.CreateDataParameter("@facility_code", code, DbType.String))
                                FormatDefinition.package.Connection.PrepareTextCommand(cmd)
                                If CType(cmd.ExecuteScalar(), Integer) > 0 Then
                                    foundInDatabase = True
                                    dbCachedData.Tables("dt_facility").Rows.Add(New Object() {facilityId, code, True})
                                Else
                                    dbCachedData.Tables("dt_facility").Rows.Add(New Object() {facilityId, code, False})
                                End If
                            End If
                    End Select
                    ' At most one command is created per call. It stays Nothing on a cache hit, so
                    ' this single Dispose covers every branch.
                    If cmd IsNot Nothing Then cmd.Dispose()

                End If
                ' This decision covers both the connection and the no-connection paths. For
                ' example, a Location_ID code missing from the file whose cached row has found =
                ' False raises ERR65 here.
                If foundInDatabase = False Then
                    AddError(e.Row, e.Row.Table.Columns("Place_Code"), EddErrors.ERR65)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Place_Code"), EddErrors.ERR65)
                End If
            End If

        Else
            ' Reached when Place_Type, Place_Code or Org_Code is null.
            RemoveError(e.Row, e.Row.Table.Columns("Place_Code"), EddErrors.ERR65)
        End If
    End Sub

    ''' <summary>
    ''' Flags the changed column, e.Column rather than a fixed column, with ERR25 when it is null.
    ''' The flag is skipped when rt_remap_detail holds an active row (status_flag 'A') for this
    ''' column with external_value 'null' under remap_code 'WQX'.
    ''' </summary>
    Private Sub ERR64(ByVal e As DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row

        If r.IsNull(e.Column) Then
            ' The filter compares external_value with the literal text 'null', not with a database
            ' null.
            Dim remapResultRows() As DataRow = FormatDefinition.package.Tables("rt_remap_detail").Select(String.Format("external_field='{0}' and external_value='null' and remap_code='WQX' and status_flag='A'", e.Column.ColumnName))
            If remapResultRows.Length > 0 Then
                Me.RemoveError(e.Row, e.Column, EddErrors.ERR25)
            Else
                Me.AddError(e.Row, e.Column, EddErrors.ERR25)
            End If

        Else
            ' Any non-null value clears ERR25 for this column.
            RemoveError(e.Row, e.Column, EddErrors.ERR25)
        End If
    End Sub

    ''' <summary>
    ''' A row with a non-empty Activity_ID and no Data_Logger_Line_Name gets ERR26 on
    ''' Data_Logger_Line_Name when the file's Activities table gives that activity one of two
    ''' portable data logger Activity_Type values.
    ''' </summary>
    Private Sub ERR65(ByVal e As DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        Dim resultRows() As DataRow
        If Not r.IsNull("Activity_ID") AndAlso r.Item("Activity_ID").ToString.Length > 0 AndAlso r.IsNull("Data_Logger_Line_Name") Then
            Dim actCode As String = r.Item("Activity_ID").ToString.Replace("'", "''")
            ' The two Activity_Type values are tested in turn. The second Select runs only when
            ' the first finds nothing.
            resultRows = Activities.Select(String.Format("Activity_ID='{0}' and Activity_Type='Field Msr/Obs-Portable Data Logger'", actCode))
            If resultRows.Length > 0 Then
                Me.AddError(e.Row, e.Row.Table.Columns("Data_Logger_Line_Name"), EddErrors.ERR26)
            Else
                resultRows = Activities.Select(String.Format("Activity_ID='{0}' and Activity_Type='Quality Control Field Replicate Portable Data Logger'", actCode))
                If resultRows.Length > 0 Then
                    Me.AddError(e.Row, e.Row.Table.Columns("Data_Logger_Line_Name"), EddErrors.ERR26)
                Else
                    RemoveError(e.Row, e.Row.Table.Columns("Data_Logger_Line_Name"), EddErrors.ERR26)
                End If
            End If
        Else
            ' Reached when Activity_ID is null or empty, or when Data_Logger_Line_Name already has
            ' a value.
            Me.RemoveError(e.Row, e.Row.Table.Columns("Data_Logger_Line_Name"), EddErrors.ERR26)
        End If
    End Sub

    ''' <summary>
    ''' Limit_Comment is flagged ERR28 when it has a value but Lower_Quantification_Limit,
    ''' Upper_Quantification_Limit and Method_Detection_Limit are all null. A value in any one of
    ''' the three limits clears the flag.
    ''' </summary>
    Private Sub ERR68(ByVal e As DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        If Not r.IsNull("Limit_Comment") AndAlso r.IsNull("Lower_Quantification_Limit") AndAlso r.IsNull("Upper_Quantification_Limit") AndAlso r.IsNull("Method_Detection_Limit") Then
            AddError(e.Row, e.Row.Table.Columns("Limit_Comment"), EddErrors.ERR28)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Limit_Comment"), EddErrors.ERR28)
        End If
    End Sub

    ''' <summary>
    ''' Turns a Result_Text such as "&lt; 0.5" into a non-detect. Substring(1).Trim gives "0.5",
    ''' which goes into Method_Detection_Limit; Result_Detection_Condition becomes "Not Detected",
    ''' and Result_Text is cleared. The limit check is textual, so an existing limit of "0.5" or
    ''' null passes but "0.50" raises ERR30.
    ''' </summary>
    Private Sub ERR69(ByVal e As DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        ' The flag is raised around the row writes below. If those writes come back into this
        ' routine through column-change events, the flag makes them return before the half-updated
        ' row is checked again.
        If skipErr69 = True Then Exit Sub
        Dim result = r.Item("Result_Text").ToString
        Dim tmpNum As Double
        ' Result_Text of the form "<number" is shorthand for a non-detect. Rows whose
        ' Characteristic_Name contains "CHOICE LIST", in any case, are excluded. Text such as
        ' "<abc" fails to parse and only clears the errors.
        If result.StartsWith("<") AndAlso Double.TryParse(result.Substring(1).Trim, tmpNum) AndAlso InStr(r.Item(Results_.Characteristic_Name).ToString.ToUpper, "CHOICE LIST") = 0 Then
            Dim hasFault As Boolean = False
            ' A null condition, or "not detected" in any letter case, is compatible. Any other
            ' condition raises ERR29.
            If Not r.IsNull("Result_Detection_Condition") AndAlso r.Item("Result_Detection_Condition").ToString.ToLower <> "not detected" Then
                hasFault = True
                AddError(e.Row, e.Row.Table.Columns("Result_Detection_Condition"), EddErrors.ERR29)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Result_Detection_Condition"), EddErrors.ERR29)
            End If
            If Not r.IsNull("Method_Detection_Limit") AndAlso r.Item("Method_Detection_Limit").ToString.ToLower <> result.Substring(1).Trim Then
                hasFault = True
                AddError(e.Row, e.Row.Table.Columns("Method_Detection_Limit"), EddErrors.ERR30)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Method_Detection_Limit"), EddErrors.ERR30)
            End If
            ' The row is rewritten only when both checks pass. On a fault, Result_Text keeps its
            ' prefixed text, so the row still shows the errors.
            If hasFault = False Then
                skipErr69 = True
                r.Item("Result_Detection_Condition") = "Not Detected"
                r.Item("Method_Detection_Limit") = result.Substring(1).Trim
                ' Once Result_Text is null its text is empty, so a later call for this row takes
                ' the Else branch and clears ERR29 and ERR30.
                r.Item("Result_Text") = DBNull.Value
                skipErr69 = False
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Result_Detection_Condition"), EddErrors.ERR29)
            RemoveError(e.Row, e.Row.Table.Columns("Method_Detection_Limit"), EddErrors.ERR30)
        End If
    End Sub

    ''' <summary>
    ''' Works like ERR69 but for a leading "&gt;". For example, "&gt;100" with a null
    ''' Upper_Quantification_Limit sets that limit to "100" and the condition to "Present Above
    ''' Quantification Limit", using ERR31 and ERR32 and the skipErr70 guard.
    ''' </summary>
    Private Sub ERR70(ByVal e As DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        If skipErr70 = True Then Exit Sub
        Dim result = r.Item("Result_Text").ToString
        Dim tmpNum As Double
        If result.StartsWith(">") AndAlso Double.TryParse(result.Substring(1).Trim, tmpNum) AndAlso InStr(r.Item(Results_.Characteristic_Name).ToString.ToUpper, "CHOICE LIST") = 0 Then
            Dim hasFault As Boolean = False
            ' A null condition, or "present above quantification limit" in any letter case, is
            ' accepted. Anything else raises ERR31.
            If Not r.IsNull("Result_Detection_Condition") AndAlso r.Item("Result_Detection_Condition").ToString.ToLower <> "present above quantification limit" Then
                hasFault = True
                AddError(e.Row, e.Row.Table.Columns("Result_Detection_Condition"), EddErrors.ERR31)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Result_Detection_Condition"), EddErrors.ERR31)
            End If
            ' The existing upper limit must equal the text after ">" exactly as a string, or ERR32
            ' is raised.
            If Not r.IsNull("Upper_Quantification_Limit") AndAlso r.Item("Upper_Quantification_Limit").ToString.ToLower <> result.Substring(1).Trim Then
                hasFault = True
                AddError(e.Row, e.Row.Table.Columns("Upper_Quantification_Limit"), EddErrors.ERR32)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Upper_Quantification_Limit"), EddErrors.ERR32)
            End If
            If hasFault = False Then
                skipErr70 = True
                r.Item("Result_Detection_Condition") = "Present Above Quantification Limit"
                r.Item("Upper_Quantification_Limit") = result.Substring(1).Trim
                r.Item("Result_Text") = DBNull.Value
                skipErr70 = False
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Result_Detection_Condition"), EddErrors.ERR31)
            RemoveError(e.Row, e.Row.Table.Columns("Upper_Quantification_Limit"), EddErrors.ERR32)
        End If
    End Sub

    ''' <summary>
    ''' Works like ERR69 but for a leading "^". The number goes into Lower_Quantification_Limit and
    ''' the condition becomes "Present Below Quantification Limit", using ERR33 and ERR34 and the
    ''' skipErr71 guard.
    ''' </summary>
    Private Sub ERR71(ByVal e As DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row
        If skipErr71 = True Then Exit Sub
        Dim result = r.Item("Result_Text").ToString
        Dim tmpNum As Double
        If result.StartsWith("^") AndAlso Double.TryParse(result.Substring(1).Trim, tmpNum) AndAlso InStr(r.Item(Results_.Characteristic_Name).ToString.ToUpper, "CHOICE LIST") = 0 Then
            Dim hasFault As Boolean = False
            If Not r.IsNull("Result_Detection_Condition") AndAlso r.Item("Result_Detection_Condition").ToString.ToLower <> "present below quantification limit" Then
                hasFault = True
                AddError(e.Row, e.Row.Table.Columns("Result_Detection_Condition"), EddErrors.ERR33)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Result_Detection_Condition"), EddErrors.ERR33)
            End If
            ' The existing lower limit must equal the text after "^" exactly as a string, or ERR34
            ' is raised.
            If Not r.IsNull("Lower_Quantification_Limit") AndAlso r.Item("Lower_Quantification_Limit").ToString.ToLower <> result.Substring(1).Trim Then
                hasFault = True
                AddError(e.Row, e.Row.Table.Columns("Lower_Quantification_Limit"), EddErrors.ERR34)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Lower_Quantification_Limit"), EddErrors.ERR34)
            End If
            If hasFault = False Then
                skipErr71 = True
                r.Item("Result_Detection_Condition") = "Present Below Quantification Limit"
                r.Item("Lower_Quantification_Limit") = result.Substring(1).Trim
                r.Item("Result_Text") = DBNull.Value
                skipErr71 = False
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Result_Detection_Condition"), EddErrors.ERR33)
            RemoveError(e.Row, e.Row.Table.Columns("Lower_Quantification_Limit"), EddErrors.ERR34)
        End If
    End Sub

    ''' <summary>
    ''' Location_ID must start with Park_Code plus "_", with Org_Code plus "_" plus Park_Code plus
    ''' "_", or with Org_Code plus "_". For example, with Org_Code "ABC" and Park_Code "XY", the
    ''' codes "XY_01", "ABC_XY_01" and "ABC_01" pass, while "01_XY" raises ERR35.
    ''' </summary>
    Private Sub ERR72(ByVal e As DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row

        ' The test runs only when both Location_ID and Park_Code have values. Otherwise ERR35 is
        ' cleared.
        If Not r.IsNull("Location_ID") AndAlso Not r.IsNull("Park_Code") AndAlso
            Not (r.Item("Location_ID").StartsWith(r.Item("Park_Code") + "_") Or
            r.Item("Location_ID").StartsWith(r.Item("Org_Code") + "_" + r.Item("Park_Code") + "_") Or
            r.Item("Location_ID").StartsWith(r.Item("Org_Code") + "_")
            ) Then
            AddError(e.Row, e.Row.Table.Columns("Location_ID"), EddErrors.ERR35)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Location_ID"), EddErrors.ERR35)
        End If
    End Sub

    ''' <summary>
    ''' A "not detected" condition in any letter case needs a Method_Detection_Limit. A null
    ''' condition reads as empty text and clears ERR36.
    ''' </summary>
    Private Sub ERR73(ByVal e As DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row

        If r.Item("Result_Detection_Condition").ToString.ToLower = "not detected" AndAlso r.IsNull("Method_Detection_Limit") Then
            AddError(e.Row, e.Row.Table.Columns("Method_Detection_Limit"), EddErrors.ERR36)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Method_Detection_Limit"), EddErrors.ERR36)
        End If
    End Sub

    ''' <summary>
    ''' A "present above quantification limit" condition needs an Upper_Quantification_Limit, or
    ''' ERR37 is raised.
    ''' </summary>
    Private Sub ERR74(ByVal e As DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row

        If r.Item("Result_Detection_Condition").ToString.ToLower = "present above quantification limit" AndAlso r.IsNull("Upper_Quantification_Limit") Then
            AddError(e.Row, e.Row.Table.Columns("Upper_Quantification_Limit"), EddErrors.ERR37)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Upper_Quantification_Limit"), EddErrors.ERR37)
        End If
    End Sub

    ''' <summary>
    ''' A "present below quantification limit" condition needs a Lower_Quantification_Limit, or
    ''' ERR111 is raised on that column.
    ''' </summary>
    Private Sub ERR75(ByVal e As DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row

        If r.Item("Result_Detection_Condition").ToString.ToLower = "present below quantification limit" AndAlso r.IsNull("Lower_Quantification_Limit") Then
            AddError(e.Row, e.Row.Table.Columns("Lower_Quantification_Limit"), EddErrors.ERR111)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Lower_Quantification_Limit"), EddErrors.ERR111)
        End If
    End Sub

    ''' <summary>
    ''' Without an Elevation value, each elevation detail column that does have a value is flagged
    ''' ERR122 on its own. For example, a null Elevation with Elevation_Unit "m" flags only
    ''' Elevation_Unit. Once Elevation has a value, all five flags are cleared.
    ''' </summary>
    Private Sub ERR86(ByVal e As DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row

        If r.IsNull("Elevation") Then
            If Not r.IsNull("Elevation_Unit") Then
                AddError(e.Row, e.Row.Table.Columns("Elevation_Unit"), EddErrors.ERR122)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Elevation_Unit"), EddErrors.ERR122)
            End If
            If Not r.IsNull("Elevation_Method") Then
                AddError(e.Row, e.Row.Table.Columns("Elevation_Method"), EddErrors.ERR122)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Elevation_Method"), EddErrors.ERR122)
            End If
            If Not r.IsNull("Elevation_Datum") Then
                AddError(e.Row, e.Row.Table.Columns("Elevation_Datum"), EddErrors.ERR122)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Elevation_Datum"), EddErrors.ERR122)
            End If
            If Not r.IsNull("Elevation_Accuracy") Then
                AddError(e.Row, e.Row.Table.Columns("Elevation_Accuracy"), EddErrors.ERR122)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Elevation_Accuracy"), EddErrors.ERR122)
            End If
            If Not r.IsNull("Elevation_Accuracy_Unit") Then
                AddError(e.Row, e.Row.Table.Columns("Elevation_Accuracy_Unit"), EddErrors.ERR122)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Elevation_Accuracy_Unit"), EddErrors.ERR122)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Elevation_Unit"), EddErrors.ERR122)
            RemoveError(e.Row, e.Row.Table.Columns("Elevation_Method"), EddErrors.ERR122)
            RemoveError(e.Row, e.Row.Table.Columns("Elevation_Datum"), EddErrors.ERR122)
            RemoveError(e.Row, e.Row.Table.Columns("Elevation_Accuracy"), EddErrors.ERR122)
            RemoveError(e.Row, e.Row.Table.Columns("Elevation_Accuracy_Unit"), EddErrors.ERR122)
        End If
    End Sub

    Private Sub ERR87(ByVal e As DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row

        ' Missing either coordinate is enough to treat the position as absent, because Or tests
        ' both nulls.
        If r.IsNull("Latitude") Or r.IsNull("Longitude") Then

            ' The same two accuracy columns are also checked by ERR88 with ERR124. A row that is
            ' missing a coordinate but has Lat_Lon_Accuracy therefore carries both ERR123 and
            ' ERR124 on that column.
            If Not r.IsNull("Lat_Lon_Accuracy") Then
                AddError(e.Row, e.Row.Table.Columns("Lat_Lon_Accuracy"), EddErrors.ERR123)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Lat_Lon_Accuracy"), EddErrors.ERR123)
            End If
            If Not r.IsNull("Lat_Lon_Accuracy_Unit") Then
                AddError(e.Row, e.Row.Table.Columns("Lat_Lon_Accuracy_Unit"), EddErrors.ERR123)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Lat_Lon_Accuracy_Unit"), EddErrors.ERR123)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Lat_Lon_Accuracy"), EddErrors.ERR123)
            RemoveError(e.Row, e.Row.Table.Columns("Lat_Lon_Accuracy_Unit"), EddErrors.ERR123)
        End If
    End Sub

    ''' <summary>
    ''' Like ERR87, but flags Lat_Lon_Method, Lat_Lon_Datum, Lat_Lon_Accuracy and
    ''' Lat_Lon_Accuracy_Unit with ERR124 when Latitude or Longitude is null.
    ''' </summary>
    Private Sub ERR88(ByVal e As DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row

        If r.IsNull("Latitude") Or r.IsNull("Longitude") Then

            If Not r.IsNull("Lat_Lon_Method") Then
                AddError(e.Row, e.Row.Table.Columns("Lat_Lon_Method"), EddErrors.ERR124)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Lat_Lon_Method"), EddErrors.ERR124)
            End If
            If Not r.IsNull("Lat_Lon_Datum") Then
                AddError(e.Row, e.Row.Table.Columns("Lat_Lon_Datum"), EddErrors.ERR124)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Lat_Lon_Datum"), EddErrors.ERR124)
            End If
            If Not r.IsNull("Lat_Lon_Accuracy") Then
                AddError(e.Row, e.Row.Table.Columns("Lat_Lon_Accuracy"), EddErrors.ERR124)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Lat_Lon_Accuracy"), EddErrors.ERR124)
            End If
            If Not r.IsNull("Lat_Lon_Accuracy_Unit") Then
                AddError(e.Row, e.Row.Table.Columns("Lat_Lon_Accuracy_Unit"), EddErrors.ERR124)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Lat_Lon_Accuracy_Unit"), EddErrors.ERR124)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Lat_Lon_Method"), EddErrors.ERR124)
            RemoveError(e.Row, e.Row.Table.Columns("Lat_Lon_Datum"), EddErrors.ERR124)
            RemoveError(e.Row, e.Row.Table.Columns("Lat_Lon_Accuracy"), EddErrors.ERR124)
            RemoveError(e.Row, e.Row.Table.Columns("Lat_Lon_Accuracy_Unit"), EddErrors.ERR124)
        End If
    End Sub

    Private Sub ERR89(ByVal e As DataColumnChangeEventArgs)
        Dim r As DataRow = e.Row

        If r.IsNull("Result_Unit") Then
            ' True when any of the three limits has a value. For example, with both detection
            ' limits null and Upper_Quantification_Limit "5", the first part is False but the
            ' second is True, so a null Result_Unit raises ERR125.
            If Not (r.IsNull("Method_Detection_Limit") AndAlso r.IsNull("Lower_Quantification_Limit")) OrElse Not r.IsNull("Upper_Quantification_Limit") Then
                AddError(e.Row, e.Row.Table.Columns("Result_Unit"), EddErrors.ERR125)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("Result_Unit"), EddErrors.ERR125)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("Result_Unit"), EddErrors.ERR125)
        End If


    End Sub

#End Region

#Region "Field-level Data Populate"
    ''' <summary>
    ''' Fills Characteristic_Name from the first rt_analyte row whose cas_rn matches CAS_rn. An
    ''' unknown CAS number leaves the name as it is.
    ''' </summary>
    Private Sub PopulateChemicalName(ByVal e As DataColumnChangeEventArgs)
        ' skipAnalytePopulate is shared with PopulateCasRn. While one of them writes its column,
        ' the other returns at once instead of writing the first column back.
        If skipAnalytePopulate = True Then Exit Sub
        Dim r As DataRow = e.Row
        If Not r.IsNull("CAS_rn") Then
            Dim rt_analyte = FormatDefinition.package.Tables("rt_analyte")

            Dim cas As String = r.Item("CAS_rn").ToString.Replace("'", "''")
            Dim analytes() As DataRow = rt_analyte.Select(String.Format("cas_rn='{0}'", cas))
            If analytes.Length > 0 Then
                skipAnalytePopulate = True
                r.Item("Characteristic_Name") = analytes(0).Item("chemical_name")
                skipAnalytePopulate = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' The reverse of PopulateChemicalName: it fills CAS_rn from the first rt_analyte row whose
    ''' chemical_name matches Characteristic_Name.
    ''' </summary>
    Private Sub PopulateCasRn(ByVal e As DataColumnChangeEventArgs)
        If skipAnalytePopulate = True Then Exit Sub

        Dim r As DataRow = e.Row
        If Not r.IsNull("Characteristic_Name") Then

            Dim rt_analyte = FormatDefinition.package.Tables("rt_analyte")

            Dim cn As String = r.Item("Characteristic_Name").ToString.Replace("'", "''")
            Dim analytes() As DataRow = rt_analyte.Select(String.Format("chemical_name='{0}'", cn))
            If analytes.Length > 0 Then
                skipAnalytePopulate = True
                r.Item("CAS_rn") = analytes(0).Item("cas_rn")
                skipAnalytePopulate = False
            End If
        End If
    End Sub
#End Region

#Region "Supporting Functions"
    ''' <summary>
    ''' Returns the CAS number of the first rt_analyte row named by the row's Characteristic_Name,
    ''' or an empty string when none matches. A null name reads as empty text, so it matches only
    ''' analytes with an empty chemical_name.
    ''' </summary>
    Public Function GetCasRn(ByVal eddRow As DataRow) As String
        Dim tmpAnalytes() As DataRow = FormatDefinition.package.Tables("rt_analyte").Select(String.Format("chemical_name='{0}'", eddRow.Item("Characteristic_Name").ToString.Replace("'", "''")))
        If tmpAnalytes.Length > 0 Then
            Return tmpAnalytes(0).Item("cas_rn").ToString
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' A row counts as a comment when the text of its first column starts with any prefix in
    ''' FormatDefinition.CommentIndicator. With no prefixes, every row counts as data.
    ''' </summary>
    Private Function IsCommentRow(ByVal row As DataRow) As Boolean
        For Each prefix As String In Me.FormatDefinition.CommentIndicator
            If row(0).ToString.StartsWith(prefix) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' The columns from Biological_Individual_ID to Functional_Feeding_Group_3 and the three
    ''' frequency classes count as biological. The resource columns between them do not.
    ''' </summary>
    Private Function IsBiologicalResult(ByVal columnOrdinal As Integer) As Boolean
        ' The ranges are inclusive and compare the ordinal with Results_ values as numbers. They
        ' hold only while the Results_ values follow the column order, so inserting a column
        ' between the bounds changes which ordinals count.
        Select Case columnOrdinal
            Case Results_.Biological_Individual_ID To Results_.Functional_Feeding_Group_3, Results_.Frequency_Class_Descriptor_1 To Results_.Frequency_Class_Upper_Bound_3
                Return True
            Case Else
                Return False
        End Select
    End Function

#End Region


End Class

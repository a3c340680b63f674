' Supplies the mapping helpers that turn a source EDD row (eddRow) into values for target rows
' (targetRow), plus the file loading hooks for the handler. Most helpers either return a value
' built from one or more source columns, or are predicates that report whether a source row
' carries data for an optional target table. A few also write extra columns onto targetRow as a
' side effect while returning a different value. CreateFileID finds or allocates a file_id, caches
' database file rows in dbFiles, and stores the result in the shared FileID field, which GetFileID
' later returns, so CreateFileID must run first for the value to belong to the current row. Remap
' translates values through rt_remap_detail, and Open with LoadingPreprocess choose a loader by
' file extension and strip XML namespace attributes.
Imports System.IO
Imports EarthSoft.Common
Imports EarthSoft.EDP
Imports ICSharpCode.SharpZipLib.Zip
Imports System.Text
Imports EarthSoft.Common.Collections

Partial Public Class ALLAFENHandler
    Inherits EddCustomHandler

  ''' <summary>
  ''' Falls back to Longitude when Public_Longitude is null; the returned cell object is converted
  ''' to String implicitly.
  ''' </summary>
  Public Function GetPublicLongitude(ByVal eddRow As System.Data.DataRow) As String
    If eddRow.IsNull("Public_Longitude") Then
      Return eddRow("Longitude")
    Else
      Return eddRow("Public_Longitude")
    End If
  End Function

  ''' <summary>
  ''' A null date gives DateTime.MinValue as a "no value" marker. When a start time column exists,
  ''' the date's short date text and the time text are joined with a space and parsed in the current
  ''' culture. A null time formats as an empty string, leaving only the date and a trailing space,
  ''' which parses to midnight.
  ''' </summary>
  Public Function GetActivityStartDate(ByVal eddRow As DataRow) As DateTime
    If eddRow.IsNull("Activity_Start_Date") Then
      Return DateTime.MinValue
    Else
      If eddRow.Table.Columns.Contains("Activity_Start_Time") Then
        Return DateTime.Parse(String.Format("{0} {1}", CDate(eddRow("Activity_Start_Date")).ToShortDateString, eddRow("Activity_Start_Time")))
      Else
        Return CDate(eddRow("Activity_Start_Date"))
      End If
    End If
  End Function

  Public Function GetActivityEndDate(ByVal eddRow As DataRow) As DateTime
    If eddRow.IsNull("Activity_End_Date") Then
      Return DateTime.MinValue
    Else
      If eddRow.Table.Columns.Contains("Activity_End_Time") Then
        Return DateTime.Parse(String.Format("{0} {1}", CDate(eddRow("Activity_End_Date")).ToShortDateString, eddRow("Activity_End_Time")))
      Else
        Return CDate(eddRow("Activity_End_Date"))
      End If
    End If
  End Function

  ''' <summary>
  ''' Same date-plus-time scheme as the activity dates, except that a null or empty time cell is
  ''' tested here and the bare date is returned without the string round trip.
  ''' </summary>
  Public Function GetAnalysis_Start_Date(ByVal eddRow As DataRow) As DateTime
    If eddRow.IsNull("Analysis_Start_Date") Then
      Return DateTime.MinValue
    Else
      If eddRow.Table.Columns.Contains("Analysis_Start_Time") Then
        If eddRow.IsNull("Analysis_Start_Time") OrElse String.IsNullOrEmpty(eddRow("Analysis_Start_Time").ToString) Then
          Return CDate(eddRow("Analysis_Start_Date"))
        Else
          Return DateTime.Parse(String.Format("{0} {1}", CDate(eddRow("Analysis_Start_Date")).ToShortDateString, eddRow("Analysis_Start_Time")))
        End If
      Else
        Return CDate(eddRow("Analysis_Start_Date"))
      End If
    End If
  End Function

  ''' <summary>
  ''' Follows the activity date pattern: MinValue when there is no date, and date plus time parsed
  ''' together only when the time column exists in the source table.
  ''' </summary>
  Public Function GetPreparationStartDate(ByVal eddRow As DataRow) As DateTime
    If eddRow.IsNull("Lab_Sample_Preparation_Start_Date") Then
      Return DateTime.MinValue
    Else
      If eddRow.Table.Columns.Contains("Lab_Sample_Preparation_Start_Time") Then
        Return DateTime.Parse(String.Format("{0} {1}", CDate(eddRow("Lab_Sample_Preparation_Start_Date")).ToShortDateString, eddRow("Lab_Sample_Preparation_Start_Time")))
      Else
        Return CDate(eddRow("Lab_Sample_Preparation_Start_Date"))
      End If
    End If
  End Function

  ''' <summary>
  ''' Returns the single Activity_Depth when present. Otherwise the row gives a range: the lower
  ''' depth is written straight into targetRow's end_depth, and the upper depth is returned as the
  ''' start value, so end_depth is touched only in the range case.
  ''' </summary>
  Public Function PopulateDepthValues(ByVal eddRow As DataRow, ByVal targetRow As DataRow)
    With eddRow
      If Not .IsNull("Activity_Depth") Then
        Return eddRow("Activity_Depth")
      Else
        targetRow("end_depth") = .Item("Activity_Lower_Depth")
        Return .Item("Activity_Upper_Depth")
      End If
    End With
  End Function


  ''' <summary>
  ''' Routes the one limit value on the row into the target column that matches its type name, with
  ''' long names and abbreviations (LRL, MDL, LQL) treated alike. The unit is copied with every
  ''' recognised type, while an unrecognised or null type writes nothing. Matching is exact and
  ''' case-sensitive. CAS_rn is returned so the function can serve as the CAS mapping while the
  ''' limits are written as a side effect.
  ''' </summary>
  Public Function MapLimits(ByVal eddRow As DataRow, ByVal targetRow As DataRow)
    With eddRow
      Select Case eddRow("DetectionQuantitationLimitTypeName").ToString
        Case "Lower Quantitation Limit", "Upper Quantitation Limit"
          targetRow("quantitation_limit") = eddRow("DetectionQuantitationLimitMeasureValue")
          targetRow("detection_limit_unit") = eddRow("DetectionQuantitationLimitMeasureUnitCode")
        Case "Method Detection Level (MDL)"
          targetRow("method_detection_limit") = eddRow("DetectionQuantitationLimitMeasureValue")
          targetRow("detection_limit_unit") = eddRow("DetectionQuantitationLimitMeasureUnitCode")
        Case "Lower Reporting Limit", "Upper Reporting Limit"
          targetRow("reporting_detection_limit") = eddRow("DetectionQuantitationLimitMeasureValue")
          targetRow("detection_limit_unit") = eddRow("DetectionQuantitationLimitMeasureUnitCode")
        Case "LRL"
          targetRow("reporting_detection_limit") = eddRow("DetectionQuantitationLimitMeasureValue")
          targetRow("detection_limit_unit") = eddRow("DetectionQuantitationLimitMeasureUnitCode")
        Case "MDL"
          targetRow("method_detection_limit") = eddRow("DetectionQuantitationLimitMeasureValue")
          targetRow("detection_limit_unit") = eddRow("DetectionQuantitationLimitMeasureUnitCode")
        Case "LQL"
          targetRow("quantitation_limit") = eddRow("DetectionQuantitationLimitMeasureValue")
          targetRow("detection_limit_unit") = eddRow("DetectionQuantitationLimitMeasureUnitCode")
      End Select
    End With
    Return eddRow("CAS_rn")
  End Function

  ''' <summary>
  ''' Each Has* predicate below is true exactly when its named source column is non-null; a column
  ''' missing from the source table makes IsNull throw instead of returning false.
  ''' </summary>
  Public Function HasWell_Type(ByVal eddRow As DataRow) As Boolean
    Return Not (eddRow.IsNull("Well_Type"))
  End Function


  Public Function HasContributing_Area(ByVal eddRow As DataRow) As Boolean
    Return Not (eddRow.IsNull("Contributing_Area"))
  End Function
  Public Function HasDrainage_Area(ByVal eddRow As DataRow) As Boolean
    Return Not (eddRow.IsNull("Drainage_Area"))
  End Function

  ''' <summary>
  ''' True when any one of the four columns holds a value; Or, not OrElse, is used, so all four are
  ''' always evaluated.
  ''' </summary>
  Public Function Has_Something_For_dt_field_sample(ByVal eddRow As DataRow) As Boolean
    Return Not (eddRow.IsNull("Preparation_Method_ID")) Or Not (eddRow.IsNull("Activity_Sampler")) Or Not (eddRow.IsNull("Activity_Recorder")) _
                  Or Not (eddRow.IsNull("Custody_ID"))
  End Function

  Public Function Has_Station_Visit_Comment(ByVal eddRow As DataRow) As Boolean
    Return Not (eddRow.IsNull("Station_Visit_Comment"))
  End Function
  Public Function Has_Additional_Location_Info(ByVal eddRow As DataRow) As Boolean
    Return Not (eddRow.IsNull("Additional_Location_Info"))
  End Function
  Public Function Has_Gear_Deployment(ByVal eddRow As DataRow) As Boolean
    Return Not (eddRow.IsNull("Gear_Deployment"))
  End Function
  Public Function Has_Transport_Storage(ByVal eddRow As DataRow) As Boolean
    Return Not (eddRow.IsNull("Transport_Storage_Description"))
  End Function

  Public Function Has_Gear_Description(ByVal eddRow As DataRow) As Boolean
    Return Not (eddRow.IsNull("Collection_Equipment_Description"))
  End Function

  Public Function Has_COC(ByVal eddRow As DataRow) As Boolean
    Return Not (eddRow.IsNull("Custody_ID"))
  End Function
  Public Function HasData_Logger_Line_Name(ByVal eddRow As DataRow) As Boolean
    Return Not (eddRow.IsNull("Data_Logger_Line_Name"))
  End Function

  Public Function HasReplicate_Number(ByVal eddRow As DataRow) As Boolean
    Return Not (eddRow.IsNull("Replicate_Number"))
  End Function
  Public Function HasStudy_Area_Description(ByVal eddRow As DataRow) As Boolean
    Return Not (eddRow.IsNull("Study_Area_Description"))
  End Function
  Public Function HasDesign_Sampling_Summary(ByVal eddRow As DataRow) As Boolean
    Return Not (eddRow.IsNull("Design_Sampling_Summary"))
  End Function
  Public Function HasQAPP_Summary(ByVal eddRow As DataRow) As Boolean
    Return Not (eddRow.IsNull("QAPP_Summary"))
  End Function
  Public Function HasMeasurement_Quality_Objectives(ByVal eddRow As DataRow) As Boolean
    Return Not (eddRow.IsNull("Measurement_Quality_Objectives"))
  End Function

  Public Function HasContact(ByVal eddRow As DataRow) As Boolean
    Return Not (eddRow.IsNull("Contact"))
  End Function

  Public Function HasPrecision(ByVal eddRow As DataRow) As Boolean
    Return Not (eddRow.IsNull("Precision"))
  End Function

  Public Function HasBias(ByVal eddRow As DataRow) As Boolean
    Return Not (eddRow.IsNull("Bias"))
  End Function

  Public Function HasLab_Batch_ID(ByVal eddRow As DataRow) As Boolean
    Return Not (eddRow.IsNull("Lab_Batch_ID"))
  End Function

    Public Function HasConfidence_Interval(ByVal eddRow As DataRow) As Boolean
        Return Not (eddRow.IsNull("Confidence_Interval"))
    End Function

    Public Function HasUpper_Confidence_Limit(ByVal eddRow As DataRow) As Boolean
        Return Not (eddRow.IsNull("Upper_Confidence_Limit"))
    End Function

    Public Function HasLogger_Standard_Difference(ByVal eddRow As DataRow) As Boolean
        Return Not (eddRow.IsNull("Logger_Standard_Difference"))
    End Function

    Public Function HasLogger_Percent_Error(ByVal eddRow As DataRow) As Boolean
        Return Not (eddRow.IsNull("Logger_Percent_Error"))
    End Function


    Public Function HasLower_Confidence_Limit(ByVal eddRow As DataRow) As Boolean
        Return Not (eddRow.IsNull("Lower_Confidence_Limit"))
    End Function

    Public Function HasResult_Depth_Height_Measure(ByVal eddRow As DataRow) As Boolean
        Return Not (eddRow.IsNull("Result_Depth_Height_Measure"))
    End Function

    Public Function HasResult_Sampling_Point_Name(ByVal eddRow As DataRow) As Boolean
        Return Not (eddRow.IsNull("Result_Sampling_Point_Name"))
    End Function

    Public Function HasAlternateLocation_ID(ByVal eddRow As DataRow) As Boolean
        Return Not (eddRow.IsNull("Alternate_Location_ID"))
    End Function

    Public Function HasResultFileName(ByVal eddRow As DataRow) As Boolean
        Return Not (eddRow.IsNull("Result_File_Name"))
    End Function
    Public Function HasGroup(ByVal eddRow As DataRow) As Boolean
        Return Not (eddRow.IsNull("Activity_Group_ID"))
    End Function

  ''' <summary>
  ''' Medium is lowercased before comparing, so "Tissue" and "TISSUE" both count; a null Medium
  ''' becomes an empty string and yields False.
  ''' </summary>
  Public Function Populate_dt_biological_sample(ByVal eddRow As DataRow) As Boolean
    Dim type = eddRow("Medium").ToString.ToLower
    If type = "biological" OrElse type = "tissue" OrElse type = "habitat" Then
      Return True
    Else
      Return False
    End If
  End Function
  ''' <summary>
  ''' Relies on GetSampleID returning a negative id when no sample can be resolved. Returns true
  ''' only when the package already holds a dt_biological_sample row with that sample_id, so
  ''' biological sample rows must be in the package before this check runs.
  ''' </summary>
  Public Function Populate_dt_biological_result(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Boolean

    'dt_biological_sample uses sample_id column
    Dim sid = GetSampleID(eddRow, targetRow)
    If sid < 0 Then Return False

    ' The id is put into the filter unquoted, as a numeric comparison.
    Dim biosample() As DataRow = Me.FormatDefinition.package.Tables("dt_biological_sample").Select(String.Format("sample_id = {0}", sid))
    If biosample.Length > 0 Then
      Return True
    End If

    Return False

  End Function


    ''' <summary>
    ''' True when any of the six resource metadata columns is non-null; GetFileID uses this to
    ''' decide whether the row has a file at all.
    ''' </summary>
    Public Function Populate_dt_file(ByVal eddRow As DataRow) As Boolean
        With eddRow
            If Not (.IsNull("Resource_Title_Name")) OrElse Not (.IsNull("Resource_Creator_Name")) OrElse Not (.IsNull("Resource_Subject_Text")) OrElse _
               Not (.IsNull("Resource_Publisher_Name")) OrElse Not (.IsNull("Resource_Date")) OrElse Not (.IsNull("File_Name_or_Resource_ID")) Then
                Return True
            Else
                Return False
            End If
        End With
    End Function

    ''' <summary>
    ''' First try to find existing file from dt_file in package and database
    ''' Define a unique file by combination of facility_id, file_name(file_name_or_resource_id) and placecode(place_type,place_code,place_subcode) of file.
    ''' if found it means this file already exists in database, get the file_id and return it
    ''' if not found, it means the file is not recorded in database, create a new file_id
    ''' </summary>
    ''' <returns>file_id</returns>
    Public Function CreateFileID(ByVal eddRow As DataRow) As Integer
        ' Any failure during lookup or id allocation is caught below and turns FileID into -1.
        Try
            ' dbFiles starts empty and is filled once with just the dt_file schema; it then grows
            ' as a cache of database file rows found by the query further down.
            If dbFiles.Tables.Count = 0 Then
                Me.FormatDefinition.package.Connection.Fill(dbFiles, "dt_file", EarthSoft.Common.Data.Connection.FillModes.Schema)
            End If
            Dim resourceId As String = eddRow.Item("File_Name_or_Resource_ID").ToString
            Dim sql_filter As New StringBuilder
            ' Facility always forms part of the match; the other conditions are appended with "
            ' and ".
            sql_filter.Append(String.Format("facility_id={0}", GetFacilityID(eddRow)))
            ' An empty resource id adds no file_name condition, so the match then rests on
            ' facility and the remaining columns alone.
            If Not String.IsNullOrEmpty(resourceId) Then
                sql_filter.Append(String.Format(" and file_name='{0}'", resourceId.Replace("'", "''")))
            End If
            ' Rows from the Files table are matched on their place columns. isnull(...,'') lets a
            ' null stored value match an empty source value, and the function works both in
            ' DataTable.Select and in the SQL query built from the same filter.
            If eddRow.Table.TableName = Me.Files.TableName Then 'From Files Table/ OtherFile
                sql_filter.Append(String.Format(" and isnull(place_type, '') = '{0}'", eddRow.Item("Place_Type").ToString.Replace("'", "''")))
                sql_filter.Append(String.Format(" and isnull(place_code, '') = '{0}'", eddRow.Item("Place_Code").ToString.Replace("'", "''")))
                sql_filter.Append(String.Format(" and isnull(place_subcode, '') = '{0}'", eddRow.Item("Place_Subcode").ToString.Replace("'", "''")))
            Else
                ' For other source tables the resource metadata narrows the match, but only for
                ' values that are non-empty; file_date is compared as the text produced by
                ' ToString.
                Dim title As String = eddRow.Item("Resource_Title_Name").ToString
                Dim creator As String = eddRow.Item("Resource_Creator_Name").ToString
                Dim subject As String = eddRow.Item("Resource_Subject_Text").ToString
                Dim pub As String = eddRow.Item("Resource_Publisher_Name").ToString
                Dim filedate As String = eddRow.Item("Resource_Date").ToString
                If Not String.IsNullOrEmpty(title) Then
                    sql_filter.Append(String.Format(" and title='{0}'", title.Replace("'", "''")))
                End If
                If Not String.IsNullOrEmpty(creator) Then
                    sql_filter.Append(String.Format(" and author='{0}'", creator.Replace("'", "''")))
                End If
                If Not String.IsNullOrEmpty(subject) Then
                    sql_filter.Append(String.Format(" and remark='{0}'", subject.Replace("'", "''")))
                End If
                If Not String.IsNullOrEmpty(pub) Then
                    sql_filter.Append(String.Format(" and publisher='{0}'", pub.Replace("'", "''")))
                End If
                If Not String.IsNullOrEmpty(filedate) Then
                    sql_filter.Append(String.Format(" and file_date='{0}'", filedate.Replace("'", "''")))
                End If
            End If
            Dim filter = sql_filter.ToString
            Dim rs() As DataRow
            ' Lookup order: files already added to the package in this load, then cached database
            ' rows, then a database query. The first hit wins and is stored in FileID.
            If Me.FormatDefinition.package.Tables("dt_file").Rows.Count > 0 Then
                rs = Me.FormatDefinition.package.Tables("dt_file").Select(filter)
                If rs.Count > 0 Then
                    Me.FileID = rs(0)("file_id")
                    Return Me.FileID
                End If
            End If
            If dbFiles.Tables("dt_file").Rows.Count > 0 Then
                rs = dbFiles.Tables("dt_file").Select(filter)
                If rs.Count > 0 Then
                    Me.FileID = rs(0).Item("file_id")
                    Return Me.FileID
                End If
            End If
            ' Builds the select list from the cached schema, leaving out the content column so the
            ' query does not fetch file content.
            Dim sb As New System.Text.StringBuilder
            For Each col As DataColumn In dbFiles.Tables("dt_file").Columns
                If col.ColumnName.ToLowerInvariant <> "content" Then
                    sb.Append(", " & col.ColumnName)
                End If
            Next
            ' Drops the leading comma from the list built as ", a, b"; the remaining leading space
            ' is harmless in the SQL.
            sb.Remove(0, 1)
            Dim cmd As String
            cmd = "select " & sb.ToString & " from dt_file where " & filter
            Dim rsFile As New DataSet
            Me.FormatDefinition.package.Connection.Fill(rsFile, "dt_file", New EarthSoft.Common.Data.SafeSqlString(cmd))
            If rsFile.Tables("dt_file").Rows.Count > 0 Then
                ' Copies the first database match into the dbFiles cache, so a later row with the
                ' same filter is answered at the cache step without another query.
                Dim r As DataRow = dbFiles.Tables("dt_file").NewRow
                For Each col As DataColumn In rsFile.Tables("dt_file").Columns
                    r(col.ColumnName) = rsFile.Tables("dt_file").Rows(0).Item(col)
                Next
                dbFiles.Tables("dt_file").Rows.Add(r)
                Me.FileID = rsFile.Tables("dt_file").Rows(0).Item("file_id")
            Else
                ' No match in the package, cache or database: a fresh primary key is taken from
                ' the connection.
                Me.FileID = Me.FormatDefinition.package.Connection.NewId(EarthSoft.Common.Data.Connection.Ids.PrimaryKey)
            End If
        Catch ex As Exception
            Me.FileID = -1
        End Try
        Return Me.FileID
    End Function

  ''' <summary>
  ''' Returns whatever CreateFileID last stored in FileID, or DBNull when the row carries no file
  ''' metadata according to Populate_dt_file.
  ''' </summary>
  Public Function GetFileID(ByVal eddRow As DataRow)
    If Me.Populate_dt_file(eddRow) Then
      Return Me.FileID
    Else
      Return DBNull.Value
    End If
  End Function

  ''' <summary>
  ''' Returns the remapped Result_Text, or DBNull when it is null. When the remapped text parses as
  ''' a Double, the same value is also written to result_numeric; text such as "&lt;0.5" fails the
  ''' parse and leaves result_numeric unchanged.
  ''' </summary>
  Public Function MapResultValue(ByVal eddrow As DataRow, ByVal targetRow As DataRow)
    Dim val As Object = DBNull.Value
    With eddrow
      If Not .IsNull("Result_Text") Then
        val = Me.Remap(eddrow("Result_Text"), "Result_Text", eddrow, "result_text", targetRow)
        'try and fill result_numeric
        'no value if not numeric
        Dim v As Double
        If Double.TryParse(val.ToString, v) Then
          targetRow("result_numeric") = val
        End If
      End If
    End With
    Return val
  End Function

  ''' <summary>
  ''' Repeats the remap done in MapResultValue but returns the parsed Double itself. Non-numeric or
  ''' null text gives DBNull.
  ''' </summary>
  Public Function GetResultNumeric(ByVal eddrow As DataRow, ByVal targetRow As DataRow)
    Dim val As Object = DBNull.Value
    With eddrow
      If Not .IsNull("Result_Text") Then
        val = Me.Remap(eddrow("Result_Text"), "Result_Text", eddrow, "result_text", targetRow)
        'try and fill result_numeric
        Dim v As Double
        If Double.TryParse(val.ToString, v) Then
          Return v
        End If
      End If
    End With
    Return DBNull.Value
  End Function

  ''' <summary>
  ''' The condition is Not (all three null), so Result_Unit is returned when any one limit is
  ''' present. For example, a row with only Lower_Quantification_Limit set still gets Result_Unit as
  ''' its unit.
  ''' </summary>
  Public Function GetDetectionLimitUnit(ByVal eddRow As DataRow)
    With eddRow
      If Not (.IsNull("Method_Detection_Limit") AndAlso .IsNull("Upper_Quantification_Limit") AndAlso .IsNull("Lower_Quantification_Limit")) Then
        Return .Item("Result_Unit")
      End If
      Return DBNull.Value
    End With
  End Function

  ''' <summary>
  ''' Defaults to "Y" when the source gives no Reportable_Result.
  ''' </summary>
  Public Function SetReportableResult(ByVal eddRow As DataRow)
    With eddRow
      If Not .IsNull("Reportable_Result") Then
        Return .Item("Reportable_Result")
      End If
      Return "Y"
    End With
  End Function

  ''' <summary>
  ''' Compares the lowercased condition. Only "detected and quantified" and "detected not
  ''' quantified" give "Y"; every other text, including null (empty) and unknown values, falls
  ''' through to "N".
  ''' </summary>
  Public Function MapDetectFlag(ByVal eddRow As DataRow)
    Dim s = eddRow.Item("Result_Detection_Condition").ToString.ToLower
    If s = "detected and quantified" Then
      Return "Y"
    End If
    If s = "not detected" Then
      Return "N"
    End If
    If s = "present below quantification limit" Then
      Return "N"
    End If
    If s = "present above quantification limit" Then
      Return "N"
    End If
    If s = "not reported" Then
      Return "N"
    End If
    If s = "detected not quantified" Then
      Return "Y"
    End If
    Return "N"
  End Function


  ''' <summary>
  ''' Finds the package dt_sample row whose sys_sample_code equals Activity_ID, with single quotes
  ''' doubled. When nothing matches, indexing the empty result throws, and the catch returns DBNull.
  ''' </summary>
  Public Function GetSysLocCode(ByVal eddRow As DataRow)
    Try
      Dim dr = Me.FormatDefinition.package.Tables("dt_sample").Select(String.Format("sys_sample_code='{0}'", eddRow("Activity_ID").ToString.Replace("'", "''")))(0)
      If dr Is Nothing Then
        Return DBNull.Value
      Else
        Return dr.Item("sys_loc_code")
      End If
    Catch ex As Exception
      Return DBNull.Value
    End Try
  End Function

  ''' <summary>
  ''' Joins test id and CAS number with a dot; for example, test id 42 and CAS 7440-38-2 give
  ''' "42.7440-38-2".
  ''' </summary>
  Public Function GetFilePlaceCode(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
    Return String.Format("{0}.{1}", GetTestID(eddRow, targetRow), GetCasRn(eddRow, targetRow))
  End Function

  ''' <summary>
  ''' Joins Location_ID and Index_ID with a dot; null cells format as empty text, as in "L1." for a
  ''' missing Index_ID.
  ''' </summary>
  Public Function GetIndexPlaceCode(ByVal eddRow As DataRow) As String
    Return String.Format("{0}.{1}", eddRow.Item("Location_ID"), eddRow.Item("Index_ID"))
  End Function

    ''' <summary>
    ''' Uses the explicit file type when given. Otherwise it takes the extension from the last dot
    ''' of Result_File_Name, dot included: "scan.v2.pdf" gives ".pdf", and a name with no dot gives
    ''' DBNull.
    ''' </summary>
    Public Function GetFileType(ByVal eddRow As DataRow)
        If Not eddRow.IsNull("Result_File_Type") Then
            Return eddRow("Result_File_Type")
        Else
            Dim filename As String = eddRow.Item("Result_File_Name").ToString
            Dim i = filename.LastIndexOf(".")
            If i >= 0 Then
                Return filename.Substring(i)
            Else
                Return DBNull.Value
            End If
        End If
    End Function

    ''' <summary>
    ''' Same rule as GetFileType, but the extension comes from File_Name_or_Resource_ID.
    ''' </summary>
    Public Function GetFileType2(ByVal eddRow As DataRow)
        If Not eddRow.IsNull("Result_File_Type") Then
            Return eddRow("Result_File_Type")
        Else
            Dim filename As String = eddRow.Item("File_Name_or_Resource_ID").ToString
            Dim i = filename.LastIndexOf(".")
            If i >= 0 Then
                Return filename.Substring(i)
            Else
                Return DBNull.Value
            End If
        End If
    End Function

    Public Overrides Function Remap(ByVal originalValue As Object, ByVal sourceColumn As String, ByVal eddRow As System.Data.DataRow,
                                    ByVal targetColumn As String, ByVal targetRow As System.Data.DataRow) As Object
        ' Null, DBNull and empty values are returned unchanged without a lookup.
        If originalValue Is Nothing OrElse originalValue Is DBNull.Value OrElse String.IsNullOrEmpty(originalValue.ToString) Then
            Return originalValue
        End If
        Dim filter As String, v = originalValue.ToString
        ' Each of [ ] % * is wrapped in brackets so it matches literally in the Select filter's
        ' LIKE. When a bracket occurs, a single pass over the characters wraps each one once, so
        ' brackets added here are not wrapped again.
        If v.Contains("[") OrElse v.Contains("]") Then
            Dim sb = New StringBuilder(v.Length)
            For i = 0 To (v.Length - 1)
                Select Case CStr(v(i))
                    Case "[", "]", "%", "*"
                        sb.Append(String.Format("[{0}]", v(i)))
                    Case Else
                        sb.Append(v(i))
                End Select
            Next
            v = sb.ToString
        Else
            ' This branch runs only when the value has no brackets, so the first two replaces
            ' change nothing and only % and * are wrapped. For example, "5%" becomes "5[%]", which
            ' LIKE then matches literally.
            v = v.Replace("]", "[]]").Replace("[", "[[]").Replace("%", "[%]").Replace("*", "[*]")
        End If
        ' Single quotes are doubled after the wrapping, so a quote inside the value cannot end the
        ' literal. With no wildcards left, LIKE acts as an equality test on EXTERNAL_VALUE.
        filter = String.Format("EXTERNAL_FIELD = '{0}' and EXTERNAL_VALUE like '{1}'", sourceColumn, v.Replace("'", "''"))
        Dim rs() As DataRow = rt_remap_detail.Select(filter)
        ' A value is translated only when exactly one remap row matches; zero or several matches
        ' keep the original value.
        If rs.Length = 1 Then
            Return rs.First.Item("INTERNAL_VALUE")
        End If
        Return originalValue
    End Function

    ''' <summary>
    ''' Picks a loader by the lowercased extension, so ".XLSX" works the same as ".xlsx". The
    ''' tablename argument is used only by the text loaders: CSV with comma and double-quote
    ''' settings, and the default text path for any other extension.
    ''' </summary>
    Public Overrides Function Open(ByVal filename As String, ByRef Efd As EarthSoft.EDP.EddFormatDefinition, Optional ByVal tablename As String = "") As Boolean
        Dim result As Boolean = False
        Select Case System.IO.Path.GetExtension(filename).ToLower
            Case ".xls", ".xlsx"
                result = EarthSoft.EDP.IO.ExcelFile.LoadWorkbook(filename, Efd)
            Case ".xml"
                result = EarthSoft.EDP.IO.XmlFile.LoadFile(filename, Efd)
            Case ".csv"
                result = EarthSoft.EDP.IO.TextFile.LoadFile(filename, Efd.GetTable(tablename), ","c, """"c)
            Case ".zip", ".edd"
                result = LoadZipFile(filename, Efd)
            Case ".mdb"
                result = EarthSoft.EDP.IO.MdbFile.LoadDatabase(filename, Efd)
            Case Else
                result = EarthSoft.EDP.IO.TextFile.LoadFile(filename, Efd.GetTable(tablename))
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Strips every xmlns and xmlns:prefix declaration, and any prefixed schemaLocation attribute
    ''' such as xsi:schemaLocation, from the raw text before it is loaded, so elements are read
    ''' without namespaces. The \S+ requires at least one character before "schemaLocation", so a
    ''' bare unprefixed schemaLocation attribute is left in place.
    ''' </summary>
    Public Overrides Sub LoadingPreprocess(ByVal filename As String, ByRef fileContent As String)

        fileContent = System.Text.RegularExpressions.Regex.Replace(fileContent, "xmlns[^=]*=""[^""]*""", "")
        fileContent = System.Text.RegularExpressions.Regex.Replace(fileContent, "\S+schemaLocation[^=]*=""[^""]*""", "")
    End Sub

End Class

' Handles file and mapping work for grid and EDD rows. When a file cell's button is clicked, the
' file is read from disk into type, date and Base64 content cells. The mapping functions look
' values up in reference and target tables (facility, CAS number, frequency type, sample, test,
' county) and cache some results in Static locals between calls. AddReference fills the shared
' Samples dictionary on one pass, and MapSampleFields copies from it on a later pass. GetTestID
' builds its match key through GetCurrentKey, which in turn may call GetColumnNumber.
Imports System.Collections.Generic
Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Imports EarthSoft.Common
Imports EarthSoft.Common.Data
Imports EarthSoft.EDP

Partial Public Class ALLAFENHandler
    Inherits EddCustomHandler

    Private Sub Files_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Dim strKey As Object = e.Cell.Column.Key
        ' When either of these two columns changes, the row's Place_Code cell is passed to
        ' edp.AfterCellUpdate so that cell's update handling runs again.
        If strKey = "Place_Type" OrElse strKey = "Org_Code" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Place_Code"))
        End If
    End Sub

    Public Overrides Sub Grid_ClickCellButton(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Dim fileDialog As OpenFileDialog = New OpenFileDialog()
        With fileDialog
            .Title = "Select File"
            ' Cancelling returns before anything is touched, so the cell keeps its old value and
            ' the file fields are not cleared.
            If .ShowDialog = DialogResult.Cancel Then
                Exit Sub
            End If
        End With
        ' The cell shows only the bare file name, such as "report.pdf". The full path is passed on
        ' so the file can still be opened from disk.
        e.Cell.Value = Path.GetFileName(fileDialog.FileName)
        PopulateFileFields(e, fileDialog.FileName)
    End Sub

    Private Sub PopulateFileFields(ByVal e As Object, ByVal filename As String)
        Dim eRow As Object = e.cell.row.cells
        ' Only the Files and Results bands are handled; a click in any other band changes nothing
        ' beyond the cell value.
        If (e.cell.Band.Key = "Files") Then
            If (File.Exists(filename)) Then


                ' The extension includes its leading dot, for example ".pdf". When a lookup
                ' exists, FindRows searches it by that extension. If the lookup is missing or has
                ' no match, the raw extension is stored as the file type.
                Dim eLookup As EddColumn = Files.Columns("File_Type")
                If eLookup.Lookup Is Nothing Then
                    eRow.Item("File_Type").Value = Path.GetExtension(filename)
                Else
                    Dim rows() As System.Data.DataRowView = eLookup.Lookup.FindRows(Path.GetExtension(filename))
                    If rows.Length > 0 Then
                        eRow.Item("File_Type").Value = rows(0).Item("file_type")
                    Else
                        eRow.Item("File_Type").Value = Path.GetExtension(filename)
                    End If
                End If

                ' The creation date is filled only for types whose rt_file_type row has an
                ' app_code beginning with "image" is absent. For such image types File_Date is
                ' left as it was. Quotes are doubled so a type containing ' stays a valid Select
                ' literal.
                Dim filetypes() As DataRow = Me.FormatDefinition.Package.Tables("rt_file_type").Select(String.Format("file_type='{0}' and app_code like 'image%'", eRow.item("File_Type").Value.ToString.Replace("'", "''")))

                If filetypes.Length = 0 Then
                    eRow.Item("File_Date").Value = File.GetCreationTime(filename).Date
                End If

                'File_Content
                Dim strm As FileStream = New FileStream(filename, FileMode.Open, FileAccess.Read)
                Try
                    ' The buffer is sized to the whole file, so the full contents end up as one
                    ' Base64 string in File_Content.
                    Dim byteData() As Byte = New Byte(strm.Length - 1) {}
                    strm.Read(byteData, 0, strm.Length)
                    eRow.Item("File_Content").Value = Convert.ToBase64String(byteData)
                Catch ex As Exception
                    ' A file that cannot be read is reported, not taken as read.
                    Throw
                Finally
                    ' Closing in Finally releases the file handle whether the read succeeds or the
                    ' rethrow runs.
                    strm.Close()
                End Try
            Else
                ' A path that no longer exists clears all three file cells to DBNull rather than
                ' leaving stale data.
                eRow.Item("File_Type").Value = DBNull.Value
                eRow.Item("File_Date").Value = DBNull.Value
                eRow.Item("File_Content").Value = DBNull.Value
            End If
		ElseIf e.cell.Band.Key = "Results" Then
			If (File.Exists(filename)) Then
                ' Unlike the Files band, the Results band always sets its date from the creation
                ' time, with no file-type check.
                eRow.Item("Result_File_Date").Value = File.GetCreationTime(filename).Date
                'File_Content
                Dim strm As FileStream = New FileStream(filename, FileMode.Open, FileAccess.Read)
                Try
                    Dim byteData() As Byte = New Byte(strm.Length - 1) {}
                    strm.Read(byteData, 0, strm.Length)
                    eRow.Item("Result_File_Content").Value = Convert.ToBase64String(byteData)
                Catch ex As Exception
                    ' A file that cannot be read is reported, not taken as read.
                    Throw
                Finally
                    strm.Close()
                End Try
            Else
                eRow.Item("Result_File_Date").Value = DBNull.Value
                eRow.Item("Result_File_Content").Value = DBNull.Value
            End If
		End If
	End Sub

    Function NewFacilityID(ByVal eddRow As DataRow) As Integer
        Try
            ' Looks the organization up by facility_code in dt_facility. If it is found, that id
            ' is reused; otherwise a fresh id is drawn from the connection.
            Dim sql As String = String.Format("select facility_id from dt_facility where facility_code='{0}'", eddRow("OrganizationIdentifier").ToString.Replace("'", "''"))
            Dim ds As New DataSet
            Me.FormatDefinition.Package.Connection.Fill(ds, "facility", New SafeSqlString(sql))
            If ds.Tables("facility").Rows.Count > 0 Then
                ' The result is written to the FacilityID member as well as being returned, so
                ' later code reading FacilityID sees this value.
                FacilityID = ds.Tables("facility").Rows(0).Item("facility_id")
            Else
                FacilityID = Me.FormatDefinition.Package.Connection.NewId(Connection.Ids.dt_facility)
            End If
        Catch ex As Exception
            ' Any failure in the query or id allocation yields Int32.MinValue instead of an
            ' exception.
            FacilityID = System.Int32.MinValue
        End Try
        Return FacilityID
    End Function

    Function GetFacilityID(ByVal eddrow As DataRow) As Integer
        ' These Static locals persist across calls, so consecutive rows with the same Org_Code
        ' skip the Select. The cache is shared by every caller of this method on the instance.
        Static _cachedFacilityCode As String
        Static _cachedFacilityId As Integer
        ' With no Org_Code the connection's currently selected facility is used, and the cache is
        ' left untouched.
        If eddrow.IsNull("Org_Code") Then Return Me.FormatDefinition.Package.Connection.SelectedFacility.Id
        Try
            Dim orgCode As String = eddrow.Item("Org_Code").ToString
            If _cachedFacilityCode Is Nothing OrElse Not _cachedFacilityCode.Equals(orgCode) Then
                ' The code is cached before the lookup. An unmatched code or a failure leaves
                ' Int32.MinValue cached for that code until a different code arrives.
                _cachedFacilityCode = orgCode
                Dim rows() As DataRow = Me.dtFacilities.Select(String.Format("facility_code='{0}'", orgCode.Replace("'", "''")))
                If rows.Count > 0 Then
                    _cachedFacilityId = rows(0).Item("facility_id")
                Else
                    _cachedFacilityId = Int32.MinValue
                End If
            End If
        Catch ex As Exception
            _cachedFacilityId = Int32.MinValue
        End Try
        Return _cachedFacilityId
    End Function

    Public Function AddReference(eddRow As DataRow, targetRow As DataRow)
        Try
            ' ClearDictionary is set by MapSampleFields, so the first AddReference after a mapping
            ' pass starts an empty Samples dictionary for the next batch.
            If ClearDictionary Then
                Samples.Clear()
                ClearDictionary = False
            End If
            With eddRow
                ' A SampleRecord is stored only when at least one container or preservation field
                ' is filled. Rows with all five empty add nothing.
                If (Not .IsNull("Container_Type") OrElse
                    Not .IsNull("Container_Color") OrElse
                    Not .IsNull("Chemical_Preservative") OrElse
                    Not .IsNull("Thermal_Preservative") OrElse
                    Not .IsNull("Transport_Storage_Description")) Then
                    ' The first row seen for an Activity_ID wins; later rows with the same id do
                    ' not replace it.
                    If Not Samples.ContainsKey(.Item("Activity_ID").ToString) Then
                        Samples.Add(.Item("Activity_ID").ToString, New SampleRecord(eddRow))
                    End If
                End If
            End With
        Catch ex As Exception

        End Try
        ' Any exception above is swallowed, and the Activity_ID is returned either way.
        Return eddRow!Activity_ID
    End Function

    Public Function MapSampleFields(eddRow As DataRow, targetRow As DataRow)
        ' Marking the dictionary for clearing here is what makes AddReference reset Samples at the
        ' start of its next pass.
        ClearDictionary = True
        With targetRow
            ' Targets whose Activity_ID had no container or preservation data keep their existing
            ' values for these seven columns.
            If Samples.ContainsKey(eddRow.Item("Activity_ID").ToString) Then
                Dim Sample As SampleRecord
                Sample = Samples.Item(eddRow.Item("Activity_ID").ToString)
                .Item("container_type") = Sample.ContainerType
                .Item("container_color") = Sample.ContainerColor
                .Item("container_size") = Sample.ContainerSize
                .Item("container_unit") = Sample.ContainerSizeUnit
                .Item("preservative") = Sample.Preservative
                .Item("temp_preserve_type") = Sample.TempPreserveType
                .Item("remark") = Sample.Remark
            End If
        End With
        ' The return value is the row's Time_Basis, not anything read from the sample record.
        Return eddRow("Time_Basis")
    End Function

    Function GetCasRn(eddRow As DataRow, targetRow As DataRow) As String
        Static _cachedCharacteristicName As String = String.Empty
        Static _cachedCasRn As String = String.Empty
        Dim Name As String = eddRow.Item("Characteristic_Name").ToString
        ' The Static cache means a run of rows with the same Characteristic_Name queries
        ' rt_analyte only once. An unmatched name caches an empty CAS number.
        If Not _cachedCharacteristicName.Equals(Name) Then
            _cachedCharacteristicName = Name
            Dim rows() As DataRow = rt_analyte.Select("chemical_name = '" + _cachedCharacteristicName.Replace("'", "''") + "'")
            If rows.Count > 0 Then
                _cachedCasRn = rows(0).Item("cas_rn").ToString
            Else
                _cachedCasRn = String.Empty
            End If
        End If
        Return _cachedCasRn
    End Function

    Private Function GetFrequencyType(eddRow As DataRow, strField As String) As String
        Static _cachedFrequencyType As String = String.Empty
        With eddRow
            ' For comment rows or an empty field, no lookup is done and the value cached by the
            ' previous call is returned unchanged.
            If Not IsCommentRow(eddRow) Then
                If Not .IsNull(strField) Then
                    Dim rows() As DataRow = Me.FormatDefinition.Package.Tables("rt_frequency_class").Select(String.Format("frequency_class='{0}'", .Item(strField).ToString.Replace("'", "''")))
                    ' A result is taken only when exactly one frequency class matches; zero or
                    ' several matches give an empty string. The result is upper-cased.
                    If rows.Length = 1 Then
                        _cachedFrequencyType = rows(0).Item("frequency_type").ToString.ToUpper
                    Else
                        _cachedFrequencyType = String.Empty
                    End If
                End If
            End If
        End With
        Return _cachedFrequencyType
    End Function

    Public Function GetSampleID(eddRow As DataRow, targetRow As DataRow) As Integer
        Dim sampleId As Integer
        Dim activityId As String = eddRow.Item("Activity_ID").ToString
        ' The Activity_ID is matched against sys_sample_code in dt_sample. No match gives -1,
        ' which then becomes part of the test key.
        Dim rows() As DataRow = dt_sample.Select("sys_sample_code = '" + activityId.Replace("'", "''") + "'")
        If rows.Count > 0 Then
            sampleId = CInt(rows(0).Item("sample_id"))
        Else
            sampleId = -1
        End If
        Return sampleId
    End Function

    Public Function GetTestID(eddRow As DataRow, targetRow As DataRow) As Integer
        Dim testId As Integer

        ' Passing True makes the key include the column number, so the match below is on the
        ' complete alternate key.
        Dim currentkey As WqxTestAlternateKey = GetCurrentKey(eddRow, targetRow, True)

        Dim sSQL As New StringBuilder(255)
		With currentkey
			' get a list of the possible matches based on sample, method, date, fraction, column and type
			sSQL.Append("sample_id = '" & CStr(.sample_id) & "' AND analytic_method = '" & .analytic_method.Replace("'", "''") & "' ")
			' In the DataTable filter language, isnull maps a null analysis_date to 1900-01-01,
			' and #...# marks a date literal. A null date in the table therefore matches only a
			' key date equal to that value.
			sSQL.Append(String.Format(" and isnull(analysis_date, #1900/1/1 00:00:00#) = #{0}#", .analysis_date.ToString("yyyy-MM-dd HH:mm:ss")))
			sSQL.Append(String.Format(" and isnull(fraction, '') = '{0}'", .fraction.Replace("'", "''")))
            sSQL.Append(String.Format(" and isnull(column_number, '') = '{0}'", .column_number.Replace("'", "''")))
			sSQL.Append(String.Format(" and isnull(test_type, '') = '{0}'", .test_type.Replace("'", "''")))
			sSQL.Append(String.Format(" and isnull(biological_intent, '') = '{0}'", .biological_intent.Replace("'", "''")))
			sSQL.Append(String.Format(" and isnull(taxon, '') = '{0}'", .taxon.Replace("'", "''")))
            sSQL.Append(String.Format(" and isnull(unknown_species_identifier, '') = '{0}'", .Unidentified_Species.Replace("'", "''")))
        End With
        Dim rows() As DataRow = dt_test.Select(sSQL.ToString)
        If rows.Count > 0 Then
            ' The first matching test wins; -1 means no existing test matches this key.
            testId = CInt(rows(0).Item("test_id"))
        Else
            testId = -1
        End If
        Return testId
    End Function

    ''' <summary>
    ''' With FindColumnNumber False, column_number stays unset. GetColumnNumber calls back with
    ''' False, which keeps the two methods from recursing without end.
    ''' </summary>
    Private Function GetCurrentKey(eddRow As DataRow, targetRow As DataRow, FindColumnNumber As Boolean) As WqxTestAlternateKey
        Dim currentkey As New WqxTestAlternateKey
        currentkey.sample_id = GetSampleID(eddRow, targetRow)
        currentkey.analytic_method = GetAnalyticMethod(eddRow)
        currentkey.analysis_date = GetAnalysis_Start_Date(eddRow)
        currentkey.fraction = Remap(eddRow.Item("Filtered_Fraction").ToString, "Filtered_Fraction", eddRow, "fraction", targetRow)
        If (FindColumnNumber = True) Then
            currentkey.column_number = GetColumnNumber(eddRow, targetRow)
        End If
        currentkey.test_type = GetTest_Type(eddRow)
        ' Null optional fields become empty strings, to line up with the isnull(...,'')
        ' comparisons in the test filters.
        currentkey.biological_intent = IIf(eddRow.IsNull("Biological_Intent"), String.Empty, eddRow.Item("Biological_Intent"))
        currentkey.taxon = IIf(eddRow.IsNull("Subject_Taxon"), String.Empty, eddRow.Item("Subject_Taxon"))
        currentkey.Unidentified_Species = IIf(eddRow.IsNull("Unidentified_Species_ID"), String.Empty, eddRow.Item("Unidentified_Species_ID"))
        Return currentkey
    End Function

    Public Function GetColumnNumber(eddRow As DataRow, targetRow As DataRow) As String

        With eddRow

            ' A column number is worked out only when at least one basis or dilution field is
            ' filled; otherwise "NA" is returned at the end.
            If Not .IsNull("weight_basis") OrElse
        Not .IsNull("temperature_basis") OrElse
        Not .IsNull("dilution_factor") OrElse
        Not .IsNull("time_basis") Then

                Dim currentkey As WqxTestAlternateKey = GetCurrentKey(eddRow, targetRow, False)

                Dim sSQL_A As New StringBuilder(255)
                With currentkey

                    ' get a list of the possible matches based on sample, method, date, fraction and type
                    sSQL_A.Append("sample_id = '" & CStr(.sample_id) & "' AND analytic_method = '" & .analytic_method.Replace("'", "''") & "' ")
                    sSQL_A.Append(String.Format(" and isnull(analysis_date, #1900/1/1 00:00:00#) = #{0}#", .analysis_date.ToString("yyyy-MM-dd HH:mm:ss")))
                    sSQL_A.Append(String.Format(" and isnull(fraction, '') = '{0}'", .fraction.Replace("'", "''")))
                    sSQL_A.Append(String.Format(" and isnull(test_type, '') = '{0}'", .test_type.Replace("'", "''")))
                    sSQL_A.Append(String.Format(" and isnull(biological_intent, '') = '{0}'", .biological_intent.Replace("'", "''")))
                    sSQL_A.Append(String.Format(" and isnull(taxon, '') = '{0}'", .taxon.Replace("'", "''")))
                    sSQL_A.Append(String.Format(" and isnull(unknown_species_identifier, '') = '{0}'", .Unidentified_Species.Replace("'", "''")))

                End With

                Dim sSQL_B As New StringBuilder()
                sSQL_B.Append(String.Format(" and isnull(basis, '') = '{0}'", .Item("weight_basis").ToString.Replace("'", "''")))
                sSQL_B.Append(String.Format(" and isnull(temp_basis, '') = '{0}'", .Item("temperature_basis").ToString.Replace("'", "''")))
                sSQL_B.Append(String.Format(" and isnull(duration_basis, '') = '{0}'", .Item("time_basis").ToString.Replace("'", "''")))
                ' dilution_factor is converted to text in the filter so it can be compared against
                ' the row's string form.
                sSQL_B.Append(String.Format(" and isnull(convert(dilution_factor, 'System.String'), '') = '{0}'", .Item("dilution_factor").ToString.Replace("'", "''")))
                sSQL_B.Append(String.Format(" and isnull(custom_field_1, '') = '{0}'", .Item("Tissue_Anatomy").ToString.Replace("'", "''")))

                ' get possible exact matches
                Dim rows() As DataRow = dt_test.Select(sSQL_A.ToString & sSQL_B.ToString)
                If rows.Length > 0 Then
                    ' there is an exact match, use the column number
                    Return CStr(rows(0).Item("column_number"))
                Else
                    ' there is no match, increment the column number
                    rows = dt_test.Select(sSQL_A.ToString)
                    ' Among the tests sharing the base key, only those with some basis or dilution
                    ' value set count toward the highest column number.
                    rows = (From dr In rows Where dr.IsNull("basis") = False Or dr.IsNull("temp_basis") = False Or dr.IsNull("duration_basis") = False Or dr.IsNull("dilution_factor") = False Select dr).ToArray
                    If rows.Length > 0 Then
                        Dim MaxColumnNumber As Integer = 0
                        Dim TestColNumber As Integer
                        For Each row As DataRow In rows
                            ' Non-numeric column numbers are skipped. For example, existing values
                            ' "1", "2" and "A" give a maximum of 2, so "3" is returned.
                            If Integer.TryParse(row("column_number").ToString, TestColNumber) Then
                                If TestColNumber > MaxColumnNumber Then
                                    MaxColumnNumber = TestColNumber
                                End If
                            End If
                        Next
                        Return (MaxColumnNumber + 1).ToString
                    Else
                        ' When no such test exists yet, numbering starts at "1".
                        Return "1"
                    End If
                End If

            End If

        End With
        Return "NA"

    End Function

    Public Function GetCountyCode(eddrow As DataRow)

        With eddrow
            ' A null county gives DBNull. Otherwise, if rt_county holds a row with this state code
            ' and a county_name equal to the given value, its county_name is returned. With no
            ' match, the original value is passed through.
            If .IsNull("County_Code") Then
                Return DBNull.Value
            Else
                Dim countyname As String = .Item("County_Code").ToString.Replace("'", "''")
                Dim statecode As String = .Item("State_Code").ToString.Replace("'", "''")
                Dim expression As String = String.Format("state_code='{0}' and county_name='{1}'", statecode, countyname)
                Dim rows() As DataRow = Me.FormatDefinition.Package.Tables("rt_county").Select(expression)
                If rows.Length > 0 Then
                    Return rows(0).Item("county_name")
                Else
                    Return .Item("County_Code")
                End If
            End If
        End With

    End Function
	Public Function GetAnalyticMethod(eddRow As DataRow) As String
		If Not eddRow.IsNull("Analytical_Method_ID") Then
			Return eddRow!Analytical_Method_ID
		Else
			' When no method ID is given, a fixed placeholder method name is used, so the test key
			' always has a method.
			Return "QUABEVIK_Unspecified"
		End If
	End Function

	Public Function GetTest_Type(eddRow As DataRow) As String
		If Not eddRow.IsNull("Statistical_Basis") Then
			' The value is cut to 10 characters before trimming. For example, "  Mean value"
			' becomes "  Mean val" and then "Mean val".
			Return Left(eddRow.Item("Statistical_Basis"), 10).Trim
		Else
			' INITIAL is the test type used whenever no statistical basis is given.
			Return "INITIAL"
		End If
	End Function
	Public Function Check_for_Location_Description(eddRow As DataRow) As String
		If Not eddRow.IsNull("Location_Description") Then
			' A filled Location_Description yields this fixed pointer text, and an empty one
			' yields Nothing.
			Return "See Remark_2"
		Else
		   Return Nothing
		End If
	End Function

	Public Function GetPublicLatitude(eddRow As DataRow) As String
		If eddRow.IsNull("Public_Latitude") Then
			' Latitude is used when no separate public latitude is given; with neither, Nothing.
			Return If(eddRow.IsNull("Latitude"), Nothing, eddRow.Item("Latitude"))
		Else
			' A given Public_Latitude always takes precedence over Latitude.
			Return eddRow.Item("Public_Latitude")
		End If
	End Function

End Class

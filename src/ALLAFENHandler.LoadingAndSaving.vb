' Reads ALLAFEN data into the EDD tables from XML nodes and zip archives, and writes rows of the
' Files table back out as AttachedBinaryObject elements in the XML document. On load,
' CustomColumnLoading sends three Results columns to helpers that spread up to three repeated XML
' values over columns numbered 1 to 3, and it sets Files.Place_Type from where an attachment sat.
' LoadZipFile sorts the archive's entries, loads text sections, workbooks, databases and XML as
' data, and sends every leftover entry through ProcessNonDataFile into a file section, using
' FindColumnName where a table does not name its file columns. The load mode of the format
' definition is switched to All for the whole zip load and put back afterwards. On save,
' CustomRowSaving places each Files row by its Place_Type and Place_Code, and CustomColumnSaving
' writes the numbered biological columns through the save helpers.
Imports EarthSoft.EDP
Imports System.Xml
Imports EarthSoft.EDP.IO
Imports System.IO
Imports System.Text.RegularExpressions
Imports ICSharpCode.SharpZipLib.Zip

Partial Public Class ALLAFENHandler
    Inherits EarthSoft.EDP.EddCustomHandler

#Region "Loading"
    ''' <summary>
    ''' Acts only on four column and table pairs; for any other column the row is left unchanged.
    ''' Each of the three Results branches fires on the column ending in _1 and fills sets 1 to 3 in
    ''' one call.
    ''' </summary>
    Public Overrides Sub CustomColumnLoading(ByVal filename As String, ByVal column As EarthSoft.EDP.EddColumn, ByRef parentNode As System.Xml.XmlNode, ByVal eddRow As System.Data.DataRow, ByVal xNsp As System.Xml.XmlNamespaceManager)
        If column.ColumnName = "Place_Type" AndAlso column.Table.TableName = "Files" Then
            ' Builds the place type from the grandparent element's name, so an attachment under an
            ' Organization element gives "OrganizationIdentifier", one under Projects, Locations
            ' or Activities gives Project_ID, Location_ID or Activity_ID, and one directly under WQX
            ' gives none: the values CustomRowSaving switches on.
            Select Case parentNode.ParentNode.LocalName
                Case "WQX" : eddRow(column.ColumnName) = DBNull.Value
                Case "Projects" : eddRow(column.ColumnName) = "Project_ID"
                Case "Locations" : eddRow(column.ColumnName) = "Location_ID"
                Case "Activities" : eddRow(column.ColumnName) = "Activity_ID"
                ' Any other grandparent name also gets the suffix, for example "Foo" gives
                ' "FooIdentifier"; CustomRowSaving matches none of those except
                ' OrganizationIdentifier, so such a row is saved under the first Organization
                ' element.
                Case Else : eddRow(column.ColumnName) = CStr(parentNode.ParentNode.LocalName & "Identifier")
            End Select
        ElseIf column.ColumnName = "Frequency_Class_Descriptor_1" AndAlso column.Table.TableName = "Results" Then
            LoadFrequencyDescriptor(parentNode, eddRow, xNsp)
        ElseIf column.ColumnName = "Functional_Feeding_Group_1" AndAlso column.Table.TableName = "Results" Then
            LoadFunctionalFeedingGroup(parentNode, eddRow, xNsp)
        ElseIf column.ColumnName = "Habit_Name_1" AndAlso column.Table.TableName = "Results" Then
            LoadHabitName(parentNode, eddRow, xNsp)
        End If
    End Sub

    ''' <summary>
    ''' Each FrequencyClassInformation element under BiologicalResultDescription fills one numbered
    ''' set of four columns, taken in document order. A child that is missing or empty has no text
    ''' node, so its column keeps whatever value it already had.
    ''' </summary>
    Private Sub LoadFrequencyDescriptor(ByRef parentNode As XmlNode, _
                                        ByVal eddRow As DataRow, ByVal xNsp As XmlNamespaceManager)
        Dim fcds As XmlNodeList = parentNode.SelectNodes("./BiologicalResultDescription/FrequencyClassInformation", xNsp)
        Dim fdcName, fdcUnit, fdcLag, fdcUag As XmlNode
        For indx As Integer = 0 To fcds.Count - 1
            ' Only three numbered sets exist, so the fourth element (indx 3) and any later ones
            ' end the loop without being read.
            If indx > 2 Then Return
            fdcName = fcds(indx).SelectSingleNode("./FrequencyClassDescriptorCode/text()", xNsp)
            fdcUnit = fcds(indx).SelectSingleNode("./FrequencyClassDescriptorUnitCode/text()", xNsp)
            fdcLag = fcds(indx).SelectSingleNode("./LowerClassBoundValue/text()", xNsp)
            fdcUag = fcds(indx).SelectSingleNode("./UpperClassBoundValue/text()", xNsp)
            ' The suffix is indx + 1; for example, the second element (indx 0 → 1, then 1 → 2)
            ' writes Frequency_Class_Descriptor_2 and its unit and bound columns.
            If Not fdcName Is Nothing Then eddRow("Frequency_Class_Descriptor_" & (indx + 1)) = fdcName.Value
            If Not fdcUnit Is Nothing Then eddRow("Frequency_Class_Bounds_Unit_" & (indx + 1)) = fdcUnit.Value
            If Not fdcLag Is Nothing Then eddRow("Frequency_Class_Lower_Bound_" & (indx + 1)) = fdcLag.Value
            If Not fdcUag Is Nothing Then eddRow("Frequency_Class_Upper_Bound_" & (indx + 1)) = fdcUag.Value

        Next
    End Sub

    Private Sub LoadFunctionalFeedingGroup(ByRef parentNode As XmlNode, _
                                            ByVal eddRow As DataRow, ByVal xNsp As XmlNamespaceManager)
        ' Selecting text() returns one node per non-empty FunctionalFeedingGroupName, so empty
        ' elements are skipped and do not use up a numbered slot.
        Dim fdgs As XmlNodeList = parentNode.SelectNodes("./BiologicalResultDescription/TaxonomicDetails/FunctionalFeedingGroupName/text()", xNsp)
        For indx As Integer = 0 To fdgs.Count - 1
            ' Only values one to three are kept, in Functional_Feeding_Group_1 to _3; later names
            ' are dropped.
            If indx > 2 Then Return
            eddRow("Functional_Feeding_Group_" & (indx + 1)) = fdgs(indx).Value
        Next
    End Sub

    Private Sub LoadHabitName(ByRef parentNode As XmlNode, _
                                ByVal eddRow As DataRow, ByVal xNsp As XmlNamespaceManager)
        ' Works like LoadFunctionalFeedingGroup: up to three non-empty HabitName texts go into
        ' Habit_Name_1 to _3 in document order.
        Dim habts As XmlNodeList = parentNode.SelectNodes("./BiologicalResultDescription/TaxonomicDetails/HabitName/text()", xNsp)
        For indx As Integer = 0 To habts.Count - 1
            If indx > 2 Then Return
            eddRow("Habit_Name_" & (indx + 1)) = habts(indx).Value
        Next
    End Sub

    ''' <summary>
    ''' Opens the archive read-only and lets other readers share it, then defers to the Stream
    ''' overload. Finally closes the file stream on success and on error; errors are logged and then
    ''' rethrown.
    ''' </summary>
    Private Function LoadZipFile(ByVal filename As String, ByVal efd As EddFormatDefinition) As Boolean
        Dim fStream As Stream = Nothing
        Try
            fStream = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.Read)
            Return LoadZipFile(fStream, efd)
        Catch ex As Exception
            _Log.Debug(ex.Message, ex)
            Throw ex
        Finally
            If (Not fStream Is Nothing) Then
                fStream.Close()
            End If
        End Try
    End Function  '-- LoadZipFile(...)


    ''' <summary>
    ''' Returns True only if every data load reported success. VB And does not short-circuit, so a
    ''' failed load still lets the later files load. A CancelLoadException gives False, and any
    ''' other exception is logged and rethrown; in every case the load mode is restored and the
    ''' archive closed.
    ''' </summary>
    Private Function LoadZipFile(ByVal fileStream As Stream, ByVal efd As EddFormatDefinition) As Boolean

        Dim zFile As ICSharpCode.SharpZipLib.Zip.ZipFile = Nothing
        Dim zEntry As ZipEntry

        '-- collect the file sections
        Dim fileSections As New List(Of EddTable)
        ' File sections are tables flagged IsFileSection or the table named by FileSectionName,
        ' compared without regard to case; they receive the non-data files later on.
        For Each eTable As EddTable In efd.Tables
            If eTable.IsFileSection OrElse (efd.FileSectionName.ToLower = eTable.TableName.ToLower) Then
                fileSections.Add(eTable)
            End If
        Next

        Dim sSep, sDelim As Char
        Dim fReader As StreamReader
        Dim loadDS As Boolean
        ' Saved so that Finally can restore the caller's mode, even when a load throws.
        Dim origLoadMode As EddFormatDefinition.EddLoadModes = efd.LoadMode

        '-- set the load mode to all (null values will be overwritten, even when
        '-- the column is set to a preserve loading mode
        efd.LoadMode = EddFormatDefinition.EddLoadModes.All
        loadDS = True
        Dim nonLoadFiles As List(Of ZipEntry) = New List(Of ZipEntry)
        Dim dataFiles As List(Of ZipEntry) = New List(Of ZipEntry)
        Dim nonDataFiles As List(Of ZipEntry) = New List(Of ZipEntry)
        Try
            zFile = New ICSharpCode.SharpZipLib.Zip.ZipFile(fileStream)

            '-- build a list of files to process
            For Each zEntry In zFile
                ' Entries whose size is zero or less, such as folder entries and empty files, are
                ' never loaded or attached.
                If zEntry.Size <= 0 Then Continue For
                ' Workbooks, databases and XML go to nonDataFiles for their own loaders; every
                ' other extension is treated as a possible delimited text section.
                Select Case Path.GetExtension(zEntry.Name).ToLower
                    Case ".xls", ".xlsx", ".mdb", ".accdb", ".xml"
                        nonDataFiles.Add(zEntry)
                    Case Else
                        dataFiles.Add(zEntry)
                End Select
            Next

            '-- load the text files
            For Each section As EddTable In efd.Tables
                ' Walks backwards because matched entries are removed with RemoveAt; going down
                ' keeps the indexes still to be visited valid.
                For i As Integer = dataFiles.Count - 1 To 0 Step -1
                    ' An entry matches when its full name contains the table name followed by a
                    ' dot, in any case and at any position. For example, "data/Results.txt"
                    ' matches the Results section, and several entries can match one section and
                    ' all load into it.
                    If Not (dataFiles(i).Name.ToLower.IndexOf(section.TableName.ToLower & ".") < 0) Then
                        ' An entry that matches a hidden section is removed without loading, so it
                        ' also never becomes an attachment.
                        If Not section.Visible Then
                            '-- remove files for sections that aren't wanted
                            dataFiles.RemoveAt(i)
                        Else
                            '-- only load the mapped file sections that are included
                            fReader = New StreamReader(zFile.GetInputStream(dataFiles(i)), System.Text.Encoding.Default)
                            ' GetFileType reads from the stream to detect the separator and
                            ' delimiter, which uses up that reader; the entry is opened again so
                            ' LoadFile starts from the first byte.
                            TextFile.GetFileType(fReader, sSep, sDelim)
                            fReader = New StreamReader(zFile.GetInputStream(dataFiles(i)), System.Text.Encoding.Default)
                            loadDS = loadDS And TextFile.LoadFile(fReader, section, sSep, sDelim, Nothing)
                            ' These settings record the source file on the section; when several
                            ' entries match, the last one loaded (the lowest index) is what
                            ' remains.
                            section.Filename = dataFiles(i).Name
                            section.FileExtension = Path.GetExtension(dataFiles(i).Name)
                            section.FileSeparator = sSep
                            section.FileDelimiter = sDelim
                            ' After this loop, dataFiles holds only entries that matched no
                            ' section.
                            dataFiles.RemoveAt(i)
                        End If
                    End If
                Next i
            Next section

            '-- load the excel and access zip files
            For Each zEntry In nonDataFiles
                Select Case Path.GetExtension(zEntry.Name.ToLower)
                    Case ".xls", ".xlsx"
                        Dim xRows() As DataRow = Nothing
                        ' With no file section configured, xRows stays Nothing and every workbook
                        ' is loaded as data.
                        If efd.FileSectionName.Length > 0 Then
                            For Each fSection As EddTable In fileSections
                                Dim fNameCol As String = String.Empty
                                ' An explicitly set FileNameColumn is used first, then a column
                                ' named file_name; a section with neither is skipped.
                                If fSection.FileNameColumn.Length > 0 Then
                                    fNameCol = fSection.FileNameColumn
                                ElseIf fSection.Columns.Contains("file_name") Then
                                    fNameCol = "file_name"
                                End If
                                If fNameCol.Length = 0 Then Continue For
                                ' A workbook named in a file section row is an attachment, not
                                ' data. The column name is bracketed and single quotes are doubled
                                ' so names like "file name" and "o'brien.xls" stay valid in the
                                ' Select filter.
                                xRows = fSection.Select(String.Format("[{0}] = '{1}'", fNameCol, zEntry.Name.Replace("'", "''")))
                                ' The first section with a matching row decides it; the rest are
                                ' not searched.
                                If xRows.Length > 0 Then
                                    Exit For
                                End If
                            Next fSection
                        End If

                        ' The workbook is unzipped to a file and loaded as data, unless a file
                        ' section row names it, in which case it is kept as an attachment.
                        If xRows Is Nothing OrElse xRows.Length = 0 Then
                            loadDS = loadDS And ExcelFile.LoadWorkbook(EarthSoft.EDP.IO.ZipFile.Unzip(zFile, zEntry), efd)
                        Else
                            nonLoadFiles.Add(zEntry)
                        End If
                    Case ".mdb", ".accdb"
                        ' Databases and XML files are always loaded as data and never become
                        ' attachments, whatever the file sections hold.
                        loadDS = loadDS And MdbFile.LoadDatabase(EarthSoft.EDP.IO.ZipFile.Unzip(zFile, zEntry), efd)
                    Case ".xml"
                        loadDS = loadDS And XmlFile.LoadFile(EarthSoft.EDP.IO.ZipFile.Unzip(zFile, zEntry), efd)
                End Select
            Next
            '-- add the rest of the files to the non load list
            For Each zEntry In dataFiles
                ' Unmatched entries become attachments, apart from .usr files and entries that are
                ' not files.
                If Not zEntry.Name.ToLower.EndsWith(".usr") AndAlso zEntry.IsFile Then nonLoadFiles.Add(zEntry)
            Next

            ' With no file section, the attachments collected above are not processed.
            If fileSections.Count > 0 Then
                For Each fa As EddTable In fileSections
                    ' Each file section is initialized before any row is added or changed, and
                    ' finalized at the end of its own pass.
                    fa.InitializeLoad()
                Next
                For Each f As ZipEntry In nonLoadFiles
                    ' Each attachment is unzipped to a file first; ProcessNonDataFile stores that
                    ' file's path in the row, not the bytes.
                    ProcessNonDataFile(fileSections, f, EarthSoft.EDP.IO.ZipFile.Unzip(zFile, f))
                Next

                For Each fs As EddTable In fileSections

                    ' A second pass for sections that name both columns: rows that name an archive
                    ' entry but still have no content get that entry's bytes. The full entry name,
                    ' folders included, is compared without regard to case.
                    If fs.FileContentColumn.Length > 0 AndAlso fs.FileNameColumn.Length > 0 Then
                        For Each r As DataRow In fs.Rows
                            If r.IsNull(fs.FileContentColumn) AndAlso Not (r.IsNull(fs.FileNameColumn)) Then
                                For Each z As ZipEntry In zFile
                                    If String.Compare(r.Item(fs.FileNameColumn).ToString(), z.Name, True) = 0 Then
                                        EarthSoft.EDP.IO.ZipFile.UploadFile(r, fs.FileContentColumn, z, zFile)
                                    End If
                                Next
                            End If
                        Next
                    Else
                        ' When the section does not name its columns, guessed ones are used, but
                        ' only if the content column is an EddColumn defined as a byte array.
                        Dim fNameCol As String = FindColumnName(ColumnType.Name, fs)
                        Dim fConCol As String = FindColumnName(ColumnType.Content, fs)
                        If fNameCol.Length > 0 AndAlso fConCol.Length > 0 _
                        AndAlso TypeOf (fs.Columns(fConCol)) Is EddColumn AndAlso CType(fs.Columns(fConCol), EddColumn).DefinedType.ToString = "System.Byte[]" Then

                            For Each r As DataRow In fs.Rows
                                If r.IsNull(fConCol) AndAlso Not (r.IsNull(fNameCol)) Then
                                    For Each z As ZipEntry In zFile
                                        If String.Compare(r.Item(fNameCol).ToString(), z.Name, True) = 0 Then
                                            EarthSoft.EDP.IO.ZipFile.UploadFile(r, fConCol, z, zFile)
                                        End If
                                    Next
                                End If
                            Next
                        End If

                    End If
                    ' Runs for every file section, whichever branch handled it.
                    fs.FinalizeLoad()

                Next
            End If

            Return loadDS
        Catch zEx As CancelLoadException
            _Log.Debug(zEx.Message, zEx)
            Debug.WriteLine(zEx.ToString)
            Return False
        Catch ex As Exception
            _Log.Debug(ex.Message, ex)
            Throw ex
        Finally
            '-- reset the load mode
            efd.LoadMode = origLoadMode
            If (Not zFile Is Nothing) Then
                zFile.Close()
            End If
        End Try
    End Function  '-- LoadZipFile(...)

    ''' <summary>
    ''' Attaches one extracted archive entry to the file sections, matching on the bare file name.
    ''' Every section with a matching row and a content column gets a marker in that column holding
    ''' the temp file path. If no section matched, a new row goes into Files when it is in the list,
    ''' otherwise into the first section.
    ''' </summary>
    Private Sub ProcessNonDataFile(ByVal fileTables As List(Of EddTable), ByVal zip As ZipEntry, ByVal tempFile As String)

        ' Folders are dropped: "docs/photo.jpg" becomes "photo.jpg", which is the value compared
        ' with and stored in the name column.
        Dim fn As String = Path.GetFileName(zip.Name)
        Dim fileTable As EddTable = Nothing
        Dim fileTableRows() As DataRow = Nothing
        Dim fileNameColName, fileContColName, fileDateColName As String
        Dim fTableCol As String
        ' UnicodeEncoding is UTF-16 little-endian, two bytes per character; the marker text is
        ' stored in that form.
        Dim twoByteEncoding As New System.Text.UnicodeEncoding

        '-- find the mapped file table
        For Each fTable As EddTable In fileTables
            fTableCol = fTable.FileNameColumn
            If fTableCol <> String.Empty Then
                fileNameColName = fTable.FileNameColumn
            Else
                fileNameColName = FindColumnName(ColumnType.Name, fTable)
            End If
            If fileNameColName = String.Empty Then
                '-- no file name column
                Continue For
            End If
            '-- check if there is a space or a bracket in the col name, if yes 
            '-- surround with brackets before attempting select
            If fileNameColName.Contains(" ") OrElse fileNameColName.Contains("(") OrElse fileNameColName.Contains(")") Then
                fileNameColName = "[" & fileNameColName & "]"
            End If
            ' Single quotes in the file name are doubled so the DataTable.Select string literal
            ' stays well formed.
            fileTableRows = fTable.Select(String.Format("{0}='{1}'", fileNameColName, fn.Replace("'", "''")))
            If Not (fileTableRows Is Nothing) AndAlso (fileTableRows.Length > 0) Then
                fTableCol = fTable.FileContentColumn
                If fTableCol <> String.Empty Then
                    fileContColName = fTable.FileContentColumn
                Else
                    fileContColName = FindColumnName(ColumnType.Content, fTable)
                End If
                '-- skip tables without a content col
                If fileContColName <> String.Empty Then
                    ' The loop goes on after a match, so every matching table gets the marker and
                    ' fileTable ends as the last of them.
                    fileTable = fTable
                    '-- found a file table, it may have to process multiple files.
                    '-- load only the file id, the client handler will take care
                    '-- of the saving the files to the file system.
                    For Each r As DataRow In fileTableRows
                        ' The marker is the text "edp.file::" followed by the temp path, encoded
                        ' as UTF-16 and then Base64. Every matching row in the table gets the same
                        ' value.
                        r(fileContColName) = Convert.ToBase64String(twoByteEncoding.GetBytes("edp.file::" & tempFile))
                    Next
                End If
            End If

        Next

        If fileTable Is Nothing Then
            ' The list cannot be empty here, because LoadZipFile calls this method only when it
            ' found at least one file section.
            If fileTables.Contains(Me.Files) Then
                fileTable = fileTables.Item(fileTables.IndexOf(Me.Files))
            Else
                fileTable = fileTables.Item(0)
            End If
            fTableCol = fileTable.FileNameColumn
            If fTableCol <> String.Empty Then
                fileNameColName = fileTable.FileNameColumn
            Else
                fileNameColName = FindColumnName(ColumnType.Name, fileTable)
            End If
            fTableCol = fileTable.FileDateColumn
            If fTableCol <> String.Empty Then
                fileDateColName = fileTable.FileDateColumn
            Else
                fileDateColName = FindColumnName(ColumnType.Date, fileTable)
            End If
            fTableCol = fileTable.FileContentColumn
            If fTableCol <> String.Empty Then
                fileContColName = fileTable.FileContentColumn
            Else
                fileContColName = FindColumnName(ColumnType.Content, fileTable)
            End If
            ' Without a name or content column, the file is not recorded anywhere.
            If fileNameColName = String.Empty OrElse fileContColName = String.Empty Then
                Return
            End If
            '-- else, add file info to the mapped file table
            Dim newFileRow As DataRow = fileTable.NewRow
            newFileRow(fileNameColName) = fn
            Dim fTypeCol As String
            fTypeCol = fileTable.FileTypeColumn
            If fTypeCol = String.Empty Then
                fTypeCol = FindColumnName(ColumnType.Type, fileTable)
            End If
            If fTypeCol <> String.Empty Then
                ' The type column gets the extension with its dot, for example ".pdf".
                newFileRow(fTypeCol) = Path.GetExtension(fn)
            End If
            If fileDateColName <> String.Empty Then
                Try
                    ' DateOnly columns get the entry's date at midnight. The casts or the dt_file
                    ' lookup can throw, and the Catch then stores the full timestamp instead.
                    If CType(fileTable.Columns.Item(fileDateColName), EddColumn).DateTimeType = EddColumn.DateTimeTypes.DateOnly Then
                        newFileRow(fileDateColName) = zip.DateTime.Date

                    ElseIf CType(fileTable.DataSet, EddFormatDefinition).package.Tables("dt_file").Columns("file_date").ExtendedProperties.Contains("SMALLDATETIME") Then
                        '-- the data model doesn't store seconds in its date fields, set the seconds to zero
                        newFileRow(fileDateColName) = New Date(zip.DateTime.Year, zip.DateTime.Month, zip.DateTime.Day, zip.DateTime.Hour, zip.DateTime.Minute, 0)
                    Else
                        ' Otherwise the archive entry's timestamp is stored as it is, seconds
                        ' included.
                        newFileRow(fileDateColName) = zip.DateTime
                    End If
                Catch ex As Exception
                    _Log.Debug(ex.Message, ex)
                    newFileRow(fileDateColName) = zip.DateTime
                End Try
            End If
            newFileRow(fileContColName) = Convert.ToBase64String(twoByteEncoding.GetBytes("edp.file::" & tempFile))
            ' The new row goes through the section's normal Rows.Add, between the InitializeLoad
            ' and FinalizeLoad calls made by LoadZipFile.
            fileTable.Rows.Add(newFileRow)
        End If
    End Sub  '-- ProcessNonDataFile(...)

    ''' <summary>
    ''' Looks for an exact column name first, then the first EddColumn whose name matches a
    ''' case-insensitive pattern. Content is searched from the last column backwards and the others
    ''' from the first. For example, with "content_type" before "file_content", Content returns
    ''' "file_content". An empty string means nothing was found, and callers treat that as no
    ''' column.
    ''' </summary>
    Private Function FindColumnName(ByVal type As ColumnType, ByVal table As DataTable) As String

        Select Case type
            Case ColumnType.Content
                If table.Columns.Contains("content") Then
                    Return "content"
                End If
                For i As Integer = table.Columns.Count - 1 To 0 Step -1
                    If TypeOf table.Columns.Item(i) Is EddColumn AndAlso _
                            System.Text.RegularExpressions.Regex.IsMatch(table.Columns(i).ColumnName, ".*(?i)content.*") Then
                        Return table.Columns(i).ColumnName
                    End If
                Next
            Case ColumnType.Name
                If table.Columns.Contains("file_name") Then
                    Return "file_name"
                End If
                For i As Integer = 0 To table.Columns.Count - 1
                    If TypeOf table.Columns.Item(i) Is EddColumn AndAlso _
                        System.Text.RegularExpressions.Regex.IsMatch(table.Columns(i).ColumnName, ".*(?i)(file(_|\s)?name).*") Then
                        Return table.Columns(i).ColumnName
                    End If
                Next
            Case ColumnType.Date
                If table.Columns.Contains("file_date") Then
                    Return "file_date"
                End If
                For i As Integer = 0 To table.Columns.Count - 1
                    If TypeOf table.Columns.Item(i) Is EddColumn AndAlso _
                        System.Text.RegularExpressions.Regex.IsMatch(table.Columns(i).ColumnName, ".*(?i)(file(_|\s)?date).*") Then
                        Return table.Columns(i).ColumnName
                    End If
                Next
            Case ColumnType.Type
                If table.Columns.Contains("file_type") Then
                    Return "file_type"
                End If
                For i As Integer = 0 To table.Columns.Count - 1
                    If TypeOf table.Columns.Item(i) Is EddColumn AndAlso _
                        System.Text.RegularExpressions.Regex.IsMatch(table.Columns(i).ColumnName, ".*(?i)(file(_|\s)?type).*") Then
                        Return table.Columns(i).ColumnName
                    End If
                Next
        End Select
        ' Also reached when the pattern search finds nothing for the requested type.
        Return String.Empty
    End Function '-- FindColumnName(...)

#End Region

#Region "Saving"
    ''' <summary>
    ''' Writes rows of the Files table and returns True for them; rows from any other table are left
    ''' alone and return False.
    ''' </summary>
    Public Overrides Function CustomRowSaving(ByVal eddRow As System.Data.DataRow, ByRef xDoc As System.Xml.XmlDocument, ByVal xNsp As System.Xml.XmlNamespaceManager) As Boolean
        '-- handle the one special case in the ALLAFEN definition, the mapped files
        If eddRow.Table.TableName = "Files" Then
            ' A null or empty Place_Type means an attachment of the whole WQX element, the case
            ' CustomColumnLoading gives for attachments found directly under WQX.
            If eddRow.IsNull("Place_Type") OrElse eddRow("Place_Type").ToString = String.Empty Then
                '-- save as wqxframework attached object
                Dim parNode As XmlNode = xDoc.SelectSingleNode("//WQX", xNsp)
                If parNode Is Nothing Then
                    ' Used only when the document has no WQX element yet.
                    parNode = CreateNodePath(xDoc, xNsp, "Document/Payload/WQX")
                End If
                Dim aboNode As XmlNode = xDoc.CreateElement("AttachedBinaryObject")
                parNode.AppendChild(aboNode)
                SaveBinaryObjectRow(eddRow, aboNode, xDoc, xNsp)
            Else
                Dim pCode As String = String.Empty
                If Not (eddRow.IsNull("Place_Code")) Then
                    pCode = eddRow("Place_Code").ToString
                End If
                Dim pType As String = eddRow("Place_Type").ToString
                Dim xPath As String = String.Empty

                ' Builds an XPath to the owner element. An empty code picks the first element of
                ' that kind with no identifier text; otherwise, with Location_ID and code L1, it
                ' picks the Locations element whose MonitoringLocationIdentity/Location_ID text is
                ' L1. XPathLiteral makes the code a literal.
                Select Case pType
                    Case "OrganizationIdentifier"
                        If pCode = String.Empty Then
                            xPath = "Document/Payload/WQX/Organization[not(OrganizationDescription/OrganizationIdentifier[text()])]"
                        Else
                            xPath = String.Format("Document/Payload/WQX/Organization[OrganizationDescription/OrganizationIdentifier[text()={0}]]", XPathLiteral(pCode))
                        End If
                    Case "Project_ID"
                        If pCode = String.Empty Then
                            xPath = "Document/Payload/WQX/Organization/Projects[not(Project_ID[text()])]"
                        Else
                            xPath = String.Format("Document/Payload/WQX/Organization/Projects[Project_ID[text()={0}]]", XPathLiteral(pCode))
                        End If
                    Case "Location_ID"
                        If pCode = String.Empty Then
                            xPath = "Document/Payload/WQX/Organization/Locations[not(MonitoringLocationIdentity/Location_ID[text()])]"
                        Else
                            xPath = String.Format("Document/Payload/WQX/Organization/Locations[MonitoringLocationIdentity/Location_ID[text()={0}]]", XPathLiteral(pCode))
                        End If
                    Case "Activity_ID"
                        If pCode = String.Empty Then
                            xPath = "Document/Payload/WQX/Organization/Activities[not(ActivityDescription/Activity_ID[text()])]"
                        Else
                            xPath = String.Format("Document/Payload/WQX/Organization/Activities[ActivityDescription/Activity_ID[text()={0}]]", XPathLiteral(pCode))
                        End If
                End Select

                Dim pNode As XmlNode = Nothing
                If xPath.Length > 0 Then
                    '-- look for the node on the xpath
                    pNode = xDoc.SelectSingleNode(xPath, xNsp)
                Else
                    ' An unknown Place_Type falls back to the plain Organization path, which has
                    ' no bracket, so the row attaches directly to the first Organization.
                    xPath = "Document/Payload/WQX/Organization"
                End If
                ' When no owner element matched, the row goes under the first Organization, which
                ' is created if missing, plus the element named in the XPath.
                If pNode Is Nothing Then
                    '-- not found, looking in the parent node
                    pNode = xDoc.SelectSingleNode("//WQX/Organization", xNsp)
                    '-- create if not found on parent
                    If pNode Is Nothing Then
                        pNode = CreateNodePath(xDoc, xNsp, "Document/Payload/WQX/Organization")
                    End If
                    '-- does xpath have brackets
                    If xPath.IndexOf("[", "Document/Payload/WQX/Organization".Length) >= 0 Then
                        '-- need to create the difference node, so if the xpath says use the
                        '-- org with a description node, create that before the remaining nodes
                        For Each nStr As String In xPath.Substring("Document/Payload/WQX/Organization".Length, xPath.IndexOf("[") - "Document/Payload/WQX/Organization".Length).Split("/"c)
                            ' The text between the Organization prefix and the first bracket is
                            ' split on "/". For the Projects path this is "/Projects", giving an
                            ' empty piece (skipped) and a new Projects element; for the
                            ' Organization path it is empty, so nothing is created. The identifier
                            ' child in the predicate is not created.
                            If nStr.Trim = String.Empty Then Continue For
                            Dim x As XmlNode = xDoc.CreateElement(nStr)
                            pNode.AppendChild(x)
                            pNode = x
                        Next
                    End If
                End If
                Dim aboNode As XmlNode = xDoc.CreateElement("AttachedBinaryObject")
                pNode.AppendChild(aboNode)
                SaveBinaryObjectRow(eddRow, aboNode, xDoc, xNsp)
            End If
            ' True is returned even when Place_Type matched no case, because the row was still
            ' written under Organization.
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Like CustomColumnLoading, acts only when it reaches the column ending in _1, and writes all
    ''' three numbered sets for that row in one call.
    ''' </summary>
    Public Overrides Sub CustomColumnSaving(ByVal column As EarthSoft.EDP.EddColumn, ByRef sectionNode As System.Xml.XmlNode, ByVal eddRow As System.Data.DataRow, ByRef xDoc As System.Xml.XmlDocument, ByVal xNsp As System.Xml.XmlNamespaceManager)

        '-- for fcd's verify that there is at least one frequency class descriptor value
        If column.ColumnName = "Frequency_Class_Descriptor_1" AndAlso column.Table.TableName = "Results" Then
            'has frequency descriptors
            Dim hasFreqDesc As Boolean = False
            ' Checks sets 1 to 3 and stops at the first one that has a value.
            For ndx As Integer = 1 To 3
                If Me.HasFrequencyValue(eddRow, ndx) Then
                    hasFreqDesc = True
                    Exit For
                End If
            Next
            ' When no set has a value, nothing is written for this row's frequency classes.
            If Not hasFreqDesc Then Return
            SaveFrequencyClassDescriptor(sectionNode, eddRow, xDoc, xNsp)

        ElseIf column.ColumnName = "Functional_Feeding_Group_1" AndAlso column.Table.TableName = "Results" Then
            ' No presence check is made here; the feeding group and habit values go straight to
            ' their save helpers.
            SaveFunctionalFeedingGroup(sectionNode, eddRow, xDoc, xNsp)

        ElseIf column.ColumnName = "Habit_Name_1" AndAlso column.Table.TableName = "Results" Then
            SaveHabitName(sectionNode, eddRow, xDoc, xNsp)
        End If
    End Sub


#End Region

End Class

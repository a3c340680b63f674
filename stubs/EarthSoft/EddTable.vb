' Stand-in for the host's tables, columns and relations of a format definition.
Imports System.Xml.Schema

Namespace EarthSoft.EDP

    Public Class EddTable
        Inherits DataTable

        ''' <summary>Raised by a loader after it filled the table.</summary>
        Public Event AfterDataLoad(ByVal table As EddTable)

        Public Property IsFileSection As Boolean
        Public Property Visible As Boolean = True
        Public Property Filename As String = String.Empty
        Public Property FileExtension As String = String.Empty
        Public Property FileSeparator As Char
        Public Property FileDelimiter As Char
        Public Property FileNameColumn As String = String.Empty
        Public Property FileContentColumn As String = String.Empty
        Public Property FileDateColumn As String = String.Empty
        Public Property FileTypeColumn As String = String.Empty
        ''' <summary>Where the table's rows sit in a WQX XML file, e.g. Document/Payload/WQX/Organization.</summary>
        Public Property XmlSectionPath As String = String.Empty

        Public Sub New()
        End Sub

        Public Sub New(ByVal name As String)
            MyBase.New(name)
        End Sub

        Protected Overrides Function CreateInstance() As DataTable
            Return New EddTable()
        End Function

        Friend Shared Function FromSchema(ByVal element As XmlSchemaElement, ByVal package As Package) As EddTable
            Dim table As New EddTable(element.Name)
            table.IsFileSection = EddFormatDefinition.Prop(element, "FileSection", "false") = "true"
            table.FileNameColumn = EddFormatDefinition.Prop(element, "FileNameColumn", String.Empty)
            table.FileContentColumn = EddFormatDefinition.Prop(element, "FileContentColumn", String.Empty)
            table.FileDateColumn = EddFormatDefinition.Prop(element, "FileDateColumn", String.Empty)
            table.FileTypeColumn = EddFormatDefinition.Prop(element, "FileTypeColumn", String.Empty)
            table.XmlSectionPath = EddFormatDefinition.Prop(element, "XmlSection", String.Empty)
            For Each columnElement In EddFormatDefinition.Particles(element)
                table.Columns.Add(EddColumn.FromSchema(columnElement, package))
            Next
            table.Columns.Add(New EddColumn("line"))
            Return table
        End Function

        Friend Sub OnAfterDataLoad()
            RaiseEvent AfterDataLoad(Me)
        End Sub

        ''' <summary>Re-runs the table's checks: the duplicate keys, then row by row the lookups of
        ''' every cell, the handler's checks of every cell and the row's RowChanged, as after an edit.</summary>
        Public Sub Refresh()
            CheckKeys()
            For Each row As DataRow In Rows.Cast(Of DataRow)().ToList()
                If row.RowState = DataRowState.Deleted OrElse row.RowState = DataRowState.Detached Then Continue For
                For Each column As DataColumn In Columns
                    CheckLookup(row, column)
                Next
                For Each column As DataColumn In Columns
                    CheckCell(row, column)
                Next
                OnRowChanged(New DataRowChangeEventArgs(row, DataRowAction.Change))
            Next
        End Sub

        ''' <summary>Marks each row whose key an earlier data row already has with the duplicate-key
        ''' code and clears it from the others, by the rows' current key values; comment rows are
        ''' skipped.</summary>
        Friend Sub CheckKeys()
            If PrimaryKey.Length = 0 Then Return
            Dim efd = TryCast(DataSet, EddFormatDefinition)
            Dim seen As New HashSet(Of String)
            For Each row As DataRow In Rows
                If row.RowState = DataRowState.Deleted OrElse (efd IsNot Nothing AndAlso efd.IsComment(row)) Then Continue For
                Dim key = String.Join(ChrW(1), PrimaryKey.Select(Function(c) row(c).ToString()))
                EddError.Mark(row, Nothing, EddErrors.DuplicateKey, Not seen.Add(key))
            Next
        End Sub

        ''' <summary>Checks one cell: raises the table's ColumnChanged for it.</summary>
        Public Sub CheckCell(ByVal row As DataRow, ByVal column As DataColumn)
            OnColumnChanged(New DataColumnChangeEventArgs(row, column, row(column)))
        End Sub

        ''' <summary>
        ''' Every change of a cell, an edit or a check: a value missing from the column's lookup is
        ''' marked NotInLookup first, then the handler's checks for the cell run.
        ''' </summary>
        Protected Overrides Sub OnColumnChanged(ByVal e As DataColumnChangeEventArgs)
            CheckLookup(e.Row, e.Column)
            MyBase.OnColumnChanged(e)
        End Sub

        ''' <summary>Marks NotInLookup on a cell whose value is missing from its column's lookup,
        ''' and clears it from the others.</summary>
        Private Sub CheckLookup(ByVal row As DataRow, ByVal column As DataColumn)
            Dim eddColumn = TryCast(column, EddColumn)
            If eddColumn IsNot Nothing AndAlso eddColumn.Lookup IsNot Nothing Then
                Dim missing = Not row.IsNull(column) AndAlso eddColumn.Lookup.Find(row(column)) < 0
                EddError.Mark(row, column, EddErrors.NotInLookup, missing)
            End If
        End Sub

        Public Sub InitializeLoad()
            BeginLoadData()
        End Sub

        Public Sub FinalizeLoad()
            EndLoadData()
        End Sub
    End Class

    Public Class EddColumn
        Inherits DataColumn

        Public Enum DateTimeTypes
            None
            DateOnly
            DateTime
        End Enum

        Public Property Format As String = String.Empty
        ''' <summary>The column's lookup: a view on a package table, sorted on its code.</summary>
        Public Property Lookup As DataView
        Public Property DefinedType As Type = GetType(String)
        Public Property DateTimeType As DateTimeTypes = DateTimeTypes.None
        Public Property XmlXPath As String = String.Empty

        Public Sub New(ByVal name As String)
            MyBase.New(name, GetType(String))
        End Sub

        Friend Shared Function FromSchema(ByVal element As XmlSchemaElement, ByVal package As Package) As EddColumn
            Dim column As New EddColumn(element.Name)
            column.Format = EddFormatDefinition.Prop(element, "Format", String.Empty)
            column.XmlXPath = EddFormatDefinition.Prop(element, "XmlXPath", String.Empty)
            Select Case element.SchemaTypeName.Name
                Case "date"
                    column.DefinedType = GetType(Date)
                    column.DateTimeType = DateTimeTypes.DateOnly
                Case "dateTime"
                    column.DefinedType = GetType(Date)
                    column.DateTimeType = DateTimeTypes.DateTime
                Case "base64Binary"
                    column.DefinedType = GetType(Byte())
                Case "decimal"
                    column.DefinedType = GetType(Decimal)
            End Select
            Dim lookup = EddFormatDefinition.Prop(element, "Lookup", String.Empty)
            If lookup.Length > 0 AndAlso package IsNot Nothing AndAlso package.Tables.Contains(lookup) Then
                column.Lookup = New DataView(package.Tables(lookup), String.Empty, EddFormatDefinition.Prop(element, "LookupColumn", String.Empty), DataViewRowState.CurrentRows)
            End If
            Return column
        End Function
    End Class

    Public Class EddRelation
        Inherits DataRelation

        ''' <summary>A relation without constraints: a child row may name a parent that is missing.</summary>
        Public Sub New(ByVal name As String, ByVal parentColumns As DataColumn(), ByVal childColumns As DataColumn())
            MyBase.New(name, parentColumns, childColumns, False)
        End Sub

        Public Function GetParentRow(ByVal row As DataRow) As DataRow
            Return row.GetParentRow(Me)
        End Function

        Public Function GetChildRows(ByVal row As DataRow) As DataRow()
            Return row.GetChildRows(Me)
        End Function
    End Class

End Namespace

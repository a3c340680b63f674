' Stand-in for the host's data grid and the objects its events hand to a custom handler: cells,
' columns, rows and bands over the format definition's DataRows, the event argument (e.Cell) and
' the "edp" whose AfterCellUpdate checks a cell again. A column's value list (the drop-down's data
' source) is a DataView on the package table named by the column's msprop:ValueList.
Imports System.Xml.Schema

Namespace EarthSoft.EDP

    Public Class EddGrid
        Private ReadOnly _efd As EddFormatDefinition
        Private ReadOnly _bands As New Dictionary(Of String, GridBand)

        Public ReadOnly Property Edp As New GridEdp()

        Public Sub New(ByVal efd As EddFormatDefinition)
            _efd = efd
        End Sub

        Public Function Cell(ByVal row As DataRow, ByVal column As String) As GridCell
            Return New GridRow(Band(row.Table.TableName), row).Cells(column)
        End Function

        ''' <summary>An edit: the value goes into the DataRow (its ColumnChanged checks the cell),
        ''' then the handler's Grid_AfterCellUpdate.</summary>
        Public Sub Update(ByVal cell As GridCell, ByVal value As Object)
            cell.Value = value
            _efd.CustomHandler.Grid_AfterCellUpdate(Me, New CellEventArgs(cell), Edp)
        End Sub

        ''' <summary>Before the cell's drop-down list opens.</summary>
        Public Sub DropDown(ByVal cell As GridCell)
            _efd.CustomHandler.Grid_BeforeCellListDropDown(Me, New CellEventArgs(cell), Edp)
        End Sub

        ''' <summary>The cell's button was pressed.</summary>
        Public Sub ClickButton(ByVal cell As GridCell)
            _efd.CustomHandler.Grid_ClickCellButton(Me, New CellEventArgs(cell), Edp)
        End Sub

        Private Function Band(ByVal table As String) As GridBand
            If Not _bands.ContainsKey(table) Then _bands(table) = New GridBand(table, ValueLists(table))
            Return _bands(table)
        End Function

        ''' <summary>Column name to value list, for the table's columns with msprop:ValueList.</summary>
        Private Function ValueLists(ByVal table As String) As Dictionary(Of String, GridValueList)
            Dim lists As New Dictionary(Of String, GridValueList)
            Dim root = _efd.Schema.Items.OfType(Of XmlSchemaElement)().First()
            Dim tableElement = EddFormatDefinition.Particles(root).First(Function(t) t.Name = table)
            For Each columnElement In EddFormatDefinition.Particles(tableElement)
                Dim source = EddFormatDefinition.Prop(columnElement, "ValueList", String.Empty)
                If source.Length > 0 AndAlso _efd.package.Tables.Contains(source) Then
                    lists(columnElement.Name) = New GridValueList With {.Datasource = New DataView(_efd.package.Tables(source))}
                End If
            Next
            Return lists
        End Function
    End Class

    ''' <summary>What the handler's "edp" offers: AfterCellUpdate checks the cell again.</summary>
    Public Class GridEdp
        Public Sub AfterCellUpdate(ByVal sender As Object, ByVal cell As GridCell)
            CType(cell.DataRow.Table, EddTable).CheckCell(cell.DataRow, cell.Column.Tag)
        End Sub
    End Class

    Public Class CellEventArgs
        Public ReadOnly Property Cell As GridCell

        Public Sub New(ByVal cell As GridCell)
            Me.Cell = cell
        End Sub
    End Class

    Public Class GridBand
        Public ReadOnly Property Key As String
        Friend ReadOnly ValueLists As Dictionary(Of String, GridValueList)

        Friend Sub New(ByVal key As String, ByVal valueLists As Dictionary(Of String, GridValueList))
            Me.Key = key
            Me.ValueLists = valueLists
        End Sub
    End Class

    Public Class GridValueList
        Public Property Datasource As DataView
    End Class

    Public Class GridColumn
        Public ReadOnly Property Key As String
        ''' <summary>The EddColumn.</summary>
        Public ReadOnly Property Tag As EddColumn
        Public ReadOnly Property ValueList As GridValueList

        Friend Sub New(ByVal column As EddColumn, ByVal band As GridBand)
            Key = column.ColumnName
            Tag = column
            If band.ValueLists.ContainsKey(Key) Then ValueList = band.ValueLists(Key)
        End Sub
    End Class

    Public Class GridRow
        Public ReadOnly Property Band As GridBand
        Public ReadOnly Property Cells As GridCells
        Friend ReadOnly DataRow As DataRow

        Friend Sub New(ByVal band As GridBand, ByVal row As DataRow)
            Me.Band = band
            DataRow = row
            Cells = New GridCells(Me)
        End Sub

        ''' <summary>The row as the grid's data source shows it.</summary>
        Public ReadOnly Property ListObject As DataRowView
            Get
                Return New DataView(DataRow.Table).Cast(Of DataRowView)().First(Function(v) v.Row Is DataRow)
            End Get
        End Property
    End Class

    Public Class GridCells
        Private ReadOnly _row As GridRow

        Friend Sub New(ByVal row As GridRow)
            _row = row
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As GridCell
            Get
                Return New GridCell(_row, New GridColumn(CType(_row.DataRow.Table.Columns(name), EddColumn), _row.Band))
            End Get
        End Property
    End Class

    Public Class GridCell
        Public ReadOnly Property Row As GridRow
        Public ReadOnly Property Column As GridColumn

        Friend Sub New(ByVal row As GridRow, ByVal column As GridColumn)
            Me.Row = row
            Me.Column = column
        End Sub

        Public ReadOnly Property Band As GridBand
            Get
                Return Row.Band
            End Get
        End Property

        Friend ReadOnly Property DataRow As DataRow
            Get
                Return Row.DataRow
            End Get
        End Property

        ''' <summary>Reads and writes the DataRow, so a write raises the table's ColumnChanged.</summary>
        Public Property Value As Object
            Get
                Return DataRow(Column.Key)
            End Get
            Set(ByVal value As Object)
                DataRow(Column.Key) = If(value, DBNull.Value)
            End Set
        End Property
    End Class

End Namespace

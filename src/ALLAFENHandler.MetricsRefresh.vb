' When a cell in a row changes, the matching cells of that same row are passed to
' edp.AfterCellUpdate; changes to columns not listed here do nothing.
Imports EarthSoft

Partial Public Class ALLAFENHandler
    Inherits EarthSoft.EDP.EddCustomHandler

    Private Sub Metrics_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key
            Case "Index_ID"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Index_ID"))
            ' Value and unit are cross-paired, so editing either one sends the other cell through
            ' AfterCellUpdate.
            Case "Metric_Value"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Metric_Value_Unit"))
            Case "Metric_Value_Unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Metric_Value"))
            ' An edit to any of the three resource columns sends all three through
            ' AfterCellUpdate, including the edited one.
            Case "Resource_Title_Name", "File_Name_or_Resource_ID", "Resource_Date"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Resource_Title_Name"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("File_Name_or_Resource_ID"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Resource_Date"))
        End Select

    End Sub

End Class

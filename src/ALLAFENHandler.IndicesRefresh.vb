' When a row's resource title, file name or ID, or date cell changes, all three cells in that row
' are passed back through AfterCellUpdate.
Imports EarthSoft.EDP
Imports EarthSoft.Common
Imports EarthSoft.Common.IO
Imports EarthSoft.Common.Collections
Imports System.Data.SqlClient

Partial Public Class ALLAFENHandler
    Inherits EarthSoft.EDP.EddCustomHandler

#Region "Project Indices"

    ''' <summary>
    ''' The parameters are typed Object, so these member calls are late-bound and resolved at run
    ''' time.
    ''' </summary>
    Private Sub Indices_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Dim colKey As Object = e.Cell.Column.Key
        If colKey = "Resource_Title_Name" OrElse colKey = "File_Name_or_Resource_ID" OrElse _
            colKey = "Resource_Date" Then
            ' The edited cell is re-sent too, always in title, file, date order.
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Resource_Title_Name"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("File_Name_or_Resource_ID"))
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Resource_Date"))
        End If
    End Sub

#End Region

End Class

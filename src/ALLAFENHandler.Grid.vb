' Reacts to edits in the data grid. Before the county list drops down, its choices are narrowed to
' the row's state code. After any cell changes, the work goes to a refresh routine picked by the
' name of the table behind the edited row. Those routines call edp.AfterCellUpdate on related
' cells, so that linked key columns are checked again together. Any exception raised while picking
' or running a routine is caught and ignored.
#Region "EDP v1.4 - QUABEVIK WQX Handler"
Imports System.Data
Imports EarthSoft.EDP
Imports EarthSoft.Common
Imports EarthSoft.Common.ZipFile

Partial Public Class ALLAFENHandler
    Inherits EarthSoft.EDP.EddCustomHandler

#Region "Suppressed EDD Events"

    Public Overrides Sub Grid_BeforeCellListDropDown(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        If e.cell.column.key = "County_Code" Then
            ' When the row has no state code, the filter is cleared and every county is offered.
            If e.cell.row.cells.item("State_Code").value Is DBNull.Value Then
                e.cell.Column.ValueList.Datasource.Rowfilter = String.Empty
            Else
                ' For example, a State_Code of TX gives the filter state_code='TX'. The value goes
                ' into the filter text as it stands.
                e.cell.Column.ValueList.Datasource.Rowfilter = String.Format("state_code='{0}'", e.cell.row.cells.item("State_Code").value)
            End If
        End If
    End Sub


    Public Overrides Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        '*********************************************************************************
        '
        '   This is where the foreign key columns get refreshed in the table (to maintain
        '       data integrity amongst related tables
        '   It should be the last thing called in your AfterCellUpdate() routine.
        '
        '*********************************************************************************

        Try
            ' The table name comes from the DataView under the row's DataRowView. Names not listed
            ' here match no case, so nothing is refreshed.
            Select Case CType(e.cell.row.listObject, DataRowView).DataView.Table.TableName
                Case Is = "Indices"
                    Indices_Refresh(sender, e, edp)
                Case Is = "Locations"
                    MonitoringLocation_Refresh(sender, e, edp)
                Case Is = "Activities"
                    Activity_Refresh(sender, e, edp)
                Case Is = "ActivitySites"
                    ActivitySites_Refresh(sender, e, edp)
                Case Is = "Metrics"
                    Metrics_Refresh(sender, e, edp)
                ' This case compares against Result.TableName, read when the code runs, and not
                ' against a fixed string.
                Case Is = Result.TableName
                    Result_Refresh(sender, e, edp)
                Case Is = "Files"
                    Files_Refresh(sender, e, edp)
            End Select
        Catch ex As Exception
            ' Do nothing
        End Try

    End Sub

#End Region


#Region "PROJECT Related Foreign Keys"

    Private Sub PrjMonitorLocationWeight_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        '*********************************
        '   If child FKs need to be monitored for their parent
        '       (as it is a required field in the child table)
        '       then do this:

        Select Case e.Cell.Column.Key
            Case Is = "LocationWeightingFactorMeasureUnitCode"
                ' The measure value and its unit are checked as a pair, so an edit to either one
                ' runs the update on the other.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("LocationWeightingFactorMeasureValue"))

            Case Is = "LocationWeightingFactorMeasureValue"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("LocationWeightingFactorMeasureUnitCode"))


                '******** Files Parent FKs **********

            Case Is = "Resource_Title_Name", "File_Name_or_Resource_ID", "Resource_Date"
                ' An edit to any of these three cells runs the update on all three, including the
                ' cell just edited.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Resource_Title_Name"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("File_Name_or_Resource_ID"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Resource_Date"))
        End Select

    End Sub

#End Region


End Class
#End Region

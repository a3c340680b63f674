' When a cell in a location row changes, the code re-runs the given edp object's AfterCellUpdate
' on related cells of that same row, so their handling reflects the new value. The column key of
' the edited cell picks which cells are refreshed. Columns with no case cause no calls.
Imports EarthSoft.Common
Imports EarthSoft.Common.Windows.Forms
Imports EarthSoft.EDP
Imports EarthSoft.Common.Collections
Imports EarthSoft.EDP.Windows.Forms

Imports LocationCriteria = EarthSoft.EDP.Windows.Forms.LocationSelectorForm.Criteria


Partial Public Class ALLAFENHandler
    Inherits EddCustomHandler

    ''' <summary>
    ''' All three parameters are Object, so every member access is late-bound. e must expose
    ''' Cell.Column.Key and Cell.Row.Cells, and edp must expose AfterCellUpdate(sender, cell). If a
    ''' member or column name is absent, the call fails at run time rather than at compile time. The
    ''' original sender is passed through unchanged.
    ''' </summary>
    Private Sub MonitoringLocation_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key
            Case "Park_Code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Location_ID"))
            ' Paired columns point at each other. Editing either Alternate_Location_ID or its
            ' context refreshes the other one.
            Case "Alternate_Location_ID_Context"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Alternate_Location_ID"))
            Case "Alternate_Location_ID"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Alternate_Location_ID_Context"))
            Case "Aquifer_Name", "Formation_Type"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Well_Type"))

            ' Either coordinate refreshes both accuracy cells. For example, editing Latitude makes
            ' two calls: first on Lat_Lon_Accuracy, then on Lat_Lon_Accuracy_Unit.
            Case "Latitude"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Lat_Lon_Accuracy"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Lat_Lon_Accuracy_Unit"))
            Case "Longitude"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Lat_Lon_Accuracy"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Lat_Lon_Accuracy_Unit"))

            Case "Lat_Lon_Accuracy_Unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Lat_Lon_Accuracy"))

            Case "Lat_Lon_Accuracy"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Lat_Lon_Accuracy_Unit"))

            Case "Elevation_Accuracy_Unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Elevation_Accuracy"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Elevation_Accuracy_Unit"))
            Case "Elevation_Accuracy"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Elevation_Accuracy_Unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Elevation_Accuracy"))

            Case "Lat_Lon_Method"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Source_Map_Scale_Numeric"))

            ' A changed Elevation value refreshes five dependent cells, one after another in the
            ' order listed.
            Case "Elevation"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Elevation_Unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Elevation_Method"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Elevation_Datum"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Elevation_Accuracy"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Elevation_Accuracy_Unit"))

            Case "Well_Hole_Depth_Unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Well_Hole_Depth"))

            Case "Well_Hole_Depth"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Well_Hole_Depth_Unit"))

            Case "Contributing_Area_Unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Contributing_Area"))
            Case "Contributing_Area"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Contributing_Area_Unit"))

            Case "Drainage_Area_Unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Drainage_Area"))
            Case "Drainage_Area"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Drainage_Area_Unit"))

            ' Only County_Code is refreshed when State_Code changes.
            Case "State_Code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("County_Code"))
        End Select
    End Sub

End Class

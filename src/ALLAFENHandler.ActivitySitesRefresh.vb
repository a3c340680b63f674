' Keeps related columns of an activity-site row in step: when one cell changes, linked cells of
' the same row, sometimes including the changed column itself, are passed to edp.AfterCellUpdate
' with the original sender. Links form a latitude/longitude group and an elevation group.
Imports EarthSoft.EDP
Imports ICSharpCode.SharpZipLib.Zip
Imports Microsoft.Win32

Partial Public Class ALLAFENHandler
    Inherits EddCustomHandler


    ''' <summary>
    ''' Parameters are typed Object, so e.Cell, the cell lookups and edp.AfterCellUpdate bind at run
    ''' time; an argument lacking those members fails only when reached.
    ''' </summary>
    Private Sub ActivitySites_Refresh(sender As Object, e As Object, edp As Object)
        ' Dispatch is on the changed column's key; a key not listed matches no case and nothing is
        ' passed on.
        Select Case e.Cell.Column.Key
            ' Latitude and Longitude each pass the other coordinate plus the shared method, datum,
            ' accuracy and accuracy unit, so editing either refreshes the whole position group.
            Case "Latitude"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Longitude"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lat_Lon_Method"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lat_Lon_Datum"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lat_Lon_Accuracy"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lat_Lon_Accuracy_Unit"))
            Case "Longitude"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Latitude"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lat_Lon_Method"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lat_Lon_Datum"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lat_Lon_Accuracy"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lat_Lon_Accuracy_Unit"))
            ' After the map scale, the method column is passed again itself.
            Case "Lat_Lon_Method"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Source_Map_Scale_Numeric"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lat_Lon_Method"))
            ' Only the datum cell itself is passed.
            Case "Lat_Lon_Datum"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lat_Lon_Datum"))
            ' Accuracy and its unit pass each other, then themselves, whichever was edited; the
            ' elevation accuracy pair below does the same.
            Case "Lat_Lon_Accuracy_Unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lat_Lon_Accuracy"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lat_Lon_Accuracy_Unit"))
            Case "Lat_Lon_Accuracy"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lat_Lon_Accuracy_Unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lat_Lon_Accuracy"))
            Case "Elevation_Accuracy_Unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Elevation_Accuracy"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Elevation_Accuracy_Unit"))
            Case "Elevation_Accuracy"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Elevation_Accuracy_Unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Elevation_Accuracy"))
            ' Elevation passes all five companions, but Elevation_Method and Elevation_Datum pass
            ' back only the unit, the value and each other, not the accuracy pair.
            Case "Elevation"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Elevation_Unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Elevation_Method"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Elevation_Datum"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Elevation_Accuracy"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Elevation_Accuracy_Unit"))
            Case "Elevation_Method"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Elevation_Unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Elevation"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Elevation_Datum"))
            Case "Elevation_Datum"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Elevation_Unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Elevation_Method"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Elevation"))
        End Select
    End Sub

End Class

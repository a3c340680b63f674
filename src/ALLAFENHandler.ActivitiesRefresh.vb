' When one cell of an activity row is edited, Activity_Refresh hands other cells of that same row
' to edp.AfterCellUpdate, so the update handling for those dependent cells runs again against the
' new value. The edited cell's column key picks a fixed list of sibling cells. A key with no Case
' does nothing. Many links run both ways, such as a measurement and its unit, so editing either
' side refreshes the other. The sender from the caller is passed through unchanged on every call.
Imports System.Net.NetworkInformation
Imports EarthSoft.EDP.EDPApplication
Imports EarthSoft.EDP.FileTable
Imports EarthSoft.EDP.EarthEditControls.EdtFile
Imports EarthSoft.EDP.EarthEditControls
Imports log4net
Imports ICSharpCode.SharpZipLib.Zip
Imports ICSharpCode.SharpZipLib.Core

Partial Public Class ALLAFENHandler
    Inherits EarthSoft.EDP.EddCustomHandler

    ''' <summary>
    ''' e and edp are typed Object, so Cell, Row, Cells, Column.Key and AfterCellUpdate are
    ''' late-bound and resolved only at run time; a misspelled member name is found only when that
    ''' case runs.
    ''' </summary>
    Private Sub Activity_Refresh(sender As Object, e As Object, edp As Object)

        ' Matching is on the edited column's key string with no Case Else, so a renamed grid
        ' column quietly stops triggering its refresh.
        Select Case e.Cell.Column.Key

            ' A start date edit refreshes the start time and the end date and time. It also
            ' refreshes the analysis and lab preparation start date and time; no other case here
            ' reaches those four cells.
            Case "Activity_Start_Date"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_End_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_End_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Start_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Analysis_Start_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_Preparation_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Lab_Sample_Preparation_Start_Time"))

            ' A start time edit adds its time zone to the refresh. The zone case below refreshes
            ' the start time back and also the end zone, so start and end zones are re-run
            ' together.
            Case "Activity_Start_Time"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_End_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_End_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Start_Time_Zone"))

            Case "Activity_Start_Time_Zone"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Start_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_End_Time_Zone"))

            ' The end date and end time cases mirror the start cases. Only the end time case
            ' reaches the end time zone, and neither touches the analysis or lab preparation
            ' cells.
            Case "Activity_End_Date"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Start_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_End_Time"))

            Case "Activity_End_Time"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Start_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Start_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_End_Date"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_End_Time_Zone"))

            Case "Activity_End_Time_Zone"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_End_Time"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Start_Time_Zone"))

            ' Depth, upper depth, lower depth and depth unit form one group: editing any of the
            ' four refreshes the other three.
            Case "Activity_Depth"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Depth_Unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Upper_Depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Lower_Depth"))

            ' A unit edit re-checks the depth and the upper and lower depths, which are checked
            ' against the unit.
            Case "Activity_Depth_Unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Upper_Depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Lower_Depth"))

            ' Size and unit refresh only each other. The same two-way pattern repeats for boat
            ' speed, collection duration, current speed, collection effort with gear type, reach
            ' length and reach width.
            Case "Container_Size"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Container_Size_Unit"))

            Case "Container_Size_Unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Container_Size"))

            ' An activity type edit refreshes the collection method, both depth bounds and
            ' Location_ID. It does not refresh Activity_Depth or Activity_Depth_Unit.
            Case "Activity_Type"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Collection_Method_ID"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Upper_Depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Lower_Depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Location_ID"))

            Case "Activity_Lower_Depth"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Depth_Unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Upper_Depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Depth"))

            ' An Activity_ID edit refreshes only Medium.
            Case "Activity_ID"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Medium"))

            ' Medium lists itself, so the edited cell's own update handling runs again before the
            ' assemblage name is refreshed.
            Case "Medium"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Medium"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Assemblage_Sampled_Name"))

            Case "Activity_Upper_Depth"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Lower_Depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Depth_Unit"))

            Case "Boat_Speed_Unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Boat_Speed"))

            Case "Boat_Speed"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Boat_Speed_Unit"))

            Case "Collection_Duration"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Collection_Duration_Unit"))

            Case "Collection_Duration_Unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Collection_Duration"))

            Case "Current_Speed"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Current_Speed_Unit"))

            Case "Current_Speed_Unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Current_Speed"))

            Case "Collection_Effort"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Collection_Effort_Gear_Type"))

            Case "Collection_Effort_Gear_Type"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Collection_Effort"))

            ' The four net measurement columns share one case, so editing any of them refreshes
            ' Net_Type and all four, including the cell just edited. For example, an edit to
            ' Net_Mesh_Size_Unit re-runs Net_Type, Net_Surface_Area, Net_Surface_Area_Unit,
            ' Net_Mesh_Size and Net_Mesh_Size_Unit, in that order.
            Case "Net_Surface_Area", "Net_Surface_Area_Unit", "Net_Mesh_Size", "Net_Mesh_Size_Unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Net_Type"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Net_Surface_Area"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Net_Surface_Area_Unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Net_Mesh_Size"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Net_Mesh_Size_Unit"))

            ' A net type edit refreshes the four net measurements plus Boat_Speed and
            ' Collection_Equipment_Name. Boat_Speed_Unit is not in this list.
            Case "Net_Type"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Net_Surface_Area"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Net_Surface_Area_Unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Net_Mesh_Size"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Net_Mesh_Size_Unit"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Boat_Speed"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Collection_Equipment_Name"))

            Case "Reach_Length"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Reach_Length_Unit"))

            Case "Reach_Length_Unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Reach_Length"))

            Case "Reach_Width"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Reach_Width_Unit"))

            Case "Reach_Width_Unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Reach_Width"))

            ' A collection method edit refreshes only the equipment name, which a Net_Type edit
            ' also refreshes.
            Case "Collection_Method_ID"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Collection_Equipment_Name"))

            ' A preparation method edit refreshes the container type and color, the transport
            ' storage description and both preservative cells. None of these five columns has a
            ' Case of its own, so editing them directly refreshes nothing else.
            Case "Preparation_Method_ID"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Container_Type"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Container_Color"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Transport_Storage_Description"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Chemical_Preservative"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Thermal_Preservative"))

        End Select
    End Sub

End Class

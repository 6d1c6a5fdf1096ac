' Picks, from the key of the column whose cell changed, which other cells in the same row are
' passed to the edp object's AfterCellUpdate. Both e and edp are typed as Object and bound late,
' and sender is forwarded unchanged. The habitat-index routine has an empty Select, so it makes no
' calls.
Imports EarthSoft.EDP

Partial Public Class QUAREVELHandler
    Inherits EarthSoft.EDP.EddCustomHandler


    Private Sub Stations_Refresh(ByVal sender As System.Object, ByVal e As System.Object, ByVal edp As System.Object)
        ' Keys not listed here match no Case, so no cell is passed on.
        Select Case e.Cell.Column.Key
            ' Source and ID are paired both ways, so editing either one passes the other.
            Case "Alternate_Station_Source"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Alternate_Station_ID"))


            Case "Alternate_Station_ID"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Alternate_Station_Source"))


            Case "Well_Aquifer_Name", "Well_Formation_Type"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Well_Type"))


            Case "Geopositioning_Method"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Map_Scale"))


            ' One Elevation edit makes three calls, in unit, method, datum order.
            Case "Elevation"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Elevation_Unit"))

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Elevation_Method"))

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Elevation_Datum"))


            ' Depth and its unit are paired both ways, like source and ID above.
            Case "Well_Hole_Depth_Unit"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Well_Hole_Depth"))

            Case "Well_Hole_Depth"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Well_Hole_Depth_Unit"))


            Case "State"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("County"))

        End Select
    End Sub


    Private Sub BiologicalHabitatIndex_Refresh(ByVal sender As System.Object, ByVal e As System.Object, ByVal edp As System.Object)
        Select Case e.Cell.Column.Key
        End Select
    End Sub

End Class

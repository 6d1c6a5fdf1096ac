' When a cell in an activity row changes, the handler re-runs an update callback on related cells
' in the same row, so that columns depending on the edited value are processed again. All member
' access goes through late-bound Object parameters.
Imports EarthSoft.EDP
Imports System.Windows.Forms
Imports log4net

Partial Public Class QUAREVELHandler
    Inherits EddCustomHandler


#Region " V4 Events "
    ''' <summary>
    ''' e must expose Cell.Column.Key and Cell.Row.Cells, and edp must expose
    ''' AfterCellUpdate(sender, cell). Because these are late-bound, a missing member or a
    ''' misspelled column key fails only at runtime. sender is passed on unchanged.
    ''' </summary>
    Private Sub Activity_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' Edits to columns not listed here trigger no refresh.
        Select Case e.Cell.Column.Key
            ' A value column and its unit column refresh each other, so a change to either one
            ' also re-runs the update on its partner.
            Case "Activity_Depth"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Depth_Units"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Upper_Depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Lower_Depth"))
            Case "Activity_Depth_Units"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Depth"))
            ' An edit to any of the three group columns refreshes all three, including the edited
            ' cell itself. For example, editing Activity_Group_Type re-runs Name, Type and then
            ' ID.
            Case "Activity_Group_ID", "Activity_Group_Type", "Activity_Group_Name"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Group_Name"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Group_Type"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Group_ID"))
            Case "Activity_ID"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Medium"))
            ' Activity_Type refreshes both depth bounds but not Activity_Depth. It also refreshes
            ' the station and the collection method.
            Case "Activity_Type"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Upper_Depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Lower_Depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Station_ID"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Sample_Collection_Method_ID"))
            Case "Activity_Lower_Depth_Units"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Lower_Depth"))
            Case "Activity_Lower_Depth"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Lower_Depth_Units"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Upper_Depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Depth"))
            Case "Medium"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Assemblage"))
            Case "Activity_Upper_Depth_Units"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Upper_Depth"))
            Case "Activity_Upper_Depth"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Lower_Depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Depth"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Upper_Depth_Units"))
            Case "Biological_Collection_Reach_Length"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Biological_Collection_Reach_Length_Unit"))
            Case "Biological_Collection_Reach_Length_Unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Biological_Collection_Reach_Length"))
            ' This in turn refreshes the comment and the equipment name that depend on the chosen
            ' method.
            Case "Sample_Collection_Method_ID"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Activity_Comment"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Sample_Collection_Equipment_Name"))
        End Select
    End Sub
#End Region
End Class

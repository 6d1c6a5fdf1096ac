' Refreshes the related cells of a result row after one of its cells changes, so fields that are
' checked against each other are checked again together. Result_Refresh reads the edited column's
' key from the event and calls AfterCellUpdate on the passed edp object for each related cell in
' the same row, passing the same sender.
Imports EarthSoft.EDP
Imports log4net

Partial Public Class QUAREVELHandler
    Inherits EddCustomHandler

#Region "Result"

    ''' <summary>
    ''' Both e and edp are typed Object, so e.Cell, edp.AfterCellUpdate and the IsBiologicalResult
    ''' call are resolved by late binding at run time, and a missing member fails only when that
    ''' line runs.
    ''' </summary>
    Private Sub Result_Refresh(sender As Object, e As Object, edp As Object)
        ' This check runs before and regardless of the edited column, so for a biological result
        ' an edit anywhere in the row checks Biological_Intent again.
        If IsBiologicalResult(e) Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Biological_Intent"))
        End If

        ' Column keys not listed here refresh nothing beyond the biological check above.
        Select Case e.Cell.Column.Key
            Case "Activity_ID"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Lower_Reporting_Limit_Value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Analytical_Method_ID"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Laboratory_Name"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Data_Logger_Line_ID"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Biological_Intent"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Biological_Tissue_Anatomy_Name"))
            ' Paired fields refresh each other both ways: editing Analysis_Start_Time checks its
            ' zone again, and editing the zone checks the time. The same holds for the two limit
            ' values and for the depth and its unit.
            Case "Analysis_Start_Time"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Analysis_Start_Time_Zone"))
            Case "Analysis_Start_Time_Zone"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Analysis_Start_Time"))
            Case "Biological_Intent"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Lower_Reporting_Limit_Value"))

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Characteristic_Name"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Biological_Tissue_Anatomy_Name"))
            Case "Biological_Tissue_Anatomy_Name"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Biological_Intent"))
            Case "Characteristic_ID"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Particle_Size_Basis"))

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Characteristic_Name"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Result_Value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Sample_Fraction"))
            Case "Characteristic_Name"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Result_Value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Characteristic_ID"))
            Case "Detection_Limit_Unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Lower_Reporting_Limit_Value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Method_Detection_Limit_Value"))
            Case "Lower_Reporting_Limit_Value"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Method_Detection_Limit_Value"))
            Case "Method_Detection_Limit_Value"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Lower_Reporting_Limit_Value"))
            Case "Result_Value"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Result_Value_Unit"))
            Case "Result_Depth_Height_Measure_Unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Result_Depth_Height_Measure"))
            Case "Result_Depth_Height_Measure"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Result_Depth_Height_Measure_Unit"))
            Case "Result_Detection_Condition"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Result_Value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells("Lower_Reporting_Limit_Value"))
        End Select
    End Sub

#End Region

End Class

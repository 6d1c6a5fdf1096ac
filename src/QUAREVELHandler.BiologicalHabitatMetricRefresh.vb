Imports EarthSoft.EDP
Imports EarthSoft.Common

Partial Public Class QUAREVELHandler
    Inherits EddCustomHandler

#Region "Biological Handler"
    ''' <summary>
    ''' Pairs the Metric_Value and Metric_Value_Unit columns: when either cell changes, the other
    ''' cell in the same row is handed to edp.AfterCellUpdate through late-bound calls.
    ''' </summary>
    Private Sub BiologicalHabitatMetric_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' Edits to any other column fall through and do nothing.
        Select Case e.Cell.Column.Key
            Case "Metric_Value"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Metric_Value_Unit"))
            Case "Metric_Value_Unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("Metric_Value"))
        End Select
    End Sub
#End Region

End Class

' The example host's window: a grid per EDD table with its cell errors, the host's grid events for
' the handler, and the Sign command.
Imports EarthSoft.EDP

Public Class HostWindow
    Inherits Form

    ''' <summary>
    ''' Kept so the grid event handlers can reach the handler attached to the format definition.
    ''' </summary>
    Private ReadOnly efd As EddFormatDefinition
    ''' <summary>
    ''' Shows the error text of the current cell, refreshed when the current cell changes and after
    ''' each edit.
    ''' </summary>
    Private ReadOnly status As New Label With {.Dock = DockStyle.Bottom, .Height = 40}

    Public Sub New(ByVal efd As EddFormatDefinition)
        Me.efd = efd
        Text = "EDD " & efd.Schema.Id
        Size = New Drawing.Size(1000, 600)
        Dim tabs As New TabControl With {.Dock = DockStyle.Fill}
        For Each table As DataTable In efd.Tables
            ' Columns are built by hand below, so automatic generation is off; with no new-row
            ' placeholder, every grid row is bound to a table row.
            Dim grid As New DataGridView With {.Dock = DockStyle.Fill, .AutoGenerateColumns = False, .AllowUserToAddRows = False}
            For Each column As DataColumn In table.Columns
                Dim gridColumn As DataGridViewColumn = New DataGridViewTextBoxColumn()
                ' Button columns raise CellContentClick when clicked, and Grid_CellContentClick
                ' passes that on to the handler's Grid_ClickCellButton, which fills the row's file
                ' fields.
                If column.ColumnName = "File_Name" OrElse column.ColumnName = "Result_File_Name" Then gridColumn = New DataGridViewButtonColumn()
                gridColumn.Name = column.ColumnName
                ' CellEvent reads DataPropertyName back as the column key, so it must stay equal
                ' to the table column name.
                gridColumn.DataPropertyName = column.ColumnName
                grid.Columns.Add(gridColumn)
            Next
            grid.DataSource = table
            AddHandler grid.CellValueChanged, AddressOf Grid_CellValueChanged
            AddHandler grid.CellContentClick, AddressOf Grid_CellContentClick
            AddHandler grid.CellFormatting, AddressOf Grid_CellFormatting
            ' grid is declared inside the loop, so each lambda keeps its own grid.
            AddHandler grid.CurrentCellChanged, Sub() status.Text = CellErrors(grid, grid.CurrentCell)
            Dim page As New TabPage(table.TableName)
            page.Controls.Add(grid)
            tabs.TabPages.Add(page)
        Next
        Dim sign As New Button With {.Text = "Sign...", .Dock = DockStyle.Bottom}
        AddHandler sign.Click, Sub()
                                   ' Using disposes the dialog once it closes, and ShowDialog(Me)
                                   ' keeps it modal over this window.
                                   Using dialog As New SignSubmit(efd)
                                       dialog.ShowDialog(Me)
                                   End Using
                               End Sub
        ' Controls added later dock first, so the Sign button takes the bottom edge, the status
        ' label sits above it, and the tabs fill the rest.
        Controls.Add(tabs)
        Controls.Add(status)
        Controls.Add(sign)
    End Sub

    ''' <summary>The host's recheck of a cell: its value is set once more, so its checks run again.</summary>
    Public Sub AfterCellUpdate(ByVal sender As Object, ByVal cell As GridCell)
        ' The handler calls this back with a dependent cell, for example the unit cell after a
        ' Metric_Value edit.
        cell.Value = cell.Value
    End Sub

    ''' <summary>An edit has set the value and run its checks; the handler rechecks the cells that depend on it.</summary>
    Private Sub Grid_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        Dim grid As DataGridView = DirectCast(sender, DataGridView)
        ' Header cells and unbound rows give Nothing, and their edits do not reach the handler.
        Dim args As GridCellEventArgs = CellEvent(grid, e.ColumnIndex, e.RowIndex)
        If args Is Nothing Then Return
        ' Me is passed as the edp argument, so the handler can call AfterCellUpdate on the cells
        ' that depend on this one.
        efd.CustomHandler.Grid_AfterCellUpdate(grid, args, Me)
        ' The whole grid is repainted so that CellFormatting recolours dependent cells too, not
        ' only the edited one.
        grid.Invalidate()
        status.Text = CellErrors(grid, grid.CurrentCell)
    End Sub

    Private Sub Grid_CellContentClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        Dim grid As DataGridView = DirectCast(sender, DataGridView)
        Dim args As GridCellEventArgs = CellEvent(grid, e.ColumnIndex, e.RowIndex)
        ' Clicks on the content of text cells also raise this event, and only button columns go on
        ' to the handler.
        If args Is Nothing OrElse Not TypeOf grid.Columns(e.ColumnIndex) Is DataGridViewButtonColumn Then Return
        efd.CustomHandler.Grid_ClickCellButton(grid, args, Me)
        grid.Invalidate()
    End Sub

    ''' <summary>Cells that hold errors are shown in red.</summary>
    Private Sub Grid_CellFormatting(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs)
        Dim grid As DataGridView = DirectCast(sender, DataGridView)
        ' RowIndex -1 is the header row; the grid indexer takes the column first, then the row.
        If e.RowIndex >= 0 AndAlso CellErrors(grid, grid(e.ColumnIndex, e.RowIndex)).Length > 0 Then e.CellStyle.BackColor = Drawing.Color.LightCoral
    End Sub

    Private Shared Function CellEvent(ByVal grid As DataGridView, ByVal columnIndex As Integer, ByVal rowIndex As Integer) As GridCellEventArgs
        If rowIndex < 0 OrElse columnIndex < 0 Then Return Nothing
        Dim row As DataRowView = TryCast(grid.Rows(rowIndex).DataBoundItem, DataRowView)
        If row Is Nothing Then Return Nothing
        ' Rows hold DataRowView items because the grid's data source is a DataTable.
        Return New GridCellEventArgs(row, grid.Columns(columnIndex).DataPropertyName)
    End Function

    Private Shared Function CellErrors(ByVal grid As DataGridView, ByVal cell As DataGridViewCell) As String
        If cell Is Nothing Then Return String.Empty
        Dim args As GridCellEventArgs = CellEvent(grid, cell.ColumnIndex, cell.RowIndex)
        If args Is Nothing Then Return String.Empty
        ' DataRow.GetColumnError returns an empty string when the column has no error, so the
        ' formatting check above tests Length.
        Return args.Cell.Row.ListObject.Row.GetColumnError(args.Cell.Column.Key)
    End Function
End Class

' Stand-in for the host grid's cell objects (EarthSoft.EDP, not to be had): what the host hands a
' handler's grid events, over a row of the EDD bound to the grid.
Namespace EarthSoft.EDP

    Public Class GridCellEventArgs
        Inherits EventArgs

        Public ReadOnly Property Cell As GridCell

        Public Sub New(ByVal row As DataRowView, ByVal key As String)
            Cell = New GridRow(row).Cells(key)
        End Sub
    End Class

    Public Class GridRow
        Public ReadOnly Property ListObject As DataRowView
        Public ReadOnly Property Cells As GridCells

        Public Sub New(ByVal row As DataRowView)
            ListObject = row
            Cells = New GridCells(Me)
        End Sub
    End Class

    Public Class GridCells
        Private ReadOnly row As GridRow

        Public Sub New(ByVal row As GridRow)
            Me.row = row
        End Sub

        Default Public ReadOnly Property Item(ByVal key As String) As GridCell
            Get
                Return New GridCell(row, key)
            End Get
        End Property
    End Class

    Public Class GridCell
        Public ReadOnly Property Row As GridRow
        Public ReadOnly Property Column As GridKey
        Public ReadOnly Property Band As GridKey

        Public Sub New(ByVal row As GridRow, ByVal key As String)
            Me.Row = row
            Column = New GridKey(key)
            Band = New GridKey(row.ListObject.DataView.Table.TableName)
        End Sub

        ''' <summary>The cell's value, read from and written to its data row.</summary>
        Public Property Value As Object
            Get
                Return Row.ListObject(Column.Key)
            End Get
            Set(ByVal value As Object)
                Row.ListObject(Column.Key) = value
            End Set
        End Property
    End Class

    ''' <summary>A grid column or band, known by its key.</summary>
    Public Class GridKey
        Public ReadOnly Property Key As String

        Public Sub New(ByVal key As String)
            Me.Key = key
        End Sub
    End Class

End Namespace

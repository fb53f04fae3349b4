' Stand-in for the host program's grid and its host object: not the host's code. The handler
' late-binds these members: e.Cell, Cell.Column.Key, Cell.Value, Cell.Row.Cells.Item(key),
' Cell.Row.ListObject and edp.AfterCellUpdate(sender, cell).

Namespace EarthSoft.EDP

    Public Class CellEventArgs
        Public ReadOnly Property Cell As GridCell

        Public Sub New(ByVal cell As GridCell)
            Me.Cell = cell
        End Sub
    End Class

    Public Class GridRow
        Public ReadOnly Property ListObject As DataRowView
        Public ReadOnly Property Cells As GridCells

        Public Sub New(ByVal view As DataRowView)
            ListObject = view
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

    Public Class GridColumn
        Public ReadOnly Property Key As String

        Public Sub New(ByVal key As String)
            Me.Key = key
        End Sub
    End Class

    ''' <summary>A cell of a bound row; its value is read and written through the DataRow.</summary>
    Public Class GridCell
        Public ReadOnly Property Row As GridRow
        Public ReadOnly Property Column As GridColumn

        Public Sub New(ByVal row As GridRow, ByVal key As String)
            Me.Row = row
            Column = New GridColumn(key)
        End Sub

        Public Property Value As Object
            Get
                Return Row.ListObject.Row(Column.Key)
            End Get
            Set(ByVal value As Object)
                Row.ListObject.Row(Column.Key) = value
            End Set
        End Property
    End Class

    Public Class GridHost
        ''' <summary>Re-validates the cell by setting its current value again.</summary>
        Public Sub AfterCellUpdate(ByVal sender As Object, ByVal cell As GridCell)
            cell.Value = cell.Value
        End Sub
    End Class

End Namespace

' Stand-in for the host program's grid, written from what src/ reaches late bound: the edited cell
' of a grid event (Cell.Column.Key, Cell.Row.Cells.Item(key), Cell.Row.ListObject) and the host
' object whose AfterCellUpdate sets a cell again, so that its checks run.
Namespace EarthSoft.EDP.Grid

    ''' <summary>
    ''' A grid row over a DataRowView, with a cell for each of its columns.
    ''' </summary>
    Public Class GridRow
        Public ReadOnly Property ListObject As DataRowView
        Public ReadOnly Property Cells As New Dictionary(Of String, GridCell)(StringComparer.OrdinalIgnoreCase)

        Public Sub New(ByVal listObject As DataRowView)
            Me.ListObject = listObject
            For Each column As DataColumn In listObject.Row.Table.Columns
                Cells.Add(column.ColumnName, New GridCell(Me, New GridColumn(column.ColumnName)))
            Next
        End Sub
    End Class

    Public Class GridColumn
        Public ReadOnly Property Key As String

        Public Sub New(ByVal key As String)
            Me.Key = key
        End Sub
    End Class

    Public Class GridCell
        Public ReadOnly Property Row As GridRow
        Public ReadOnly Property Column As GridColumn

        Public Sub New(ByVal row As GridRow, ByVal column As GridColumn)
            Me.Row = row
            Me.Column = column
        End Sub
    End Class

    ''' <summary>
    ''' The event of an edited cell that the host hands to Grid_AfterCellUpdate.
    ''' </summary>
    Public Class CellEventArgs
        Inherits EventArgs

        Public ReadOnly Property Cell As GridCell

        Public Sub New(ByVal cell As GridCell)
            Me.Cell = cell
        End Sub
    End Class

    ''' <summary>
    ''' The host object handed to Grid_AfterCellUpdate. It remembers the cells it refreshed.
    ''' </summary>
    Public Class GridHost
        Public ReadOnly Property Refreshed As New List(Of GridCell)

        Public Sub AfterCellUpdate(ByVal sender As Object, ByVal cell As GridCell)
            Dim row As DataRow = cell.Row.ListObject.Row
            row(cell.Column.Key) = row(cell.Column.Key)
            Refreshed.Add(cell)
        End Sub
    End Class

End Namespace

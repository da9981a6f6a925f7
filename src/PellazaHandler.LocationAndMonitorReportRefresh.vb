' When a cell changes in a location or monitor-report row, these handlers pass related cells in
' the same row back to the edp object's AfterCellUpdate, so that columns depending on each other
' are processed again together.
Imports EarthSoft.EDP
Imports System.Data.Odbc

Partial Public Class PellazaHandler
    Inherits EddCustomHandler

    Private Sub Location_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' Column keys are lowercased before matching, and columns not listed cause no further
        ' calls.
        Select Case e.Cell.Column.Key.ToLower
            Case "datum_value", "datum_unit", "step_or_linear", "datum_collection_method_code", "datum_desc"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_start_date"))
            Case "x_coord", "y_coord", "coord_type_code", "coord_identifier"
                ' Editing any one coordinate field refreshes all four, including the edited cell
                ' itself.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("x_coord"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("y_coord"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_type_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("coord_identifier"))

        End Select
    End Sub
    Private Sub MonitorReport_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToLower
            ' The CAS number and chemical name each refresh the other.
            Case "cas_rn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("chemical_name"))

            Case "chemical_name"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("cas_rn"))

        End Select
    End Sub
End Class

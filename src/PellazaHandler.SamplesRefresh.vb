' Pushes a cell edit on to dependent cells in the same row. When the sample type, sample code or
' facility code changes, it calls edp.AfterCellUpdate again on parent_sample_code, and for lab
' samples on sys_loc_code as well.
Imports EarthSoft.EDP
Imports EarthSoft.Common.EDD

Partial Public Class PellazaHandler
    Inherits EddCustomHandler

    Private Sub FieldSamples_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' The column key is lowercased, so the match ignores case, and edits to any other column
        ' do nothing.
        Select Case e.Cell.Column.Key.ToLower()
            Case "sample_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
            Case "sys_sample_code", "facility_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
        End Select
    End Sub

    Private Sub LabSamples_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToLower()
            Case "sample_type_code"
                ' For lab samples, sys_loc_code is refreshed before parent_sample_code.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("sys_loc_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
            Case "sys_sample_code", "facility_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("parent_sample_code"))
        End Select
    End Sub

End Class

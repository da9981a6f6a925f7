' Keeps dependent cells of a test results row in step with an edited cell. The changed cell's
' column key picks a fixed list of other columns in the same row, and each of those cells is
' passed to edp.AfterCellUpdate with the original sender, so that processing runs again for them.
Imports EarthSoft.EDP


Partial Public Class PellazaHandler
    Inherits EarthSoft.EDP.EddCustomHandler

    ''' <summary>
    ''' Because e and edp are typed Object, their members are resolved at run time, and a missing
    ''' member fails only when reached.
    ''' </summary>
    Private Sub TestResults_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' The key is lowercased, so its original case does not matter, but every Case label must
        ' stay lowercase to match.
        Select Case e.Cell.Column.Key.ToLower
            Case "analysis_location"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_name_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_level"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_sample_id"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_matrix_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("dilution_factor"))
            ' For example, editing cas_rn re-runs AfterCellUpdate for result_value, chemical_name
            ' and total_or_dissolved in that row, not for the edited cell itself.
            Case "cas_rn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("chemical_name"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("total_or_dissolved"))
            Case "chemical_name"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("cas_rn"))
            Case "detect_flag"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("method_detection_limit"))
            ' All five of these columns refresh the same two chemical identity cells.
            Case "facility_code", "lab_anl_method_name", "sys_sample_code", "test_type", "total_or_dissolved"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("cas_rn"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("chemical_name"))
            Case "lab_qualifiers"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("reportable_result"))
            Case "reporting_detection_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))
            Case "result_type_code"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
            Case "result_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
            Case "result_value"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_unit"))
            Case "quantitation_limit", "method_detection_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))
            ' Any other column refreshes nothing.
            Case Else
        End Select
    End Sub
End Class

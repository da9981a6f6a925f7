' When a cell changes in a test results QC row, this passes the related cells of the same row, one
' at a time, to edp's AfterCellUpdate. The changed column's key decides which cells are passed.
Imports EarthSoft.EDP
Imports EarthSoft.EDP.EDD.GUI
Imports EarthSoft.Common
Imports EarthSoft.Common.Validation
Imports EarthSoft.Common.SharedControls

Partial Public Class PellazaHandler

    Inherits EddCustomHandler




#Region "Form Handly Fun"
    ''' <summary>
    ''' The parameters are typed Object, so e.Cell and edp.AfterCellUpdate are bound late and
    ''' resolved only at run time.
    ''' </summary>
    Private Sub TestResultsQC_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' The key is lowercased so it matches the lowercase labels whatever its case; a column not
        ' listed here causes no calls.
        Select Case (e.Cell.Column.Key.ToLower())
            Case "analysis_location"
                ' The five dependent cells are passed in this order, each with the same sender.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_name_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("qc_level"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_sample_id"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("lab_matrix_code"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("dilution_factor"))

            Case "cas_rn"
                ' cas_rn and chemical_name point at each other: a change to either passes the
                ' other.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("chemical_name"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("total_or_dissolved"))

            Case "chemical_name"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("cas_rn"))

            Case "detect_flag"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("method_detection_limit"))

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

            ' result_value and result_unit form the same two-way pairing as cas_rn and
            ' chemical_name.
            Case "result_value"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_unit"))

            ' reporting_detection_limit above and these two limit columns all pass
            ' detection_limit_unit.
            Case "quantitation_limit", "method_detection_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))


        End Select
    End Sub

#End Region

End Class

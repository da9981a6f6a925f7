' When a result cell is edited, this handler passes the related cells of the same row to the edp's
' AfterCellUpdate, so each one's own update handling runs again after its neighbour changes.
Imports System.Windows.Forms
Imports EarthSoft.EDP
Imports EarthSoft.Common.Tools
Imports EarthSoft.Common.EDP
Imports EarthSoft.Common.EDD


Partial Public Class PellazaHandler
    Inherits EddCustomHandler

    ''' <summary>
    ''' All three parameters are typed Object, so e.Cell and edp.AfterCellUpdate are resolved by
    ''' late binding at run time.
    ''' </summary>
    Private Sub Result_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)

        ' The key is lowercased, so matching ignores case, and a column not listed here does
        ' nothing.
        Select Case e.Cell.Column.Key.ToLower

            Case "analytic_method", "facility_code", "fraction", "sys_sample_code", "test_type"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("cas_rn"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("chemical_name"))

            Case "cas_rn"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("chemical_name"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("fraction"))

            Case "chemical_name"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("cas_rn"))

            Case "detect_flag"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("method_detection_limit"))

            Case "result_unit"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))

            Case "result_value"

                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_unit"))

            Case "quantitation_limit", "reporting_detection_limit", "method_detection_limit"

                ' All three limit columns share one unit column, so editing any of them refreshes
                ' detection_limit_unit.
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))
        End Select

    End Sub

End Class

Imports EarthSoft.EDP
Imports EarthSoft.Common.Validations
Imports System        'Convert
Imports System.Data.OleDb
Imports System.IO    'file access functionaly, text stream reader object
Imports EarthSoft.Common.Enumerations
Imports EarthSoft.EDP.EddCustom
Imports EarthSoft.EDP.Structures
Imports System.Drawing
Imports System.Windows.Forms

Partial Public Class PellazaHandler
    Inherits EarthSoft.EDP.EddCustomHandler

#Region " HANDLER STUBS - DO NOT EDIT "

#Region " ON CREATE "

    Private Sub FieldResults_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Select Case e.Cell.Column.Key.ToLower

            Case "cas_rn"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("result_value"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("chemical_name"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("fraction"))

            Case "chemical_name"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("cas_rn"))

            Case "fraction", "facility_code", "sys_sample_code", "analytic_method"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("cas_rn"))
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("chemical_name"))

            Case "quantitation_limit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("detection_limit_unit"))

            Case "detection_limit_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("quantitation_limit"))

        End Select
    End Sub

#End Region   ''on create 

#End Region

End Class

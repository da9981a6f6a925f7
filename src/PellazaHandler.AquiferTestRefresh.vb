' When one cell of an aquifer test row changes, the handler passes the paired cell of the same row
' (the unit for a value, the value for a unit) to edp.AfterCellUpdate, so each reading and its
' unit are handled together.
Imports EarthSoft.EDP.Layout.InputForm
Imports EarthSoft.EDP.Layout
Imports EarthSoft.Common
Imports System.Data.SqlClient

Partial Public Class PellazaHandler
    Inherits EarthSoft.EDP.EddCustomHandler

#Region "Forms/UI"
#Region "Aquifer Test"
    ''' <summary>
    ''' The parameters are typed Object, so e.Cell and edp.AfterCellUpdate are bound late, at run
    ''' time.
    ''' </summary>
    Private Sub AquiferTest_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' The column key is lower-cased before matching, and a change to any other column does
        ' nothing.
        Select Case e.Cell.Column.Key.ToLower()
            Case "depth_to_water"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_unit"))
            Case "depth_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("depth_to_water"))
            Case "pump_rate"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("pump_rate_unit"))
            Case "pump_rate_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("pump_rate"))
            Case "vol"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("vol_unit"))
            Case "vol_unit"
                edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("vol"))

        End Select
    End Sub


#End Region
#End Region
End Class

' Finds a facility_id for an incoming EDD row by its facility_code, first among rows already in
' the package's dt_facility table, then in the database. AddDataHandlers must run first, because
' it stores the format definition that supplies that table and the connection.
Imports EarthSoft.EDP
Imports EarthSoft.EDP.EddColumnDefinition
Imports EarthSoft.Common.Data
Imports EarthSoft.EDP.Edd
Imports System.Data
Imports System.Data.SqlClient


Public Class PellazaFacilityHandler

    Inherits EarthSoft.EDP.EddCustomHandler
    ''' <summary>
    ''' Set only by AddDataHandlers; until then GetFacilityId fails inside its Try and returns
    ''' Int32.MinValue.
    ''' </summary>
    Dim Efd As EddFormatDefinition

    Public Sub New()
        MyBase.New()
    End Sub


    Public Overrides Function ErrorMessage(ByVal err As EarthSoft.EDP.EddErrors) As String
        Return MyBase.ErrorMessage(err)
    End Function

    Public Overrides Sub AddDataHandlers(ByRef Efd As EarthSoft.EDP.EddFormatDefinition)
        Me.Efd = Efd
    End Sub

    Public Function GetFacilityId(ByVal eddrow As DataRow, ByVal targetRow As DataRow) As Int32
        Dim facilityId As Int32 = Int32.MinValue
        Try
            Dim facilityCode As String = eddrow("facility_code").ToString
            Dim dt As DataTable = Efd.package.Tables("dt_facility")
            ' Doubling quotes lets a code like O'Neil match as O''Neil, both here and in the SQL
            ' below.
            Dim foundRows As DataRow() = dt.Select(String.Format("facility_code = '{0}'", facilityCode.Replace("'", "''")))
            If foundRows.Length > 0 Then
                facilityId = foundRows(0)("facility_id")
            Else
                Dim ds As New DataSet
                Dim sql As String = String.Format("select facility_id from dt_facility where facility_code = '{0}'", facilityCode.Replace("'", "''"))
                Efd.package.Connection.Fill(ds, "facilityId", sql)
                If ds.Tables("facilityId").Rows.Count > 0 Then
                    'found facility code, so we are updating
                    facilityId = ds.Tables("facilityId").Rows(0)(0)
                Else
                    'new facility  so generate a new foriegn key
                    If eddrow.Table.TableName.StartsWith("Facility") Then
                        ' Only rows from a table whose name starts with "Facility" get a new id;
                        ' other tables get Int32.MinValue.
                        facilityId = Efd.package.Connection.NewId(Connection.Ids.Default)
                    Else
                        facilityId = Int32.MinValue
                    End If
                End If
            End If
        Catch ex As System.Exception
            ' Any failure, such as a missing column or table, gives Int32.MinValue instead of an
            ' exception.
            facilityId = Int32.MinValue
        End Try

        Return facilityId

    End Function

End Class

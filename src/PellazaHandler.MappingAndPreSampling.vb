' Mapping helpers and the pre-sampling export for an EDD handler. Most methods take one EDD row
' and either decide whether a target table gets a row or compute one target value, sometimes also
' writing extra columns of the target row. GetTestId and GetSampleId find ids in the dt_test and
' dt_sample tables already held in the target row's DataSet, and GetTestId keeps its last key and
' result between calls. PopulatePreSamplingEdd fills the format's tables from planned-sample
' queries for one facility and task, field or lab. The GetSmall…Date wrappers route named date
' columns through GetSmallDateTime.
Imports System.Data
Imports System.Data.Odbc
Imports System.Text
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports EarthSoft.EDP
Imports EarthSoft.Common.Data
Imports EarthSoft.Common.IO


Partial Public Class PellazaHandler
    Inherits EarthSoft.EDP.EddCustomHandler

    ' Shared variables used by both the pre and post sampling loading


    Private Sub Well_Refresh(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        ' Declared as Object, so colKey and the later calls on e and edp are resolved at run time.
        Dim colKey As Object
        ' Lowercasing makes the match case-insensitive, so a key "Datum_Value" still counts as a
        ' datum column.
        colKey = e.Cell.Column.Key.ToLower()
        ' An edit to any datum column re-runs edp's AfterCellUpdate on the same row's
        ' datum_start_date cell. Datum columns are then handled by one path whichever one changed.
        If colKey = "datum_value" OrElse colKey = "datum_unit" OrElse colKey = "step_or_linear" OrElse colKey = "datum_collection_method_code" OrElse colKey = "datum_desc" Then
            edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("datum_start_date"))
        End If
    End Sub

    ''' <summary>
    ''' The id of the dt_test row matching the EDD row's sample, method, analysis date, fraction and
    ''' test type, or -1 when none matches. Repeated calls with an equal key skip the lookup.
    ''' </summary>
    Public Function GetTestId(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Integer
        ' Static locals in an instance method persist between calls on the same handler instance.
        ' They hold the last key and its id, so rows in key order query dt_test only when the key
        ' changes.
        Static PreviousAlternateKey As TestAlternateKey
        Static PreviousTestId As Integer

        ' Populate the alternate key
        Dim dv As DataView
        Dim CurrentAlternateKey As New TestAlternateKey
        ' A missing sample gives -1 here, and the key still carries that value into the filter.
        CurrentAlternateKey.sample_id = GetSampleId(eddRow, targetRow)

        ' The EDD table decides which columns feed the key. Field results always use test type
        ' INITIAL, and their date comes from GetSmallResultDate rather than the analysis date.
        If eddRow.Table.TableName = "FieldResults_v1" Then
            CurrentAlternateKey.analytic_method = eddRow("analytic_method").ToString
            CurrentAlternateKey.analysis_date = GetSmallResultDate(eddRow)
            CurrentAlternateKey.fraction = eddRow("fraction").ToString
            CurrentAlternateKey.test_type = "INITIAL"
        ElseIf eddRow.Table.TableName = "Result_v1" Then
            CurrentAlternateKey.analytic_method = eddRow("analytic_method").ToString
            CurrentAlternateKey.analysis_date = GetSmallAnalysisDate(eddRow)
            CurrentAlternateKey.fraction = eddRow("fraction").ToString
            CurrentAlternateKey.test_type = eddRow("test_type").ToString
        Else
            ' Any other table uses lab-style column names, lab_anl_method_name for the method and
            ' total_or_dissolved for the fraction.
            CurrentAlternateKey.analytic_method = eddRow("lab_anl_method_name").ToString
            CurrentAlternateKey.analysis_date = GetSmallAnalysisDate(eddRow)
            CurrentAlternateKey.fraction = eddRow("total_or_dissolved").ToString
            CurrentAlternateKey.test_type = eddRow("test_type").ToString
        End If

        ' If the alternate key has changed perform a query for the test_id
        If PreviousAlternateKey.Equals(CurrentAlternateKey) = False Then

            ' Update the previous alternate key
            PreviousAlternateKey = CurrentAlternateKey

            ' Build the filter
            Dim RowFilter As StringBuilder = New StringBuilder(255)
            ' Single quotes are doubled for the RowFilter literal, so a method written as O'X is
            ' matched as 'O''X'.
            RowFilter.Append("sample_id = '" & CurrentAlternateKey.sample_id & "' AND analytic_method = '" & CurrentAlternateKey.analytic_method.Replace("'", "''") & "' ")
            ' Date.MinValue means no date, and the date condition is left out. Dates use #…#
            ' literals in the invariant yyyy-MM-dd HH:mm:ss form, for example #2020-03-05
            ' 14:00:00#.
            If Not CurrentAlternateKey.analysis_date.Equals(Date.MinValue) Then
                RowFilter.Append(" AND analysis_date = #" & CurrentAlternateKey.analysis_date.ToString("yyyy-MM-dd HH:mm:ss") & "# ")
            End If
            ' An empty fraction or test type also drops its condition. With sample 12, method 8260
            ' and fraction T only, the filter reads sample_id = '12' AND analytic_method = '8260'
            ' AND fraction = 'T'.
            If CurrentAlternateKey.fraction.Length > 0 Then
                RowFilter.Append(" AND fraction = '" & CurrentAlternateKey.fraction.Replace("'", "''") & "' ")
            End If
            If CurrentAlternateKey.test_type.Length > 0 Then
                RowFilter.Append(" AND test_type = '" & CurrentAlternateKey.test_type.Replace("'", "''") & "' ")
            End If

            ' Apply the filter and retrieve the test_id
            dv = targetRow.Table.DataSet.Tables("dt_test").DefaultView
            ' The filter is set on dt_test's shared DefaultView and is still applied after this
            ' method returns. Anything else reading that view sees only the matching rows.
            dv.RowFilter = RowFilter.ToString()
            If dv.Count > 0 Then
                ' When several rows match, the first in the view's order is taken.
                PreviousTestId = CInt(dv.Item(0).Item("test_id"))
            Else
                ' The -1 is cached like a found id, so later calls with the same key return -1
                ' without querying.
                PreviousTestId = -1
            End If
        End If

        ' Return the test id entry
        Return PreviousTestId
    End Function

    ''' <summary>
    ''' The columns that identify a dt_test row, as GetTestId builds them from an EDD row.
    ''' </summary>
    Private Structure TestAlternateKey
        ''' <summary>
        ''' Compared by value through Equals, so every field must match for the cached id to be
        ''' reused.
        ''' </summary>
        Dim sample_id As Integer
        Dim analytic_method As String
        ''' <summary>
        ''' Date.MinValue stands for an empty date and removes the date condition from the filter.
        ''' </summary>
        Dim analysis_date As Date
        Dim fraction As String
        Dim test_type As String
    End Structure

    ''' <summary>
    ''' The sample_id of the dt_sample row, in the DataSet of targetRow, whose sys_sample_code is the
    ''' EDD row's; -1 when none matches.
    ''' </summary>
    Public Function GetSampleId(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Integer
        ' Sample codes are quoted with apostrophes doubled for the Select expression. When several
        ' rows match, the first is used.
        Dim rows() As DataRow = targetRow.Table.DataSet.Tables("dt_sample").Select(String.Format("sys_sample_code = '{0}'", eddRow("sys_sample_code").ToString.Replace("'", "''")))
        If rows.Length > 0 Then
            Return CInt(rows(0).Item("sample_id"))
        End If
        Return -1
    End Function

    ''' <summary>
    ''' A field sample is needed only when the row has both a chain of custody and a sampler. A null
    ''' in either returns False.
    ''' </summary>
    Public Function NeedFieldSample(ByVal eddRow As DataRow) As Boolean

        If eddRow.IsNull("chain_of_custody") OrElse eddRow.IsNull("sampler") Then
            Return False
        Else
            Return True
        End If

    End Function


    ' GetFacilityId
    Public Function GetFacilityId(ByVal eddrow As DataRow) As Integer

        ' Integer.MinValue is the result both when no facility matches and when the query or
        ' conversion fails.
        Dim intValue As Integer = Integer.MinValue

        Try
            Dim facilityCode As String = eddrow("facility_code").ToString
            Dim ds As New DataSet
            ' The facility code is embedded as a SQL literal with apostrophes doubled. The query
            ' runs through Efd.package.Connection into a scratch DataSet.
            Dim sCmd As String = String.Format("select facility_id from dt_facility where facility_code = '{0}'", facilityCode.Replace("'", "''"))
            Efd.package.Connection.Fill(ds, "facilityId", sCmd)
            If ds.Tables("facilityId").Rows.Count > 0 Then
                ' The first row's first column is taken, so if several facilities shared a code,
                ' only one id is returned.
                intValue = CInt(ds.Tables("facilityId").Rows(0).Item(0))
            End If
        Catch ex As Exception
            ' Every exception is swallowed, so callers must test for Integer.MinValue rather than
            ' expect an error.
            intValue = Integer.MinValue
        End Try
        Return intValue

    End Function

    ' GetRemark
    Public Function GetRemark(ByVal eddRow As DataRow) As String

        ' Joins the two columns with a dot. TABLE_NAME Well_v1 and RECORD 7 give Well_v1.7.
        Return String.Format("{0}.{1}", eddRow.Item("TABLE_NAME"), eddRow.Item("RECORD"))

    End Function

    Public Function GetDryIndicator(ByVal eddRow As DataRow) As Object
        Dim DryIndicator As String
        ' Uppercasing makes the check case-insensitive, so dry and Flowing are both recognised.
        DryIndicator = eddRow("dry_or_flowing").ToString.ToUpper()
        If DryIndicator = "DRY" Then
            Return "Y"
        ElseIf DryIndicator = "FLOWING" Then
            Return "N"
        Else
            ' Any other text, including an empty value, maps to DBNull and leaves the indicator
            ' unset.
            Return System.DBNull.Value
        End If
    End Function

    Public Function Populate_dt_measure_datum(ByVal eddRow As DataRow) As Boolean

        Dim result As Boolean
        ' A datum row is wanted only when a start date is present. Without it the datum columns
        ' alone do not cause a row.
        If Not eddRow.IsNull("datum_start_date") Then
            result = True
        Else
            result = False
        End If
        Return result

    End Function

    Public Function Populate_dt_static_props(ByVal eddRow As DataRow) As Boolean

        Dim result As Boolean
        ' True when at least one listed column is not DBNull. A row with only geo_sample_code
        ' filled also returns True. Each name must exist in the EDD table, or Item throws.
        If eddRow.Item("geo_sample_code") IsNot System.DBNull.Value OrElse eddRow.Item("e") IsNot System.DBNull.Value OrElse eddRow.Item("e_max") IsNot System.DBNull.Value OrElse eddRow.Item("e_min") IsNot System.DBNull.Value OrElse eddRow.Item("n") IsNot System.DBNull.Value OrElse eddRow.Item("specific_gravity") IsNot System.DBNull.Value OrElse eddRow.Item("w") IsNot System.DBNull.Value OrElse eddRow.Item("opt_w") IsNot System.DBNull.Value OrElse eddRow.Item("s") IsNot System.DBNull.Value OrElse eddRow.Item("k") IsNot System.DBNull.Value OrElse eddRow.Item("k_unit") IsNot System.DBNull.Value OrElse eddRow.Item("unit_wt") IsNot System.DBNull.Value OrElse eddRow.Item("sat_unit_wt") IsNot System.DBNull.Value OrElse eddRow.Item("dry_unit_wt") IsNot System.DBNull.Value OrElse eddRow.Item("dry_unit_wt_max") IsNot System.DBNull.Value OrElse eddRow.Item("dry_unit_wt_min") IsNot System.DBNull.Value OrElse eddRow.Item("density_unit") IsNot System.DBNull.Value OrElse eddRow.Item("rel_density") IsNot System.DBNull.Value OrElse eddRow.Item("rel_compaction") IsNot System.DBNull.Value OrElse eddRow.Item("consistency") IsNot System.DBNull.Value OrElse eddRow.Item("organic_carbon") IsNot System.DBNull.Value OrElse eddRow.Item("organic_carbon_unit") IsNot System.DBNull.Value OrElse eddRow.Item("material_type") IsNot System.DBNull.Value OrElse eddRow.Item("geologic_unit_code") IsNot System.DBNull.Value Then
            result = True
        Else
            result = False
        End If
        Return result

    End Function

    Public Function Populate_dt_atterberg(ByVal eddRow As DataRow) As Boolean

        Dim result As Boolean
        ' Same any-non-null test as the static properties check, over the Atterberg limit columns
        ' plus geo_sample_code.
        If eddRow.Item("geo_sample_code") IsNot System.DBNull.Value OrElse eddRow.Item("liquid_limit") IsNot System.DBNull.Value OrElse eddRow.Item("plastic_limit") IsNot System.DBNull.Value OrElse eddRow.Item("shrinkage_limit") IsNot System.DBNull.Value OrElse eddRow.Item("flow_index") IsNot System.DBNull.Value OrElse eddRow.Item("plasticity_index") IsNot System.DBNull.Value OrElse eddRow.Item("activity") IsNot System.DBNull.Value Then
            result = True
        Else
            result = False
        End If
        Return result

    End Function

    Public Function Populate_dt_sdg(ByVal eddRow As DataRow) As Boolean

        Return Not eddRow.IsNull("sample_delivery_group")

    End Function

    Public Function GetLiquidLimit(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As Object
        ' Side effect: this links the target row to its sample, by the connection's current sample
        ' id or by sys_sample_code, whichever column the target has. The returned value is the
        ' liquid limit itself, DBNull when the row has none.
        If targetRow.Table.Columns.Contains("sample_id") Then
            ' When the target has both columns, only sample_id is set. When it has neither,
            ' nothing is linked.
            targetRow.Item("sample_id") = Connection.CurrentId(Connection.Ids.SampleId)
        ElseIf targetRow.Table.Columns.Contains("sys_sample_code") Then
            targetRow.Item("sys_sample_code") = eddRow.Item("geo_sample_code")
        End If
        Return eddRow.Item("liquid_limit")
    End Function

    Public Function Populate_dt_coordinate(ByVal eddRow As DataRow) As Boolean

        ' Both the coordinate type and the identifier must be present. A null in either skips the
        ' coordinate.
        If eddRow.IsNull("coord_type_code") OrElse eddRow.IsNull("coord_identifier") Then
            Return False
        Else
            Return True
        End If

    End Function

    Public Function Populate_rt_company(ByVal eddRow As DataRow) As Boolean

        Return Not eddRow.IsNull("subcontractor_name_code")

    End Function

    Public Function Populate_construct_contractor(ByVal eddRow As DataRow) As Boolean

        Return Not eddRow.IsNull("construct_contractor")

    End Function

    Public Function Populate_lab_name_code(ByVal eddRow As DataRow) As Boolean

        Return Not eddRow.IsNull("lab_name_code")

    End Function

    Public Function Populate_dt_well_segment(ByVal eddRow As DataRow) As Boolean

        ' The top-of-screen depth alone decides whether a well segment is created.
        Return Not eddRow.IsNull("depth_to_top_of_screen")

    End Function

    ''' <summary>
    ''' Builds a pre-sampling EDD from planned samples of the connection's facility and the given
    ''' task. FieldOrLab is matched case-insensitively against field and lab. Any other value fills
    ''' only Facility_v1. Returns a suggested file name.
    ''' </summary>
    Public Overrides Function PopulatePreSamplingEdd(ByVal Efd As EarthSoft.EDP.EddFormatDefinition, ByVal Pkg As EarthSoft.EDP.EddPackage, ByVal TaskCode As String, ByVal FieldOrLab As String) As String

        ' Prepare the SQL Command
        Dim SqlCmd As String
        ' The null "comment" column gives an empty comment in the exported sample tables. Field
        ' and lab sample tables reuse this same query.
        SqlCmd = "select s.sys_sample_code, s.sample_name, s.matrix_code as sample_matrix_code, s.sample_type_code, s.sample_source, s.sample_date, s.sys_loc_code, s.sampler, s.sampling_company_code, s.task_code, null as ""comment"" from dt_planned_sample s where s.facility_id = {0} and s.task_code = '{1}' "
        ' The facility id fills {0} as is, and the task code fills {1} with apostrophes doubled.
        SqlCmd = String.Format(SqlCmd, Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))

        ' Execute the SQL Command
        Dim tbl As EddTable
        Select Case FieldOrLab.ToLower()
            Case "field"
                tbl = Efd.Tables.Item("FieldSamples_v1")
                ' Every table load is bracketed by InitializeLoad and FinalizeLoad on that
                ' EddTable around the Fill into the format's data.
                tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, tbl.TableName, SqlCmd)
                tbl.FinalizeLoad()

                ' One row for each analyte in each planned test's method-analyte group. Inner
                ' joins drop planned tests whose group has no members or analytes. The outer join
                ' to the contract method keeps tests that have none.
                SqlCmd = "select s.facility_id, s.task_code, s.sys_loc_code, s.sys_sample_code, s.sample_date as result_date, s.matrix_code as sample_matrix_code, mag.cas_rn, a.chemical_name, s.sampling_company_code from dt_planned_sample s inner join dt_planned_test pt on s.facility_id = pt.facility_id and s.sample_id = pt.sample_id left outer join dt_sample_plan_contract_method spcm on pt.contract_method_id = spcm.contract_method_id inner join rt_mth_anl_group_member mag on pt.mth_anl_group_code = mag.method_analyte_group_code inner join rt_analyte a on mag.cas_rn = a.cas_rn where s.facility_id = {0} and s.task_code = '{1}' order by s.sys_loc_code, s.sys_sample_code"
                SqlCmd = String.Format(SqlCmd, Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))
                tbl = Efd.Tables.Item("FieldResults_v1")
                tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, tbl.TableName, SqlCmd)
                tbl.FinalizeLoad()

                tbl = Efd.Tables.Item("Task_v1")
                tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, tbl.TableName, String.Format("select * from dt_task where facility_id = {0} and task_code = '{1}'", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''")))
                tbl.FinalizeLoad()

                tbl = Efd.Tables.Item("Location_v1")
                tbl.InitializeLoad()
                ' Locations are those used by the task's planned samples, each with its facility's
                ' coordinate type added.
                Pkg.Connection.Fill(Efd, tbl.TableName, String.Format("select l.*, f.coord_type_code from vw_location l inner join dt_facility f on l.facility_id = f.facility_id where sys_loc_code in (select sys_loc_code from dt_planned_sample where facility_id = {0} and task_code = '{1}')", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''")))
                tbl.FinalizeLoad()

                tbl = Efd.Tables.Item("Well_v1")
                tbl.InitializeLoad()
                ' Only sys_loc_code is selected, so each planned location gets a well row holding
                ' just its code.
                Pkg.Connection.Fill(Efd, tbl.TableName, String.Format("select sys_loc_code from dt_location where sys_loc_code in (select sys_loc_code from dt_planned_sample where facility_id = {0} and task_code = '{1}')", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''")))
                tbl.FinalizeLoad()

                tbl = Efd.Tables.Item("Lithology_v1")
                tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, tbl.TableName, String.Format("select * from dt_lithology where sys_loc_code in (select sys_loc_code from dt_planned_sample where facility_id = {0} and task_code = '{1}')", Pkg.Connection.FacilityId, TaskCode.Replace("'", "''")))
                tbl.FinalizeLoad()

            Case "lab"
                ' Execute the SQL Command
                tbl = Efd.Tables.Item("LabSamples_v1")
                tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, tbl.TableName, SqlCmd)
                tbl.FinalizeLoad()

                ' TestResults_v1
                SqlCmd = "select s.sys_sample_code, spcm.analytic_method as lab_anl_method_name, s.sample_date as analysis_date, s.matrix_code as sample_matrix_code, 'LB' as analysis_location, spcm.preservative, mag.cas_rn, a.chemical_name, spcm.contractor_code as lab_name_code from dt_planned_sample s inner join dt_planned_test pt on s.facility_id = pt.facility_id and s.sample_id = pt.sample_id left outer join dt_sample_plan_contract_method spcm on pt.contract_method_id = spcm.contract_method_id inner join rt_mth_anl_group_member mag on pt.mth_anl_group_code = mag.method_analyte_group_code inner join rt_analyte a on mag.cas_rn = a.cas_rn where s.facility_id = {0} and s.task_code = '{1}' order by s.sys_sample_code"
                SqlCmd = String.Format(SqlCmd, Pkg.Connection.FacilityId, TaskCode.Replace("'", "''"))
                tbl = Efd.Tables.Item("TestResults_v1")
                tbl.InitializeLoad()
                Pkg.Connection.Fill(Efd, tbl.TableName, SqlCmd)
                tbl.FinalizeLoad()
        End Select

        'facilities
        tbl = Efd.Tables.Item("Facility_v1")
        tbl.InitializeLoad()
        Pkg.Connection.Fill(Efd, tbl.TableName, String.Format("select facility_code, prp_agency, data_provider, facility_type, program_code, facility_name, address_1, address_2, city, county, state, country, postal_code, coord_type_code, phone_number, alt_phone_number, fax_number, email_address, remark, client, identifier, sys_region_code, project_manager, coord_unit, elev_unit from dt_facility where facility_id = {0}", Pkg.Connection.FacilityId))
        tbl.FinalizeLoad()

        ' Return the suggested filename
        Return String.Format("{0}_{1}.{2}.{3}", TaskCode, FieldOrLab, Pkg.Connection.SelectedFacility.Code, Efd.Name)

    End Function

    ''' <summary>
    ''' The size goes into SIZE, or into EQUIP_SIZE when the target has no SIZE column, and is
    ''' silently dropped when it has neither. The return value is the remark.
    ''' </summary>
    Public Function dt_equipment_size(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        If targetRow.Table.Columns.Contains("SIZE") Then
            targetRow.Item("SIZE") = eddRow.Item("SIZE")
        ElseIf targetRow.Table.Columns.Contains("EQUIP_SIZE") Then
            targetRow.Item("EQUIP_SIZE") = eddRow.Item("SIZE")
        End If

        ' A null remark becomes an empty string instead of DBNull.
        If eddRow.IsNull("remark") Then
            Return String.Empty
        End If

        Return eddRow.Item("remark")
    End Function

    Public Function GetResultValue(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String
        ' The text is returned unchanged whatever it holds. result_numeric is written only when
        ' the whole text parses as a Double in the current culture.
        Dim stringValue As String = eddRow("result_value").ToString()
        If stringValue <> String.Empty Then
            Dim doubleValue As Double
            ' For example 12.5 sets result_numeric to 12.5, while <0.5 or ND leave it untouched.
            If Double.TryParse(stringValue, doubleValue) Then
                targetRow("result_numeric") = doubleValue
            End If
        End If
        Return stringValue
    End Function


    Public Function Populate_lnapl_analyte_detail(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String

        ' Add record to analyte detail for lnapl_cas_rn
        Dim rows As DataRowCollection = targetRow.Table.DataSet.Tables("rt_analyte_detail").Rows
        ' Values go by column position in rt_analyte_detail: the CAS number first, three nulls,
        ' then R. A call adds a row each time, even for a CAS number already added.
        rows.Add(New Object() {eddRow("lnapl_cas_rn"), System.DBNull.Value, System.DBNull.Value, System.DBNull.Value, "R"})

        ' The same CAS number is returned as the mapped value, so the target column and the detail
        ' row agree.
        Return eddRow("lnapl_cas_rn")

    End Function

    Public Function Populate_dnapl_analyte_detail(ByVal eddRow As DataRow, ByVal targetRow As DataRow) As String

        ' Add record to analyte detail for dnapl_cas_rn
        Dim rows As DataRowCollection = targetRow.Table.DataSet.Tables("rt_analyte_detail").Rows
        ' Same positional layout as the LNAPL detail row, using the DNAPL CAS number.
        rows.Add(New Object() {eddRow("dnapl_cas_rn"), System.DBNull.Value, System.DBNull.Value, System.DBNull.Value, "R"})

        Return eddRow("dnapl_cas_rn")

    End Function

    Public Function PopulateChainOfCustody(ByVal eddRow As DataRow) As Boolean

        Return Not eddRow.IsNull("chain_of_custody")

    End Function

    Public Function Populate_dt_task(ByVal eddRow As DataRow) As Boolean

        Return Not eddRow.IsNull("task_code")

    End Function


    Public Function Populate_dt_well(ByVal eddRow As DataRow) As Boolean

        ' Either the depth to bedrock or the top of casing elevation is enough to create a well
        ' row. Only when both are null is it skipped.
        If eddRow.IsNull("depth_to_bedrock") AndAlso eddRow.IsNull("top_casing_elev") Then
            Return False
        Else
            Return True
        End If

    End Function

    Public Function Populate_dt_collect_proc(ByVal eddRow As DataRow) As Boolean

        Return Not eddRow.IsNull("coll_proc_code")

    End Function

    Public Function GetParamDesc(ByVal eddRow As DataRow) As Object

        With eddRow
            ' An empty string counts the same as null, so the chemical name is used whenever the
            ' DMR description is blank.
            If .IsNull("parameter_description_dmr") OrElse .Item("parameter_description_dmr").ToString.Length = 0 Then
                Return .Item("chemical_name")
            Else
                Return .Item("parameter_description_dmr")
            End If
        End With

    End Function


    ''' <summary>
    ''' Each GetSmall…Date wrapper passes one fixed column name to GetSmallDateTime, so a mapping
    ''' can name the conversion by method alone. GetTestId compares the analysis date it returns
    ''' with Date.MinValue to decide whether to filter by date.
    ''' </summary>
    Public Function GetSmallAnalysisDate(ByVal eddRow As DataRow) As Date
        Return GetSmallDateTime(eddRow, "analysis_date")
    End Function
    Public Function GetSmallConstructCompleteDate(ByVal eddRow As DataRow) As Date
        Return GetSmallDateTime(eddRow, "construct_complete_date")
    End Function
    Public Function GetSmallConstructStartDate(ByVal eddRow As DataRow) As Date
        Return GetSmallDateTime(eddRow, "construct_start_date")
    End Function
    Public Function GetSmallDatumStartDate(ByVal eddRow As DataRow) As Date
        Return GetSmallDateTime(eddRow, "datum_start_date")
    End Function
    Public Function GetSmallDrawingCheckDate(ByVal eddRow As DataRow) As Date
        Return GetSmallDateTime(eddRow, "drawing_check_date")
    End Function
    Public Function GetSmallDrawingEditDate(ByVal eddRow As DataRow) As Date
        Return GetSmallDateTime(eddRow, "drawing_edit_date")
    End Function
    Public Function GetSmallDrillEndDate(ByVal eddRow As DataRow) As Date
        Return GetSmallDateTime(eddRow, "drill_end_date")
    End Function
    Public Function GetSmallDrillStartDate(ByVal eddRow As DataRow) As Date
        Return GetSmallDateTime(eddRow, "drill_start_date")
    End Function
    Public Function GetSmallEffectiveDate(ByVal eddRow As DataRow) As Date
        Return GetSmallDateTime(eddRow, "effective_date")
    End Function
    ''' <summary>
    ''' end_date here is separate from end_measure_date below. Each wrapper reads only its own
    ''' column.
    ''' </summary>
    Public Function GetSmallEndDate(ByVal eddRow As DataRow) As Date
        Return GetSmallDateTime(eddRow, "end_date")
    End Function
    Public Function GetSmallEndMeasureDate(ByVal eddRow As DataRow) As Date
        Return GetSmallDateTime(eddRow, "end_measure_date")
    End Function
    Public Function GetSmallExpirationDate(ByVal eddRow As DataRow) As Date
        Return GetSmallDateTime(eddRow, "expiration_date")
    End Function
    Public Function GetSmallInstallationDate(ByVal eddRow As DataRow) As Date
        Return GetSmallDateTime(eddRow, "installation_date")
    End Function
    Public Function GetSmallInstallDate(ByVal eddRow As DataRow) As Date
        Return GetSmallDateTime(eddRow, "install_date")
    End Function
    Public Function GetSmallIssueDate(ByVal eddRow As DataRow) As Date
        Return GetSmallDateTime(eddRow, "issue_date")
    End Function
    ''' <summary>
    ''' The lab report receipt date goes through the same conversion as every other wrapper.
    ''' </summary>
    Public Function GetSmallLabReportReceiptDate(ByVal eddRow As DataRow) As Date
        Return GetSmallDateTime(eddRow, "lab_report_receipt_date")
    End Function
    Public Function GetSmallLastServiceDate(ByVal eddRow As DataRow) As Date
        Return GetSmallDateTime(eddRow, "last_service_date")
    End Function
    Public Function GetSmallLeachateDate(ByVal eddRow As DataRow) As Date
        Return GetSmallDateTime(eddRow, "leachate_date")
    End Function
    Public Function GetSmallLogDate(ByVal eddRow As DataRow) As Date
        Return GetSmallDateTime(eddRow, "log_date")
    End Function
    Public Function GetSmallMeasurementDate(ByVal eddRow As DataRow) As Date
        Return GetSmallDateTime(eddRow, "measurement_date")
    End Function
    Public Function GetSmallNextServiceDate(ByVal eddRow As DataRow) As Date
        Return GetSmallDateTime(eddRow, "next_service_date")
    End Function
    Public Function GetSmallObservationDate(ByVal eddRow As DataRow) As Date
        Return GetSmallDateTime(eddRow, "observation_date")
    End Function
    Public Function GetSmallPrepDate(ByVal eddRow As DataRow) As Date
        Return GetSmallDateTime(eddRow, "prep_date")
    End Function
    ''' <summary>
    ''' Same pattern. Supporting another date column needs only another wrapper naming it.
    ''' </summary>
    Public Function GetSmallPurchaseDate(ByVal eddRow As DataRow) As Date
        Return GetSmallDateTime(eddRow, "purchase_date")
    End Function

End Class

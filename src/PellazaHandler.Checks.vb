' Runs row-level validation for monitoring-report data as columns change. The CheckResult_v1,
' CheckAquiferTest_v1 and CheckMonitorReport_v1 handlers take a DataColumnChangeEventArgs, switch
' on the lower-cased column name, and call the rules that read that column. Each ERR rule
' re-evaluates its condition from the row's current values, then calls either AddError or
' RemoveError for one column and error code, so a rule can run again after any edit without going
' stale. The Populate methods fill chemical_name and cas_rn from each other via the rt_analyte
' table. They share the PerformLookup flag, which stops that fill from repeating itself.
Imports EarthSoft.EDP
Imports EarthSoft.Common
Imports System.Collections.Specialized

Partial Public Class PellazaHandler
    Inherits EddCustomHandler

#Region "Monitoring Report"

#Region "Monitoring_Report_v1"

    ''' <summary>
    ''' Result-table dispatcher: a change to any column a rule reads re-runs that rule, so editing
    ''' either side of a dependency (for example result_unit or result_value for ERR38) keeps the
    ''' error current. Columns not listed fall through with no checks.
    ''' </summary>
    Private Sub CheckResult_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        ' ToLower makes the column-name match case-insensitive, so every Case label must be
        ' written in lower case.
        Select Case e.Column.ColumnName.ToLower
            Case "cas_rn"
                PopulateChemicalName(e)

                ' cas_rn feeds ERR40's exception list and the fraction/analytic_method rules, so
                ' those run after the name lookup on the same change.
                ERR40(e)
                ERR41(e, "fraction")
                ERR42(e, "fraction", "analytic_method")

            Case "chemical_name"
                PopulateCasRn(e)

            Case "detect_flag"
                ERR32(e)

            Case "detection_limit_unit"
                ERR39(e)

            Case "fraction"
                ERR41(e, "fraction")
                ERR42(e, "fraction", "analytic_method")

            ' These key columns have no rule of their own here; they only re-run ERR42, which is
            ' passed the fraction and analytic_method column names.
            Case "facility_code", "sys_sample_code", "analytic_method", "test_type"
                ERR42(e, "fraction", "analytic_method")

            Case "method_detection_limit"
                ERR32(e)
                ERR39(e)
                ERR44(e)

            Case "reporting_detection_limit"
                ERR39(e)
                ERR44(e)

            Case "result_unit"
                ERR38(e)

            Case "result_value"
                ERR38(e)
                ERR40(e)

            Case "quantitation_limit"
                ERR39(e)
                ERR44(e)
        End Select
    End Sub

    ''' <summary>
    ''' Value and unit columns route to the same pair rule, so filling or clearing either one
    ''' re-decides which of the two carries ERR66.
    ''' </summary>
    Private Sub CheckAquiferTest_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "vol", "vol_unit"
                ERR33(e)

            Case "pump_rate", "pump_rate_unit"
                ERR34(e)

            Case "depth_to_water", "depth_unit"
                ERR35(e)
        End Select
    End Sub

    ''' <summary>
    ''' Only keeps cas_rn and chemical_name in step; no ERR rules run for this table.
    ''' </summary>
    Private Sub CheckMonitorReport_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "cas_rn"
                PopulateChemicalName(e)

            Case "chemical_name"
                PopulateCasRn(e)
        End Select
    End Sub
#End Region

#Region "Monitoring_Report_v2"
    ''' <summary>
    ''' Copies chemical_name from the first rt_analyte row whose cas_rn matches. Nothing changes
    ''' when lookups are suspended, cas_rn is null, or no row matches, so an unknown cas_rn leaves
    ''' any existing chemical_name in place.
    ''' </summary>
    Private Sub PopulateChemicalName(ByVal e As DataColumnChangeEventArgs)
        Dim results() As DataRow, currentRow As DataRow, rt_analytes As DataTable
        currentRow = e.Row
        If PerformLookup Then
            If Not currentRow.IsNull("cas_rn") Then
                rt_analytes = Efd.Package.Tables("rt_analyte")
                ' Doubling single quotes keeps the value inside the DataTable.Select string
                ' literal, so a value containing an apostrophe is matched as written.
                results = rt_analytes.Select(String.Format("cas_rn='{0}'", currentRow("cas_rn").ToString.Replace("'", "''")))
                If results.Length > 0 Then
                    ' Assigning chemical_name raises another column change that reaches
                    ' PopulateCasRn; clearing the flag first makes that nested call skip its
                    ' lookup instead of writing cas_rn back. If the assignment throws, the flag is
                    ' never restored and all later lookups are skipped.
                    PerformLookup = False
                    currentRow("chemical_name") = results(0)("chemical_name")
                    PerformLookup = True
                End If
            End If
        End If
        currentRow = Nothing
    End Sub

    ''' <summary>
    ''' Mirror of PopulateChemicalName: fills cas_rn from the first rt_analyte row whose
    ''' chemical_name matches, under the same PerformLookup guard.
    ''' </summary>
    Private Sub PopulateCasRn(ByVal e As DataColumnChangeEventArgs)
        Dim results() As DataRow, currentRow As DataRow, rt_analytes As DataTable
        currentRow = e.Row
        If PerformLookup Then
            If Not currentRow.IsNull("chemical_name") Then
                rt_analytes = Efd.Package.Tables("rt_analyte")
                results = rt_analytes.Select(String.Format("chemical_name='{0}'", currentRow("chemical_name").ToString.Replace("'", "''")))
                If results.Length > 0 Then
                    PerformLookup = False
                    currentRow("cas_rn") = results(0)("cas_rn")
                    PerformLookup = True
                End If
            End If
        End If
        currentRow = Nothing
    End Sub

    Private Sub ERR02(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' When lab_qualifiers holds E, G, P or R, the reportable_result field should not be 'Yes'.
        Dim currentRow As DataRow = e.Row

        ' Both tests ignore case: lab_qualifiers "je" contains E and reportable_result "Yes"
        ' upper-cases to "YES", so that pair adds ERR02. A null in either column clears it.
        If currentRow.Item("lab_qualifiers") IsNot DBNull.Value AndAlso currentRow.Item("lab_qualifiers").ToUpper.IndexOfAny("EGPR".ToCharArray) >= 0 AndAlso Not currentRow.Item("reportable_result") Is DBNull.Value AndAlso currentRow.Item("reportable_result").ToUpper = "YES" Then
            AddError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.ERR02)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("reportable_result"), EddErrors.ERR02)
        End If
        currentRow = Nothing
    End Sub

    ''' <summary>
    ''' Flags date_field with ERR09 when it is earlier than the parent sample's sample_date. The
    ''' check does nothing when LabSamples_v1 has no rows or no parent row is found.
    ''' </summary>
    Private Sub ERR08_09_10(ByVal e As System.Data.DataColumnChangeEventArgs, ByVal date_field As String, ByVal relation As EddRelation)
        'If the date in date_field is earlier than sample.sample_date, then produce ERR09 error
        If LabSamples_v1.Rows.Count <= 0 Then
            Return
        End If

        Dim currentrow As DataRow = e.Row

        ' Any exception inside the Try, such as a failed comparison between the two values, ends
        ' the check without adding or removing the error.
        Try
            ' sampleRow is kept between calls and reused while sys_sample_code is unchanged, so
            ' consecutive rows of one sample share a single GetParentRow lookup. It is refreshed
            ' only when the code differs.
            If sampleRow Is Nothing OrElse sampleRow("sys_sample_code").ToString.Equals(currentrow("sys_sample_code")) = False Then
                sampleRow = relation.GetParentRow(e.Row)
                If sampleRow Is Nothing Then
                    Exit Sub
                End If
            End If

            ' The comparison is late-bound on the stored values. A date_field one day before
            ' sample_date adds ERR09, and an equal or later value clears it. If either side is
            ' null, the error is cleared.
            If Not currentrow(date_field) Is DBNull.Value AndAlso Not sampleRow("sample_date") Is DBNull.Value AndAlso currentrow(date_field) < sampleRow("sample_date") Then
                AddError(e.Row, currentrow.Table.Columns(date_field), EddErrors.ERR09)
            Else
                RemoveError(e.Row, currentrow.Table.Columns(date_field), EddErrors.ERR09)
            End If
        Catch x As Exception

        End Try

        currentrow = Nothing
        Exit Sub
    End Sub

    ''' <summary>
    ''' Despite its name, raises EddErrors.ERR08 on sys_loc_code when sample_type_code upper-cases
    ''' to "N" and sys_loc_code is null.
    ''' </summary>
    Friend Sub ERR19(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' When sample_type_code = 'N', sys_loc_code is required.
        Dim currentRow As DataRow

        currentRow = e.Row

        If currentRow.Item("sample_type_code") IsNot DBNull.Value AndAlso Utilities.String.ToUpper(currentRow("sample_type_code")) = "N" AndAlso currentRow.Item("sys_loc_code") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR08)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("sys_loc_code"), EddErrors.ERR08)
        End If
        currentRow = Nothing
    End Sub

    ''' <summary>
    ''' Raises EddErrors.ERR10 on parent_sample_code when it is null and the upper-cased
    ''' sample_type_code is in sampleTypeCode_for_ERR21. A null sample_type_code always clears it.
    ''' </summary>
    Friend Sub ERR21(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' When such a relationship exists and parent_sample_code is not provided, ERR21 would be triggered. 
        Dim currentRow As DataRow


        currentRow = e.Row

        If currentRow.IsNull("parent_sample_code") AndAlso Not currentRow.IsNull("sample_type_code") AndAlso sampleTypeCode_for_ERR21.Contains(currentRow("sample_type_code").ToUpper) Then
            AddError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR10)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("parent_sample_code"), EddErrors.ERR10)
        End If
        currentRow = Nothing
    End Sub

    ''' <summary>
    ''' Raises EddErrors.ERR06 on result_value. All four conditions must hold: detect_flag is "Y",
    ''' result_value is null, and result_type_code is TRG or TIC. Every comparison is
    ''' case-insensitive.
    ''' </summary>
    Friend Sub ERR22(ByVal e As System.Data.DataColumnChangeEventArgs)
        'When detect_flag = 'Y', result_value is required when result_type_code = 'TRG' or 'TIC'.
        Dim currentRow As DataRow

        currentRow = e.Row

        If Not currentRow.IsNull("detect_flag") AndAlso Utilities.String.ToUpper(currentRow("detect_flag")) = "Y" AndAlso currentRow.IsNull("result_value") AndAlso Not currentRow.IsNull("result_type_code") AndAlso (Utilities.String.ToUpper(currentRow("result_type_code")) = "TRG" Or Utilities.String.ToUpper(currentRow("result_type_code")) = "TIC") Then
            AddError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR06)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR06)
        End If
        currentRow = Nothing
    End Sub

    ''' <summary>
    ''' The match on analysis_location is exact and case-sensitive: "lb" or a null value (whose
    ''' ToString is empty) takes the Else branch. Otherwise, each of the five lab columns gets or
    ''' loses ERR11 on its own.
    ''' </summary>
    Friend Sub ERR25(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' When analysis_location=LB or FL, lab_name_code, qc_level, lab_sample_id, lab_matrix_code and dilution_factor are required

        If e.Row.Item("analysis_location").ToString.Equals("LB") OrElse e.Row.Item("analysis_location").ToString.Equals("FL") Then
            If e.Row.IsNull("lab_name_code") Then
                AddError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.ERR11)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.ERR11)
            End If
            If e.Row.IsNull("qc_level") Then
                AddError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.ERR11)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.ERR11)
            End If
            If e.Row.IsNull("lab_sample_id") Then
                AddError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.ERR11)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.ERR11)
            End If
            If e.Row.IsNull("lab_matrix_code") Then
                AddError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.ERR11)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.ERR11)
            End If
            If e.Row.IsNull("dilution_factor") Then
                AddError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.ERR11)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.ERR11)
            End If
        Else
            ' Outside LB/FL none of the five columns is required, so any ERR11 left from an
            ' earlier location value is cleared.
            RemoveError(e.Row, e.Row.Table.Columns("lab_name_code"), EddErrors.ERR11)
            RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.ERR11)
            RemoveError(e.Row, e.Row.Table.Columns("lab_sample_id"), EddErrors.ERR11)
            RemoveError(e.Row, e.Row.Table.Columns("lab_matrix_code"), EddErrors.ERR11)
            RemoveError(e.Row, e.Row.Table.Columns("dilution_factor"), EddErrors.ERR11)
        End If
    End Sub
    ''' <summary>
    ''' qc_level gets ERR66 when it is null, unless analysis_location is exactly "FI". A null
    ''' analysis_location therefore still requires qc_level.
    ''' </summary>
    Friend Sub ERR26(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' Unless analysis_location=FI, qc_level is required
        If Not (e.Row.Item("analysis_location") IsNot DBNull.Value AndAlso e.Row.Item("analysis_location").ToString.Equals("FI")) Then
            If e.Row.IsNull("qc_level") Then
                AddError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.ERR66)
            Else
                RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.ERR66)
            End If
        Else
            RemoveError(e.Row, e.Row.Table.Columns("qc_level"), EddErrors.ERR66)
        End If
    End Sub
    ''' <summary>
    ''' Any one of five datum columns (value, unit, step_or_linear, collection method, description)
    ''' being present makes datum_start_date required, flagged with ERR66.
    ''' </summary>
    Friend Sub ERR27(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' When datum_value or datum_unit, or step_or_linear, datum_start_date is required.

        Dim currentRow As DataRow

        currentRow = e.Row

        If (Not currentRow.Item("datum_value") Is DBNull.Value OrElse Not currentRow.Item("datum_unit") Is DBNull.Value OrElse Not currentRow.Item("step_or_linear") Is DBNull.Value OrElse Not currentRow.Item("datum_collection_method_code") Is DBNull.Value OrElse Not currentRow.Item("datum_desc") Is DBNull.Value) AndAlso currentRow.Item("datum_start_date") Is DBNull.Value Then
            AddError(e.Row, currentRow.Table.Columns("datum_start_date"), EddErrors.ERR66)
        Else
            RemoveError(e.Row, currentRow.Table.Columns("datum_start_date"), EddErrors.ERR66)
        End If
        currentRow = Nothing
    End Sub
    ''' <summary>
    ''' One-way dependency: a bottom depth without a top depth flags depth_to_top_of_screen. A top
    ''' depth alone is accepted.
    ''' </summary>
    Friend Sub ERR28(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' When depth_to_bottom_of_screen, depth_to_top_of_screen is required.
        Dim currentRow As DataRow

        currentRow = e.Row

        If Not currentRow.Item("depth_to_bottom_of_screen") Is DBNull.Value AndAlso currentRow.Item("depth_to_top_of_screen") Is DBNull.Value Then
            AddError(e.Row, currentRow.Table.Columns("depth_to_top_of_screen"), EddErrors.ERR66)
        Else
            RemoveError(e.Row, currentRow.Table.Columns("depth_to_top_of_screen"), EddErrors.ERR66)
        End If
        currentRow = Nothing
    End Sub
    ''' <summary>
    ''' Decides from reference data: the first rt_sample_type row for the sample_type_code must have
    ''' needs_parent_sample of "Y", in either case, for a missing parent_sample_code to get ERR66.
    ''' </summary>
    Friend Sub ERR31(ByVal e As System.Data.DataColumnChangeEventArgs)
        ' When parent_sample_code is not populated, and there is a row for the sample_type_code in the rt_sample_type table where needs_parent_sample=Y (or y), ERR31 will be produced.
        Dim currentRow As DataRow

        Dim parentRows() As DataRow
        Dim rt_sample_types As DataTable


        currentRow = e.Row
        If Not currentRow.Item("sample_type_code") Is DBNull.Value AndAlso currentRow.Item("parent_sample_code") Is DBNull.Value Then
            rt_sample_types = Efd.Package.Tables("rt_sample_type")
            ' Quotes are doubled so the code stays one literal in the Select filter.
            parentRows = rt_sample_types.Select(String.Format("sample_type_code = '{0}'", e.Row("sample_type_code").ToString.Replace("'", "''")))
            If parentRows.Length > 0 Then
                If parentRows(0)("needs_parent_sample").ToString.ToUpper = "Y" Then
                    AddError(e.Row, currentRow.Table.Columns("parent_sample_code"), EddErrors.ERR66)
                Else
                    RemoveError(e.Row, currentRow.Table.Columns("parent_sample_code"), EddErrors.ERR66)
                End If
            Else
                ' An unknown sample_type_code has no reference row, so no parent is demanded.
                RemoveError(e.Row, currentRow.Table.Columns("parent_sample_code"), EddErrors.ERR66)
            End If
        Else
            RemoveError(e.Row, currentRow.Table.Columns("parent_sample_code"), EddErrors.ERR66)
        End If
        currentRow = Nothing
    End Sub
    ''' <summary>
    ''' Raises EddErrors.ERR14 when method_detection_limit is null and detect_flag upper-cases to
    ''' "N". A null detect_flag becomes an empty string and never matches.
    ''' </summary>
    Friend Sub ERR32(ByVal e As System.Data.DataColumnChangeEventArgs)
        'When detect_flag = 'N', method_detection_limit is required

        Dim currentRow As DataRow

        currentRow = e.Row

        If currentRow.Item("method_detection_limit") Is DBNull.Value AndAlso currentRow("detect_flag").ToString.ToUpper = "N" Then
            AddError(e.Row, e.Row.Table.Columns("method_detection_limit"), EddErrors.ERR14)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("method_detection_limit"), EddErrors.ERR14)
        End If
        currentRow = Nothing
    End Sub

    ''' <summary>
    ''' Value-and-unit pair rule: when only vol is set, ERR66 goes on vol_unit; when only vol_unit
    ''' is set, it goes on vol. When both are set or both are empty, both are cleared. The other
    ''' column is always cleared so that exactly one side carries the error.
    ''' </summary>
    Friend Sub ERR33(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim currentRow As DataRow

        currentRow = e.Row

        If Not currentRow.Item("vol") Is DBNull.Value AndAlso currentRow.Item("vol_unit") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("vol_unit"), EddErrors.ERR66)
            RemoveError(e.Row, e.Row.Table.Columns("vol"), EddErrors.ERR66)
        ElseIf currentRow.Item("vol") Is DBNull.Value AndAlso Not currentRow.Item("vol_unit") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("vol"), EddErrors.ERR66)
            RemoveError(e.Row, e.Row.Table.Columns("vol_unit"), EddErrors.ERR66)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("vol"), EddErrors.ERR66)
            RemoveError(e.Row, e.Row.Table.Columns("vol_unit"), EddErrors.ERR66)
        End If

        currentRow = Nothing
    End Sub
    ''' <summary>
    ''' Same pairing as ERR33, applied to pump_rate and pump_rate_unit.
    ''' </summary>
    Friend Sub ERR34(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim currentRow As DataRow

        currentRow = e.Row

        If Not currentRow.Item("pump_rate") Is DBNull.Value AndAlso currentRow.Item("pump_rate_unit") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("pump_rate_unit"), EddErrors.ERR66)
            RemoveError(e.Row, e.Row.Table.Columns("pump_rate"), EddErrors.ERR66)
        ElseIf currentRow.Item("pump_rate") Is DBNull.Value AndAlso Not currentRow.Item("pump_rate_unit") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("pump_rate"), EddErrors.ERR66)
            RemoveError(e.Row, e.Row.Table.Columns("pump_rate_unit"), EddErrors.ERR66)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("pump_rate"), EddErrors.ERR66)
            RemoveError(e.Row, e.Row.Table.Columns("pump_rate_unit"), EddErrors.ERR66)
        End If

        currentRow = Nothing
    End Sub

    ''' <summary>
    ''' Same pairing as ERR33, applied to depth_to_water and depth_unit.
    ''' </summary>
    Friend Sub ERR35(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim currentRow As DataRow

        currentRow = e.Row

        If Not currentRow.Item("depth_to_water") Is DBNull.Value AndAlso currentRow.Item("depth_unit") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.ERR66)
            RemoveError(e.Row, e.Row.Table.Columns("depth_to_water"), EddErrors.ERR66)
        ElseIf currentRow.Item("depth_to_water") Is DBNull.Value AndAlso Not currentRow.Item("depth_unit") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("depth_to_water"), EddErrors.ERR66)
            RemoveError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.ERR66)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("depth_to_water"), EddErrors.ERR66)
            RemoveError(e.Row, e.Row.Table.Columns("depth_unit"), EddErrors.ERR66)
        End If

        currentRow = Nothing
    End Sub

    ''' <summary>
    ''' The four coordinate columns are all-or-none: each column gets ERR66 when it is null while
    ''' any of the other three is set. Each column is judged separately, so one edit can flag
    ''' several columns.
    ''' </summary>
    Friend Sub ERR36(ByVal e As System.Data.DataColumnChangeEventArgs)

        Dim currentRow As DataRow

        currentRow = e.Row

        ' Example: only x_coord set flags coord_type_code, y_coord and coord_identifier, and
        ' clears x_coord. All four null clears every one.
        If (Not currentRow.Item("x_coord") Is DBNull.Value OrElse Not currentRow.Item("y_coord") Is DBNull.Value OrElse Not currentRow.Item("coord_identifier") Is DBNull.Value) AndAlso currentRow.Item("coord_type_code") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("coord_type_code"), EddErrors.ERR66)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("coord_type_code"), EddErrors.ERR66)
        End If

        If (Not currentRow.Item("x_coord") Is DBNull.Value OrElse Not currentRow.Item("coord_type_code") Is DBNull.Value OrElse Not currentRow.Item("coord_identifier") Is DBNull.Value) AndAlso currentRow.Item("y_coord") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("y_coord"), EddErrors.ERR66)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("y_coord"), EddErrors.ERR66)
        End If

        If (Not currentRow.Item("y_coord") Is DBNull.Value OrElse Not currentRow.Item("coord_type_code") Is DBNull.Value OrElse Not currentRow.Item("coord_identifier") Is DBNull.Value) AndAlso currentRow.Item("x_coord") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("x_coord"), EddErrors.ERR66)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("x_coord"), EddErrors.ERR66)
        End If

        If (Not currentRow.Item("y_coord") Is DBNull.Value OrElse Not currentRow.Item("coord_type_code") Is DBNull.Value OrElse Not currentRow.Item("x_coord") Is DBNull.Value) AndAlso currentRow.Item("coord_identifier") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("coord_identifier"), EddErrors.ERR66)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("coord_identifier"), EddErrors.ERR66)
        End If

        currentRow = Nothing
    End Sub

    ''' <summary>
    ''' Same pairing as ERR33, applied to result_value and result_unit. It runs on changes to either
    ''' column.
    ''' </summary>
    Friend Sub ERR38(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim currentRow As DataRow

        currentRow = e.Row

        If Not currentRow.Item("result_value") Is DBNull.Value AndAlso currentRow.Item("result_unit") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("result_unit"), EddErrors.ERR66)
            RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR66)
        ElseIf currentRow.Item("result_value") Is DBNull.Value AndAlso Not currentRow.Item("result_unit") Is DBNull.Value Then
            AddError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR66)
            RemoveError(e.Row, e.Row.Table.Columns("result_unit"), EddErrors.ERR66)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("result_unit"), EddErrors.ERR66)
            RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR66)
        End If

        currentRow = Nothing
    End Sub
    ''' <summary>
    ''' detection_limit_unit gets ERR66 when it is null while any of quantitation_limit,
    ''' reporting_detection_limit or method_detection_limit is set. The dispatcher calls it from all
    ''' four columns.
    ''' </summary>
    Friend Sub ERR39(ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim currentRow As DataRow

        currentRow = e.Row

        If currentRow.Item("detection_limit_unit") Is DBNull.Value AndAlso (Not currentRow.Item("quantitation_limit") Is DBNull.Value OrElse Not currentRow.Item("reporting_detection_limit") Is DBNull.Value OrElse Not currentRow.Item("method_detection_limit") Is DBNull.Value) Then
            AddError(e.Row, e.Row.Table.Columns("detection_limit_unit"), EddErrors.ERR66)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("detection_limit_unit"), EddErrors.ERR66)
        End If

        currentRow = Nothing
    End Sub

    ''' <summary>
    ''' Produce error if the result_value is populated with a value that is not numeric,
    ''' unless the cas_rn is in the list of exceptions
    ''' </summary>
    Friend Sub ERR40(ByVal e As DataColumnChangeEventArgs)
        Dim aRow As DataRow
        Dim resultValue As Double
        aRow = e.Row
        ' Needs both cas_rn and result_value present. "ND" fails Double.TryParse and adds ERR15
        ' unless the upper-cased cas_rn is in resultValue_for_ERR40, while "0.5" clears it.
        ' TryParse follows the current culture's number format.
        If Not aRow.IsNull("cas_rn") AndAlso Not aRow.IsNull("result_value") AndAlso resultValue_for_ERR40.Contains(aRow("cas_rn").ToString.ToUpper) = False AndAlso Not Double.TryParse(aRow("result_value"), resultValue) Then
            AddError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR15)
        Else
            RemoveError(e.Row, e.Row.Table.Columns("result_value"), EddErrors.ERR15)
        End If
        aRow = Nothing
    End Sub

#End Region

#End Region

End Class

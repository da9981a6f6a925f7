' Validates the rows of an EDD format as they are edited. AddDataHandlers takes the format's
' tables from the format definition and attaches a ColumnChanged handler to each one, plus a
' RowChanged handler for TestBatch_v1. Each handler lower-cases the changed column's name and
' calls the ERRnn checks and the chemical name or CAS lookups tied to that column. AddDataHandlers
' must run before any edit, because the handlers rely on the table fields, the two sample
' relations and the ALLOWED_FRACTIONS copy that it fills in. The constructor fills two code lists,
' and ErrorMessage gives the text for this format's error codes and passes every other code to the
' base class.
Imports System.Data.SqlClient
Imports EarthSoft.EDP
Imports EarthSoft.Common.Data
Imports System.Collections.Specialized

Partial Public Class PellazaHandler
    Inherits EddCustomHandler


    ''' <summary>
    ''' Backing value for Url. It starts as an empty string, so edpSubmit_Url returns an empty
    ''' string until Url is set.
    ''' </summary>
    Private m_Url As String = ""

    Public Property Url() As String
        Get
            Return m_Url
        End Get
        Set(ByVal Value As String)
            m_Url = Value
        End Set
    End Property

    ''' <summary>
    ''' Exposes Url through the base class's overridable property by reading the Url getter, so both
    ''' properties always return the same value.
    ''' </summary>
    Public Overrides ReadOnly Property edpSubmit_Url() As String
        Get
            Return Url
        End Get
    End Property

    ''' <summary>
    ''' Set by AddDataHandlers from its argument. It is Nothing until that call, like Connection and
    ''' the table fields below.
    ''' </summary>
    Dim Efd As EddFormatDefinition

    Dim Connection As Connection = Nothing

    ''' <summary>
    ''' These are the same sample type codes that the ERR11 message lists as needing a
    ''' parent_sample_code.
    ''' </summary>
    Dim sampleTypeCode_for_ERR21 As StringCollection = New StringCollection
    ''' <summary>
    ''' These are the same cas_rn values that the ERR40 message exempts from the numeric
    ''' result_value rule.
    ''' </summary>
    Dim resultValue_for_ERR40 As StringCollection = New StringCollection

    ''' <summary>
    ''' Each table field is filled by name in AddDataHandlers, and the same table then gets the
    ''' matching Check handler.
    ''' </summary>
    Dim LabSamples_v1 As DataTable
    Dim FieldSamples_v1 As DataTable
    Dim FieldResults_v1 As DataTable
    Dim TestResults_v1 As DataTable
    Dim TestResultsQC_v1 As DataTable
    Dim Location_v1 As DataTable
    Dim Well_v1 As DataTable
    Dim Result_v1 As DataTable
    Dim AquiferTest_v1 As DataTable
    Dim MonitorReport_v1 As DataTable
    ''' <summary>
    ''' Parent relations from the two result tables to LabSamples_v1. They are passed to ERR08_09_10
    ''' along with the changed date column.
    ''' </summary>
    Dim Smp_Trs As EddRelation
    Dim Smp_TrsQc As EddRelation
    Dim sampleRow As DataRow
    Dim resultChecker As Checks.Result

    Dim _sampleTable As DataTable
    Dim _testTable As DataTable

    Dim rt_location_param_type As DataTable
    ''' <summary>
    ''' Starts as an empty table, so it is never Nothing. AddDataHandlers replaces it with the
    ''' filtered ALLOWED_FRACTIONS rows.
    ''' </summary>
    Dim dt_ERR41 As DataTable = New DataTable

    'Specify flag for disable looking up chemical names based on cas_rn and vice versa
    Private PerformLookup As Boolean = True
    Private RowError As EddError = New EddError(String.Empty, Me)
    Private _skipUpdate As Boolean = False

    Public Sub New()
        MyBase.New()

        ' These eight codes must stay in step with the ERR11 message text in ErrorMessage.
        sampleTypeCode_for_ERR21.Add("BD")
        sampleTypeCode_for_ERR21.Add("FD")
        sampleTypeCode_for_ERR21.Add("FR")
        sampleTypeCode_for_ERR21.Add("FS")
        sampleTypeCode_for_ERR21.Add("LR")
        sampleTypeCode_for_ERR21.Add("MS")
        sampleTypeCode_for_ERR21.Add("SD")
        sampleTypeCode_for_ERR21.Add("MSD")

        ' These six entries must stay in step with the ERR40 message text in ErrorMessage.
        resultValue_for_ERR40.Add("BIOASSAY_YN")
        resultValue_for_ERR40.Add("OIL_GREASE_YN")
        resultValue_for_ERR40.Add("FOAM_FLSOL_YN")
        resultValue_for_ERR40.Add("FLOW_TEXT")
        resultValue_for_ERR40.Add("E_COLI_YN")
        resultValue_for_ERR40.Add("COLI_TOT_YN")

        ' The result checker is built with this handler as its argument, once per handler
        ' instance.
        resultChecker = New EarthSoft.EDP.Checks.Result(Me)

    End Sub

    ''' <summary>
    ''' Reading returns the base value. Assigning stores the error in _Err and then sets its status
    ''' to ERR18, so every error assigned here leaves with that status.
    ''' </summary>
    Public Overrides Property Err() As EarthSoft.EDP.EddError
        Get
            Return MyBase.Err
        End Get
        Set(ByVal Value As EarthSoft.EDP.EddError)
            _Err = Value
            _Err.SetStatus(EddErrors.ERR18)
        End Set
    End Property

    ''' <summary>
    ''' Codes handled here take precedence over the base class's text. Any code not listed, ERR65
    ''' included, falls through to MyBase.ErrorMessage.
    ''' </summary>
    Public Overrides Function ErrorMessage(ByVal err As EarthSoft.EDP.EddErrors) As String
        Select Case err
            Case EddErrors.ERR02
                Return ("Reportable_result cannot be 'Yes' where lab_qualifiers=E, G, P, or R.")

            Case EddErrors.ERR04
                Return ("Sample must have related test/result.")

            Case EddErrors.ERR06
                Return ("Reporting_detection_limit cannot be null when detect_flag=N and result_type_code=TRG, TIC, or SC.")

            Case EddErrors.ERR07
                Return ("Result_value is required where detect_flag='Y' and result_type_code='TRG' or 'TIC'.")

            Case EddErrors.ERR09
                Return ("Sys_loc_code is required where sample_type_code=N.")

            Case EddErrors.ERR10
                Return ("Date cannot precede sample_date.")

            Case EddErrors.ERR11
                Return ("Parent_sample_code is required where sample_type_code=BD, FD, FR, FS, LR, MS, SD, or MSD.")

            Case EddErrors.ERR12
                Return ("If analysis_location = FL or LB, then lab_name_code, qc_level, lab_sample_id, lab_matrix_code and dilution_factor are required.")

            Case EddErrors.ERR19
                Return ("Total decimal digits cannot exceed 10 decimal places.")

            Case EddErrors.ERR20
                Return ("Maximum number of rows is 1.")

            Case EddErrors.ERR22
                Return ("Method_detection_limit is required where detect_flag='N'.")

            Case EddErrors.ERR40
                Return ("If cas_rn does not equal BIOASSAY_YN, OIL_GREASE_YN, FOAM_FLSOL_YN, FLOW_TEXT, E_COLI_YN, or COLI_TOT_YN then result_value must be numeric.")

            Case EddErrors.ERR41
                Return ("The fraction entered is incorrect for the chemical being submitted. If the chemical is not a member of the ALLOWED_FRACTIONS group in the RT_MTH_ANL_GROUP_MEMBER table then only 'N' may be used as the fraction.")

            Case EddErrors.ERR42
                Return ("Fraction may be incorrect because group ALLOWED_FRACTIONS does not exist in RT_MTH_ANL_GROUP.")

            Case EddErrors.ERR43
                Return ("Warning: There are multiple results for this chemical, please check to ensure that the cas_rn is correct prior to submitting your data.")

            Case EddErrors.ERR44
                Return ("Value in decimal notation is too large for the field.")

            Case EddErrors.ERR60
                Return ("Reporting_detection_limit is required where detect_flag='N'.")

            Case Else
                Return MyBase.ErrorMessage(err)

        End Select
    End Function

    ''' <summary>
    ''' The parameter is ByRef and has the same name as the field, so the field has to be reached
    ''' through Me.Efd. All table lookups happen before any handler is attached.
    ''' </summary>
    Public Overrides Sub AddDataHandlers(ByRef Efd As EarthSoft.EDP.EddFormatDefinition)
        Connection = Efd.package.Connection
        ' Without Me, this line would assign the parameter to itself and leave the field Nothing.
        Me.Efd = Efd

        LabSamples_v1 = Efd.Tables("LabSamples_v1")

        FieldSamples_v1 = Efd.Tables("FieldSamples_v1")

        FieldResults_v1 = Efd.Tables("FieldResults_v1")

        TestResults_v1 = Efd.Tables("TestResults_v1")

        TestResultsQC_v1 = Efd.Tables("TestResultsQC_v1")

        Location_v1 = Efd.Tables("Location_v1")

        Well_v1 = Efd.Tables("Well_v1")

        Result_v1 = Efd.Tables("Result_v1")

        AquiferTest_v1 = Efd.Tables("AquiferTest_v1")

        MonitorReport_v1 = Efd.Tables("MonitorReport_v1")


        ' The handlers fire on later column edits. Each check then runs against the fields that
        ' were set above.
        AddHandler LabSamples_v1.ColumnChanged, AddressOf Me.CheckLabSamples_v1

        AddHandler FieldSamples_v1.ColumnChanged, AddressOf Me.CheckFieldSamples_v1

        AddHandler FieldResults_v1.ColumnChanged, AddressOf Me.CheckFieldResults_v1

        AddHandler TestResults_v1.ColumnChanged, AddressOf Me.CheckTestResults_v1

        AddHandler TestResultsQC_v1.ColumnChanged, AddressOf Me.CheckTestResultsQC_v1

        AddHandler Location_v1.ColumnChanged, AddressOf Me.CheckLocation_v1

        AddHandler Well_v1.ColumnChanged, AddressOf Me.CheckWell_v1

        AddHandler Result_v1.ColumnChanged, AddressOf Me.CheckResult_v1

        AddHandler AquiferTest_v1.ColumnChanged, AddressOf Me.CheckAquiferTest_v1

        AddHandler MonitorReport_v1.ColumnChanged, AddressOf Me.CheckMonitorReport_v1
        ' TestBatch_v1 uses RowChanged rather than ColumnChanged. Its check therefore runs once
        ' per committed row, with all of the row's values present for the batch filter.
        AddHandler Efd.Tables("TestBatch_v1").RowChanged, AddressOf Me.CheckTestBatch_v1


        ' The cast requires TestResults_v1 to be an EddTable, and the relation must exist under
        ' this exact name in the format definition.
        Smp_Trs = CType(TestResults_v1, EddTable).ParentRelations("FK_TestResults_v1_LabSamples_v1")
        Smp_TrsQc = CType(TestResultsQC_v1, EddTable).ParentRelations("FK_TestResultsQC_v1_LabSamples_v1")

        rt_location_param_type = Efd.package.Tables("rt_location_param_type")

        'This data view will be used for referencing ALLOWED_FRACTIONS in RT_MTH_ANL_GROUP_MEMBER table for checking the fraction
        Dim tmp_dv_ERR41 As DataView
        ' ToTable copies the rows that pass the filter. dt_ERR41 is therefore a snapshot, and
        ' later changes to rt_mth_anl_group_member are not seen by it.
        tmp_dv_ERR41 = New DataView(Efd.package.Tables("rt_mth_anl_group_member"))
        tmp_dv_ERR41.RowFilter = "method_analyte_group_code='ALLOWED_FRACTIONS'"
        dt_ERR41 = tmp_dv_ERR41.ToTable("rt_mth_anl_group_member")


    End Sub

    ''' <summary>
    ''' Checks run in the order written. A sample_type_code change, for example, runs ERR19, then
    ''' ERR21, then ERR45.
    ''' </summary>
    Private Sub CheckLabSamples_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "facility_code"
                ERR45(e)

            Case "sys_loc_code"
                ERR19(e)

            Case "sample_type_code"
                ERR19(e)
                ERR21(e)
                ERR45(e)

            Case "parent_sample_code"
                ERR21(e)
                ERR45(e)

            ' A sample_date change matches this case but runs no check here.
            Case "sample_date"

        End Select
    End Sub    'CheckLabSamples_v1

    ''' <summary>
    ''' FieldSamples_v1 uses ERR31 for the sample type and parent pairing, where LabSamples_v1 uses
    ''' ERR21.
    ''' </summary>
    Private Sub CheckFieldSamples_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "sample_type_code"
                ERR31(e)

            Case "parent_sample_code"
                ERR31(e)
                ERR45(e)

            Case "sys_sample_code", "facility_code"
                ERR45(e)
        End Select
    End Sub

    ''' <summary>
    ''' For field results, ERR41 is told to read the fraction column, while both test result tables
    ''' pass total_or_dissolved. ERR43 reruns whenever any of the columns that identify a result
    ''' changes.
    ''' </summary>
    Private Sub CheckFieldResults_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "result_value"
                ERR40(e)

            Case "cas_rn"
                ' The chemical name lookup runs before the cas_rn checks. An edit to chemical_name
                ' instead goes the other way and fills cas_rn.
                PopulateChemicalName(e)
                ERR40(e)
                ERR41(e, "fraction")
                ERR43(e)

            Case "chemical_name"
                PopulateCasRn(e)

            Case "detection_limit_unit"
                ERR46(e)

            Case "fraction"
                ERR41(e, "fraction")
                ERR43(e)

            Case "facility_code"
                ERR43(e)

            Case "sys_sample_code"
                ERR43(e)

            Case "analytic_method"
                ERR43(e)

            Case "quantitation_limit"
                ERR44(e)
                ERR46(e)

        End Select
    End Sub

    ''' <summary>
    ''' All three date columns go to ERR08_09_10 with the changed column's name and the lab sample
    ''' relation, so the same routine checks each date against its sample.
    ''' </summary>
    Private Sub CheckTestResults_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "analysis_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_Trs)

            Case "prep_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_Trs)

            Case "leachate_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_Trs)

            Case "result_value"
                ERR22(e)
                ERR38(e)
                ERR40(e)

            Case "result_unit"
                ERR38(e)

            Case "cas_rn"
                PopulateChemicalName(e)
                ERR40(e)
                ' ERR41 and ERR42 read total_or_dissolved here. ERR42 also takes
                ' lab_anl_method_name.
                ERR41(e, "total_or_dissolved")
                ERR42(e, "total_or_dissolved", "lab_anl_method_name")

            Case "chemical_name"
                PopulateCasRn(e)

            Case "detect_flag"
                ERR22(e)
                ERR32(e)

            Case "detection_limit_unit"
                ERR39(e)

            Case "lab_qualifiers"
                ERR02(e)

            Case "method_detection_limit"
                ERR32(e)
                ERR39(e)
                ERR44(e)

            Case "reportable_result"
                ERR02(e)

            Case "reporting_detection_limit"
                ERR39(e)
                ERR44(e)

            Case "result_type_code"
                ERR22(e)

            Case "total_or_dissolved"
                ERR41(e, "total_or_dissolved")
                ERR42(e, "total_or_dissolved", "lab_anl_method_name")

            ' ERR42 reruns when any of these identifying columns changes, and also on cas_rn and
            ' total_or_dissolved edits.
            Case "facility_code", "sys_sample_code", "lab_anl_method_name", "test_type"
                ERR42(e, "total_or_dissolved", "lab_anl_method_name")

            ' ERR25 reruns whenever any of the six lab columns named in the ERR12 message changes.
            Case "analysis_location", "lab_name_code", "qc_level", "lab_sample_id", "lab_matrix_code", "dilution_factor"
                ERR25(e)

            Case "quantitation_limit"
                ERR39(e)
                ERR44(e)

        End Select
    End Sub

    ''' <summary>
    ''' Runs the same checks as CheckTestResults_v1, but passes Smp_TrsQc so that the date checks
    ''' follow the QC table's own link to LabSamples_v1.
    ''' </summary>
    Private Sub CheckTestResultsQC_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "analysis_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)

            Case "prep_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)

            Case "leachate_date"
                ERR08_09_10(e, e.Column.ColumnName, Smp_TrsQc)

            Case "cas_rn"
                PopulateChemicalName(e)
                ERR40(e)
                ERR41(e, "total_or_dissolved")
                ERR42(e, "total_or_dissolved", "lab_anl_method_name")

            Case "chemical_name"
                PopulateCasRn(e)

            Case "detect_flag"
                ERR22(e)
                ERR32(e)

            Case "detection_limit_unit"
                ERR39(e)

            Case "lab_qualifiers"
                ERR02(e)

            Case "method_detection_limit"
                ERR32(e)
                ERR39(e)
                ERR44(e)

            Case "reportable_result"
                ERR02(e)

            Case "reporting_detection_limit"
                ERR39(e)
                ERR44(e)

            Case "result_type_code"
                ERR22(e)

            Case "result_unit"
                ERR38(e)

            Case "result_value"
                ERR22(e)
                ERR38(e)
                ERR40(e)

            Case "total_or_dissolved"
                ERR41(e, "total_or_dissolved")
                ERR42(e, "total_or_dissolved", "lab_anl_method_name")

            Case "facility_code", "sys_sample_code", "lab_anl_method_name", "test_type"
                ERR42(e, "total_or_dissolved", "lab_anl_method_name")

            Case "quantitation_limit"
                ERR39(e)
                ERR44(e)

            Case "analysis_location", "lab_name_code", "qc_level", "lab_sample_id", "lab_matrix_code", "dilution_factor"
                ERR25(e)
        End Select
    End Sub

    ''' <summary>
    ''' Any datum column edit runs ERR27, and any coordinate column edit runs ERR36.
    ''' </summary>
    Private Sub CheckLocation_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "datum_start_date", "datum_value", "datum_unit", "step_or_linear", "datum_collection_method_code", "datum_desc"
                ERR27(e)

            Case "x_coord", "y_coord", "coord_type_code", "coord_identifier"
                ERR36(e)

        End Select
    End Sub

    ''' <summary>
    ''' Runs the same datum checks as Location_v1, with no coordinate check.
    ''' </summary>
    Private Sub CheckWell_v1(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Select Case e.Column.ColumnName.ToLower
            Case "datum_start_date", "datum_value", "datum_unit", "step_or_linear", "datum_collection_method_code", "datum_desc"
                ERR27(e)

        End Select
    End Sub

    Private Sub CheckTestBatch_v1(ByVal sender As Object, ByVal e As System.Data.DataRowChangeEventArgs)
        ' Each {n} picks the TestBatch_v1 column at ordinal n from ItemArray, so the column order
        ' must match TEST_CRITERIA. Columns 0 and 5 are not used. A row with fewer than seven
        ' values makes Format throw. Apostrophes in the values are doubled so that they stay inside
        ' their quotes.
        Dim values As Object() = e.Row.ItemArray
        ' ItemArray returns a copy, so the escaping below changes only the values used to build
        ' the filter, not the row. A DBNull value becomes an empty string here.
        For index As Integer = 0 To values.Length - 1
            ' For example, O'Neil becomes O''Neil, which the Select filter reads back as O'Neil
            ' inside the quotes.
            values(index) = values(index).ToString.Replace("'", "''")
        Next
        Dim criteria As String = [String].Format(TEST_CRITERIA, values)
        ' A '#' anywhere in the built filter ends the check without adding or removing ERR65, so
        ' the row keeps whatever ERR65 state it already had. Only columns 1 to 4 and 6, or the
        ' constant itself, can introduce a '#'.
        If criteria.IndexOf("#") >= 0 Then
            Return
        End If
        ' ERR65 is cleared if at least one row in either TestResults_v1 or TestResultsQC_v1
        ' matches the batch. Otherwise it is set. A batch with no analysis_date matches no row, as
        ' an empty text value doesn't either.
        If Not e.Row.IsNull("analysis_date") AndAlso (TestResults_v1.Select(criteria).Length > 0 OrElse TestResultsQC_v1.Select(criteria).Length > 0) Then
            ' The ERR65 mark is on the TestBatch_v1 row, not on the matching result rows.
            RemoveError(e.Row, EddErrors.ERR65)
        Else
            AddError(e.Row, EddErrors.ERR65)
        End If
    End Sub

    ''' <summary>
    ''' Filter template used by CheckTestBatch_v1. For example, the values S1, M1, a date, T and
    ''' INITIAL at ordinals 1, 2, 3, 4 and 6 produce sys_sample_code = 'S1' AND lab_anl_method_name
    ''' = 'M1' AND analysis_date = '&lt;date text&gt;' AND total_or_dissolved = 'T' AND test_type =
    ''' 'INITIAL'. Every comparison must match for a result row to count.
    ''' </summary>
    Private Const TEST_CRITERIA As String = "sys_sample_code = '{1}' AND " _
                          + "lab_anl_method_name = '{2}' AND " _
                          + "analysis_date = '{3}' AND " _
                          + "total_or_dissolved = '{4}' AND " _
                          + "test_type = '{6}'"

End Class

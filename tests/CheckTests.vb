''' <summary>
''' PellazaHandler's checks, messages and grid refresh, through a format made from src/Pellaza.xsd.
''' </summary>
Public Class CheckTests

    ''' <summary>
    ''' Each call makes a new HostRun over a fresh PellazaHandler and the format read from
    ''' Pellaza.xsd, running the given SQL inserts. Later asserts therefore see only the rows and
    ''' reference values added in that test.
    ''' </summary>
    Private Shared Function Run(ParamArray ByVal inserts() As String) As HostRun
        Return New HostRun(New PellazaHandler, "Pellaza.xsd", inserts)
    End Function

    <Fact>
    Public Sub LabSamplesNeedALocationAndAParentThatIsHeld()
        Dim host As HostRun = Run()
        ' No sys_loc_code is given, so ERR08 is expected on that column. Setting the cell
        ' afterwards must clear the error, which shows the checks run again on every cell set.
        Dim normal As DataRow = host.Row("LabSamples_v1", "facility_code", "F1", "sys_sample_code", "S1", "sample_type_code", "N")
        Assert.True(host.Has(normal, "sys_loc_code", EddErrors.ERR08))
        normal("sys_loc_code") = "MW-1"
        Assert.Equal("", normal.GetColumnError("sys_loc_code"))

        ' A sample of type FD without a parent_sample_code is expected to get ERR10 on that
        ' column.
        Dim duplicate As DataRow = host.Row("LabSamples_v1", "facility_code", "F1", "sys_sample_code", "S2", "sample_type_code", "FD")
        Assert.True(host.Has(duplicate, "parent_sample_code", EddErrors.ERR10))
        ' S8 is held, but under facility F2 while this row is in F1. Pointing at it must turn
        ' ERR10 into ERR65, so a parent has to be held in the same facility.
        host.Row("LabSamples_v1", "facility_code", "F2", "sys_sample_code", "S8")
        duplicate("parent_sample_code") = "S8"
        Assert.True(host.Has(duplicate, "parent_sample_code", EddErrors.ERR65))
        Assert.False(host.Has(duplicate, "parent_sample_code", EddErrors.ERR10))
        ' #S7 is in F1 but starts with "#", the format's CommentIndicator. Naming it as the parent
        ' is still expected to give ERR65.
        host.Row("LabSamples_v1", "sys_sample_code", "#S7", "facility_code", "F1")
        duplicate("parent_sample_code") = "#S7"
        Assert.True(host.Has(duplicate, "parent_sample_code", EddErrors.ERR65))
        duplicate("parent_sample_code") = "S1"
        Assert.Equal("", duplicate.GetColumnError("parent_sample_code"))
    End Sub

    <Fact>
    Public Sub FieldSamplesNeedAParentWhereTheSampleTypeSaysSo()
        ' The second value of the rt_sample_type row marks FD as a type that needs a parent. A
        ' code such as XX, which has no row there, needs none.
        Dim host As HostRun = Run("INSERT INTO rt_sample_type VALUES ('FD', 'y')")
        Dim row As DataRow = host.Row("FieldSamples_v1", "sample_type_code", "FD")
        Assert.True(host.Has(row, "parent_sample_code", EddErrors.ERR66))
        row("sample_type_code") = "XX"
        Assert.Equal("", row.GetColumnError("parent_sample_code"))
    End Sub

    <Fact>
    Public Sub FieldResultsLookUpNamesAndNeedNumbersOutsideTheExceptions()
        ' Each of the two analytes fills the other column: a cas_rn gives its chemical_name, and a
        ' chemical_name gives its cas_rn.
        Dim host As HostRun = Run("INSERT INTO rt_analyte VALUES ('71-43-2', 'Benzene'), ('FLOW_TEXT', 'Flow')")
        Dim benzene As DataRow = host.Row("FieldResults_v1", "cas_rn", "71-43-2")
        Assert.Equal("Benzene", benzene("chemical_name"))
        Dim flow As DataRow = host.Row("FieldResults_v1", "chemical_name", "Flow")
        Assert.Equal("FLOW_TEXT", flow("cas_rn"))
        ' The same "<5" gets ERR15 for Benzene but no error for FLOW_TEXT, so FLOW_TEXT is
        ' expected to be exempt from the numeric check.
        benzene("result_value") = "<5"
        flow("result_value") = "<5"
        Assert.True(host.Has(benzene, "result_value", EddErrors.ERR15))
        Assert.Equal("", flow.GetColumnError("result_value"))
        benzene("result_value") = "5"
        Assert.Equal("", benzene.GetColumnError("result_value"))
    End Sub

    <Fact>
    Public Sub FieldResultsFlagTheSameChemicalTwice()
        Dim host As HostRun = Run()
        ' Both rows share every one of these cells, so the second is a repeat and gets ERR18 on
        ' both name columns. Changing only fraction clears both, so fraction is part of what is
        ' compared.
        Dim cells As Object() = {"facility_code", "F1", "sys_sample_code", "S1", "analytic_method", "SW8260", "fraction", "T", "cas_rn", "71-43-2"}
        host.Row("FieldResults_v1", cells)
        Dim second As DataRow = host.Row("FieldResults_v1", cells)
        Assert.True(host.Has(second, "cas_rn", EddErrors.ERR18))
        Assert.True(host.Has(second, "chemical_name", EddErrors.ERR18))
        second("fraction") = "D"
        Assert.Equal("", second.GetColumnError("cas_rn"))
        Assert.Equal("", second.GetColumnError("chemical_name"))
    End Sub

    <Fact>
    Public Sub QuantitationLimitsAreRewrittenAndNeedAUnit()
        Dim host As HostRun = Run()
        ' "1e3" is expected back as "1000", and a quantitation limit with no detection_limit_unit
        ' gets ERR66.
        Dim row As DataRow = host.Row("FieldResults_v1", "quantitation_limit", "1e3")
        Assert.Equal("1000", row("quantitation_limit"))
        Assert.True(host.Has(row, "detection_limit_unit", EddErrors.ERR66))
        row("detection_limit_unit") = "ug/L"
        Assert.Equal("", row.GetColumnError("detection_limit_unit"))
        ' "1e30" is expected to stay exactly as typed, flagged with ERR19.
        row("quantitation_limit") = "1e30"
        Assert.Equal("1e30", row("quantitation_limit"))
        Assert.True(host.Has(row, "quantitation_limit", EddErrors.ERR19))
    End Sub

    <Theory>
    <InlineData("TestResults_v1")>
    <InlineData("TestResultsQC_v1")>
    Public Sub LabResultsCheckDatesDetectionsLabColumnsAndQualifiers(ByVal table As String)
        Dim host As HostRun = Run()
        ' VB date literals are month/day/year, so the sample date is March 2. An analysis on March
        ' 1 comes before it and gets ERR09, while March 3 clears the error.
        host.Row("LabSamples_v1", "sys_sample_code", "S1", "sample_date", #3/2/2026#)
        Dim row As DataRow = host.Row(table, "sys_sample_code", "S1", "analysis_date", #3/1/2026#)
        Assert.True(host.Has(row, "analysis_date", EddErrors.ERR09))
        row("analysis_date") = #3/3/2026#
        Assert.Equal("", row.GetColumnError("analysis_date"))

        ' A TRG result flagged as detected but with no result_value gets ERR06. Switching
        ' detect_flag to N clears that error but leaves method_detection_limit flagged with ERR14.
        row("result_type_code") = "TRG"
        row("detect_flag") = "Y"
        Assert.True(host.Has(row, "result_value", EddErrors.ERR06))
        row("detect_flag") = "N"
        Assert.Equal("", row.GetColumnError("result_value"))
        Assert.True(host.Has(row, "method_detection_limit", EddErrors.ERR14))

        ' With a lab_name_code and analysis_location LB, each of the four lab columns must be
        ' filled (ERR11). Location FI drops that rule.
        row("lab_name_code") = "LAB1"
        row("analysis_location") = "LB"
        For Each column As String In {"qc_level", "lab_sample_id", "lab_matrix_code", "dilution_factor"}
            Assert.True(host.Has(row, column, EddErrors.ERR11))
        Next
        Assert.Equal("", row.GetColumnError("lab_name_code"))
        row("analysis_location") = "FI"
        Assert.Equal("", row.GetColumnError("qc_level"))

        ' Qualifier E with reportable_result Yes is expected to give ERR02.
        row("lab_qualifiers") = "E"
        row("reportable_result") = "Yes"
        Assert.True(host.Has(row, "reportable_result", EddErrors.ERR02))
    End Sub

    <Fact>
    Public Sub FractionsFollowTheAllowedFractionsGroup()
        ' The group allows fraction D for 7440-38-2. T fails with ERR16 and "d" passes, so the
        ' fraction comparison ignores case.
        Dim host As HostRun = Run("INSERT INTO rt_mth_anl_group VALUES ('ALLOWED_FRACTIONS')", "INSERT INTO rt_mth_anl_group_member VALUES ('ALLOWED_FRACTIONS', '7440-38-2', 'D')")
        Dim row As DataRow = host.Row("TestResults_v1", "cas_rn", "7440-38-2", "total_or_dissolved", "T")
        Assert.True(host.Has(row, "total_or_dissolved", EddErrors.ERR16))
        row("total_or_dissolved") = "d"
        Assert.Equal("", row.GetColumnError("total_or_dissolved"))
        ' 71-43-2 is not a member of the group, so the existing "d" is flagged. N is expected to
        ' pass for it.
        row("cas_rn") = "71-43-2"
        Assert.True(host.Has(row, "total_or_dissolved", EddErrors.ERR16))
        row("total_or_dissolved") = "N"
        Assert.Equal("", row.GetColumnError("total_or_dissolved"))

        ' With no ALLOWED_FRACTIONS group loaded, even N gets ERR17.
        Dim noGroup As HostRun = Run()
        Assert.True(noGroup.Has(noGroup.Row("TestResults_v1", "cas_rn", "71-43-2", "total_or_dissolved", "N"), "total_or_dissolved", EddErrors.ERR17))
    End Sub

    <Fact>
    Public Sub CoordinatesAndDatumsComeWhole()
        Dim host As HostRun = Run()
        ' An x_coord alone flags the other three coordinate cells with ERR66 and leaves x_coord
        ' itself clear.
        Dim location As DataRow = host.Row("Location_v1", "x_coord", "12.5")
        For Each column As String In {"y_coord", "coord_type_code", "coord_identifier"}
            Assert.True(host.Has(location, column, EddErrors.ERR66))
        Next
        Assert.Equal("", location.GetColumnError("x_coord"))
        For Each table As String In {"Location_v1", "Well_v1"}
            ' In both Location_v1 and Well_v1, a datum_value needs a datum_start_date.
            Dim row As DataRow = host.Row(table, "datum_value", "100")
            Assert.True(host.Has(row, "datum_start_date", EddErrors.ERR66))
            row("datum_start_date") = #1/1/2026#
            Assert.Equal("", row.GetColumnError("datum_start_date"))
        Next
    End Sub

    <Fact>
    Public Sub ValuesNeedTheirUnitsAndReportsTheirNames()
        Dim host As HostRun = Run("INSERT INTO rt_analyte VALUES ('71-43-2', 'Benzene')")
        ' A unit with no value gets ERR66 on result_value. Once both are set the row holds no
        ' errors, and clearing the unit moves ERR66 onto result_unit.
        Dim result As DataRow = host.Row("Result_v1", "result_unit", "ug/L")
        Assert.True(host.Has(result, "result_value", EddErrors.ERR66))
        result("result_value") = "5"
        Assert.False(result.HasErrors)
        result("result_unit") = DBNull.Value
        Assert.True(host.Has(result, "result_unit", EddErrors.ERR66))

        Assert.True(host.Has(host.Row("AquiferTest_v1", "vol", "10"), "vol_unit", EddErrors.ERR66))
        Assert.Equal("Benzene", host.Row("MonitorReport_v1", "cas_rn", "71-43-2")("chemical_name"))
    End Sub

    <Fact>
    Public Sub TestBatchesNeedAMatchingResult()
        Dim host As HostRun = Run()
        ' The batch rows below are added positionally with these same key values. A batch row is
        ' clear only when a result row matches all of them.
        host.Row("TestResultsQC_v1", "sys_sample_code", "S1", "lab_anl_method_name", "SW8260", "analysis_date", #3/2/2026 9:30:00 AM#, "total_or_dissolved", "T", "test_type", "INITIAL")
        Dim batches As DataTable = host.Efd.Tables("TestBatch_v1")
        Assert.Equal("", batches.Rows.Add("F1", "S1", "SW8260", #3/2/2026 9:30:00 AM#, "T", "B1", "INITIAL").RowError)
        ' This row differs from the held result only in fraction (D, not T), so its RowError is
        ' the ERR65 message.
        Dim unmatched As DataRow = batches.Rows.Add("F1", "S1", "SW8260", #3/2/2026 9:30:00 AM#, "D", "B1", "INITIAL")
        Assert.Equal(host.Handler.ErrorMessage(EddErrors.ERR65), unmatched.RowError)
        ' A sample code holding an apostrophe is expected to match its result like any other code.
        host.Row("TestResults_v1", "sys_sample_code", "O'Neil", "lab_anl_method_name", "SW8260", "analysis_date", #3/2/2026 9:30:00 AM#, "total_or_dissolved", "T", "test_type", "INITIAL")
        Assert.Equal("", batches.Rows.Add("F1", "O'Neil", "SW8260", #3/2/2026 9:30:00 AM#, "T", "B1", "INITIAL").RowError)
        ' A batch row with a null analysis_date matches no result and gets ERR65.
        Assert.Equal(host.Handler.ErrorMessage(EddErrors.ERR65), batches.Rows.Add("F1", "O'Neil", "SW8260", DBNull.Value, "T", "B1", "INITIAL").RowError)
    End Sub

    <Fact>
    Public Sub ErrorMessagesTheHandlerDoesNotNameFallThroughToTheHost()
        Dim handler As New PellazaHandler
        ' ERR02 has the handler's own text, while ERR08 comes back as its bare code name.
        Assert.StartsWith("Reportable_result cannot be 'Yes'", handler.ErrorMessage(EddErrors.ERR02))
        Assert.Equal("ERR08", handler.ErrorMessage(EddErrors.ERR08))
    End Sub

    <Fact>
    Public Sub GridEditsRefreshTheDependentCells()
        Dim host As HostRun = Run()
        ' Each edit is expected to refresh exactly these cells, in this order. An edit to Task_v1
        ' refreshes none.
        Assert.Equal({"x_coord", "y_coord", "coord_type_code", "coord_identifier"}, Refresh(host, host.Row("Location_v1", "x_coord", "1"), "x_coord"))
        Assert.Equal({"reportable_result"}, Refresh(host, host.Row("TestResults_v1", "lab_qualifiers", "E"), "lab_qualifiers"))
        Assert.Empty(Refresh(host, host.Row("Task_v1", "task_code", "T1"), "task_code"))
        ' The data logger format is built from its own schema and handler.
        Dim logger As New HostRun(New PellazaDataLoggerHandler, "PellazaDataLogger.xsd")
        Assert.Equal({"groundwater_level_unit"}, Refresh(logger, logger.Row("WaterLevel_v1", "groundwater_level", "12"), "groundwater_level"))
    End Sub

    ''' <summary>
    ''' Hands the handler the grid event of an edited cell, as the host does, and gives the keys of
    ''' the cells that it refreshed.
    ''' </summary>
    Private Shared Function Refresh(ByVal host As HostRun, ByVal row As DataRow, ByVal column As String) As String()
        Dim grid As New GridHost
        ' DefaultView has no sort or filter here, so a row's index in Rows is also its index in
        ' the view.
        Dim view As DataRowView = row.Table.DefaultView(row.Table.Rows.IndexOf(row))
        ' The grid host goes in as the third argument. Each cell that the handler refreshes
        ' through it is recorded in Refreshed.
        host.Handler.Grid_AfterCellUpdate(Nothing, New CellEventArgs(New GridRow(view).Cells(column)), grid)
        ' The keys come back in the order the cells were refreshed, which the asserts above
        ' compare against.
        Return grid.Refreshed.Select(Function(cell) cell.Column.Key).ToArray()
    End Function

End Class

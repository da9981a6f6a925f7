''' <summary>
''' The data jobs of the handlers: pre-sampling templates, test and facility ids and the mapping
''' functions, on a database of the test's own rows.
''' </summary>
Public Class DataJobTests

    ''' <summary>
    ''' Two facility rows, ids 7 and 8 with codes F1 and F2, used both by Planned and by the
    ''' facility-id tests, which expect a lookup by code to return these ids.
    ''' </summary>
    Private Const Facility As String = "INSERT INTO dt_facility (facility_id, facility_code) VALUES (7, 'F1'), (8, 'F2')"

    ''' <summary>
    ''' Facility F1 (id 7) has tasks T1 and T2, F2 (id 8) has a task T1 too; each sample plans the VOC
    ''' group of two analytes. F1 is selected.
    ''' </summary>
    Private Shared Function Planned() As HostRun
        ' Three planned samples are set up so that a single filter can be seen to work. S1 belongs
        ' to facility 7, task T1. S2 is in facility 7 but task T2. S3 uses task code T1 but
        ' belongs to facility 8. Each planned test names the VOC group, which has two member
        ' analytes, so every chosen sample should give two result rows.
        Dim host As New HostRun(New PellazaHandler, "Pellaza.xsd", Facility,
            "INSERT INTO rt_analyte VALUES ('71-43-2', 'Benzene'), ('108-88-3', 'Toluene')",
            "INSERT INTO rt_mth_anl_group_member VALUES ('VOC', '71-43-2', NULL), ('VOC', '108-88-3', NULL)",
            "INSERT INTO dt_sample_plan_contract_method VALUES (1, 'SW8260', 'HCl', 'LAB1')",
            "INSERT INTO dt_planned_sample VALUES (7, 1, 'S1', 'One', 'WG', 'N', 'Well', '2026-03-01 10:15:00', 'MW-1', 'JD', 'ACME', 'T1'), (7, 2, 'S2', 'Two', 'WG', 'N', 'Well', '2026-03-01 11:00:00', 'MW-2', 'JD', 'ACME', 'T2'), (8, 3, 'S3', 'Three', 'WG', 'N', 'Well', '2026-03-01 11:00:00', 'MW-3', 'JD', 'ACME', 'T1')",
            "INSERT INTO dt_planned_test VALUES (7, 1, 1, 'VOC'), (7, 2, 1, 'VOC'), (8, 3, 1, 'VOC')",
            "INSERT INTO dt_task VALUES (7, 'T1', 'Spring'), (7, 'T2', 'Summer'), (8, 'T1', 'Spring')",
            "INSERT INTO dt_location VALUES (7, 'MW-1'), (7, 'MW-2'), (8, 'MW-3')",
            "INSERT INTO dt_lithology VALUES ('MW-1', 0, 5), ('MW-2', 0, 5), ('MW-3', 0, 5)")
        ' The expectations below rest on F1 being the selected facility, because S3 shares task
        ' code T1 and is told apart only by its facility id 8.
        host.Connection.SelectedFacility = New Facility With {.Id = 7, .Code = "F1"}
        Return host
    End Function

    ''' <summary>
    ''' Returns one column of a format table as strings in sorted order, so asserts do not depend on
    ''' row order. For example, "108-88-3" sorts before "71-43-2" because '1' sorts before '7'.
    ''' </summary>
    Private Shared Function Values(ByVal host As HostRun, ByVal table As String, ByVal column As String) As String()
        Return host.Efd.Tables(table).Rows.Cast(Of DataRow).Select(Function(row) row(column).ToString).OrderBy(Function(value) value).ToArray()
    End Function

    <Fact>
    Public Sub PreSamplingTemplatesHoldThePlannedRowsOfTheFacilitysTask()
        Dim field As HostRun = Planned()
        ' The returned name is built from the task, the template kind, the facility code and the
        ' format name. Only S1 passes both the task and the facility filter, and its two VOC
        ' analytes become two field results.
        Assert.Equal("T1_field.F1.Pellaza", field.Handler.PopulatePreSamplingEdd(field.Efd, field.Package, "T1", "field"))
        Assert.Equal({"S1"}, Values(field, "FieldSamples_v1", "sys_sample_code"))
        Assert.Equal({"108-88-3", "71-43-2"}, Values(field, "FieldResults_v1", "cas_rn"))
        Assert.Equal({"7"}, Values(field, "Task_v1", "facility_id"))
        ' Each location-based table should hold only MW-1, the location of S1. MW-2 belongs to the
        ' T2 sample and MW-3 to facility 8.
        For Each table As String In {"Location_v1", "Well_v1", "Lithology_v1"}
            Assert.Equal({"MW-1"}, Values(field, table, "sys_loc_code"))
        Next
        Assert.Equal({"F1"}, Values(field, "Facility_v1", "facility_code"))

        ' A second Planned host keeps the field run's rows out of this format, so the empty
        ' FieldSamples_v1 check at the end means the lab template itself wrote no field samples.
        Dim lab As HostRun = Planned()
        Assert.Equal("T1_lab.F1.Pellaza", lab.Handler.PopulatePreSamplingEdd(lab.Efd, lab.Package, "T1", "lab"))
        Assert.Equal({"S1"}, Values(lab, "LabSamples_v1", "sys_sample_code"))
        Assert.Equal({"108-88-3", "71-43-2"}, Values(lab, "TestResults_v1", "cas_rn"))
        ' Every lab result row is expected to carry the analysis location LB.
        Assert.Equal({"LB"}, Values(lab, "TestResults_v1", "analysis_location").Distinct())
        ' LAB1 appears only in the contract-method row, so lab_name_code must be taken from the
        ' sample plan's contract method.
        Assert.Equal({"LAB1"}, Values(lab, "TestResults_v1", "lab_name_code").Distinct())
        Assert.Empty(Values(lab, "FieldSamples_v1", "sys_sample_code"))
    End Sub

    <Fact>
    Public Sub GetTestIdMatchesSampleMethodMinuteFractionAndTestType()
        ' Sample 100 is S1. Tests 500 and 501 share a method and minute and differ only in
        ' fraction and test type. Test 502 is a field test at another time with fraction N.
        Dim host As New HostRun(New PellazaHandler, "Pellaza.xsd", "INSERT INTO dt_sample VALUES (100, 7, 'S1')",
            "INSERT INTO dt_test VALUES (500, 100, 'SW8260', '2026-03-02 09:30:00', 'T', 'INITIAL'), (501, 100, 'SW8260', '2026-03-02 09:30:00', 'D', 'REEXTRACT'), (502, 100, 'FIELD', '2026-03-01 10:15:00', 'N', 'INITIAL')")
        Dim handler As PellazaHandler = host.Handler
        Dim target As DataRow = host.Package.Tables("dt_test").NewRow()
        ' The seconds are dropped before comparing: 9:30:52 matches the stored 9:30:00. Fraction T
        ' and test type INITIAL then pick 500 over 501.
        Assert.Equal(500, handler.GetTestId(host.Row("TestResults_v1", "sys_sample_code", "S1", "lab_anl_method_name", "SW8260", "analysis_date", #3/2/2026 9:30:52 AM#, "total_or_dissolved", "T", "test_type", "INITIAL"), target))
        Assert.Equal(501, handler.GetTestId(host.Row("Result_v1", "sys_sample_code", "S1", "analytic_method", "SW8260", "analysis_date", #3/2/2026 9:30:00 AM#, "fraction", "D", "test_type", "REEXTRACT"), target))
        ' Field results match through result_date and fraction, with no test type given. Here
        ' 10:15:20 truncates to the stored 10:15.
        Assert.Equal(502, handler.GetTestId(host.Row("FieldResults_v1", "sys_sample_code", "S1", "analytic_method", "FIELD", "result_date", #3/1/2026 10:15:20 AM#, "fraction", "N"), target))
        ' At 9:31 the minute differs, so no test matches and -1 comes back.
        Assert.Equal(-1, handler.GetTestId(host.Row("Result_v1", "sys_sample_code", "S1", "analytic_method", "SW8260", "analysis_date", #3/2/2026 9:31:00 AM#, "fraction", "D", "test_type", "REEXTRACT"), target))
        ' S2 has no dt_sample row, so the lookup fails with -1 even though method, fraction and
        ' type would match.
        Assert.Equal(-1, handler.GetTestId(host.Row("Result_v1", "sys_sample_code", "S2", "analytic_method", "SW8260", "fraction", "D", "test_type", "REEXTRACT"), target))
        ' With no analysis date the date is not compared, and method, fraction and type alone
        ' still find 501.
        Assert.Equal(501, handler.GetTestId(host.Row("Result_v1", "sys_sample_code", "S1", "analytic_method", "SW8260", "fraction", "D", "test_type", "REEXTRACT"), target))
    End Sub

    <Fact>
    Public Sub FacilityIdsComeFromDtFacility()
        Dim host As New HostRun(New PellazaHandler, "Pellaza.xsd", Facility)
        Dim handler As PellazaHandler = host.Handler
        Assert.Equal(7, handler.GetFacilityId(host.Row("Facility_v1", "facility_code", "F1")))
        ' An unknown code gives Integer.MinValue rather than a new id.
        Assert.Equal(Integer.MinValue, handler.GetFacilityId(host.Row("Facility_v1", "facility_code", "F9")))

        Dim logger As New HostRun(New PellazaDataLoggerHandler, "PellazaDataLogger.xsd", Facility)
        Dim loggerHandler As PellazaDataLoggerHandler = logger.Handler
        ' The logger handler's overload takes a second argument, passed Nothing here, and finds F2
        ' as id 8.
        Assert.Equal(8, loggerHandler.GetFacilityId(logger.Row("WaterLevel_v1", "facility_code", "F2"), Nothing))
        Assert.Equal(Integer.MinValue, loggerHandler.GetFacilityId(logger.Row("WaterLevel_v1", "facility_code", "F9"), Nothing))
    End Sub

    <Fact>
    Public Sub FacilityHandlerLooksInThePackageThenTheDatabaseThenMakesAnId()
        Dim host As New HostRun(New PellazaFacilityHandler, "Pellaza.xsd", Facility)
        Dim handler As PellazaFacilityHandler = host.Handler
        Dim facilities As DataTable = host.Package.Tables("dt_facility")
        ' Clearing the package table leaves only F5 there, so the F1 lookup below can only succeed
        ' through the database.
        facilities.Clear()
        facilities.Rows.Add(55, "F5")
        Assert.Equal(55, handler.GetFacilityId(host.Row("Facility_v1", "facility_code", "F5"), Nothing))
        Assert.Equal(7, handler.GetFacilityId(host.Row("Facility_v1", "facility_code", "F1"), Nothing))
        ' F9 is in neither the package nor the database, so a new id is made. The next line shows
        ' it came from the connection's Default id sequence.
        Assert.Equal(1, handler.GetFacilityId(host.Row("Facility_v1", "facility_code", "F9"), Nothing))
        Assert.Equal(1, host.Connection.CurrentId(Connection.Ids.Default))
        ' For a MonitorReport_v1 row an unknown code gives Int32.MinValue and no id is made.
        Assert.Equal(Int32.MinValue, handler.GetFacilityId(host.Row("MonitorReport_v1", "facility_code", "F9"), Nothing))
    End Sub

    <Fact>
    Public Sub MappingFunctionsPickTheirValues()
        ' No rows are inserted, because these functions read only the row they are given.
        Dim host As New HostRun(New PellazaHandler, "Pellaza.xsd")
        Dim handler As PellazaHandler = host.Handler
        Assert.Equal("0.5", handler.GetRDL(host.Row("TestResults_v1", "method_detection_limit", "0.5")))
        Assert.Equal("1", handler.GetRDL(host.Row("TestResults_v1", "reporting_detection_limit", "1", "method_detection_limit", "0.5")))
        ' Permit and monitor numbers are upper-cased ("ab12" to "AB12", "m1" to "M1"), the report
        ' type is kept as given, and the effective date is written as two-digit month, two-digit
        ' day and four-digit year, all joined by underscores.
        Assert.Equal("AB12_M1_Dmr_03052026", handler.GetReportCode(host.Row("MonitorReport_v1", "permit_number", "ab12", "monitor_number", "m1", "report_type", "Dmr", "effective_date", #3/5/2026#)))
        Assert.Equal("Y", handler.GetDryIndicator(host.Row("MonitorReport_v1", "dry_or_flowing", "dry")))
        Assert.Equal("N", handler.GetDryIndicator(host.Row("MonitorReport_v1", "dry_or_flowing", "Flowing")))
        ' Matching ignores case ("dry" gives Y, "Flowing" gives N), and any other text gives
        ' DBNull.
        Assert.Equal(DBNull.Value, handler.GetDryIndicator(host.Row("MonitorReport_v1", "dry_or_flowing", "wet")))
        ' An empty DMR description falls back to the chemical name. The next line shows a
        ' non-empty one is kept.
        Assert.Equal("Benzene", handler.GetParamDesc(host.Row("MonitorReport_v1", "parameter_description_dmr", "", "chemical_name", "Benzene")))
        Assert.Equal("Benzene, total", handler.GetParamDesc(host.Row("MonitorReport_v1", "parameter_description_dmr", "Benzene, total", "chemical_name", "Benzene")))
    End Sub

    <Fact>
    Public Sub MappingFunctionsFillTheTargetRow()
        Dim host As New HostRun(New PellazaHandler, "Pellaza.xsd")
        Dim handler As PellazaHandler = host.Handler
        Dim result As DataRow = host.Package.Tables("dt_result").NewRow()
        ' A numeric result value is also written to result_numeric.
        Assert.Equal("12.5", handler.GetResultValue(host.Row("Result_v1", "result_value", "12.5"), result))
        Assert.Equal(12.5, CDbl(result("result_numeric")))
        Assert.Equal("<5", handler.GetResultValue(host.Row("Result_v1", "result_value", "<5"), result))
        ' "<5" is returned as text and does not overwrite result_numeric, so the 12.5 from the
        ' reused row stays.
        Assert.Equal(12.5, CDbl(result("result_numeric")))
        Dim equipment As DataRow = host.Package.Tables("dt_equipment").NewRow()
        ' SIZE goes into EQUIP_SIZE and the remark is returned, giving an empty string when there
        ' is none.
        Assert.Equal("", handler.dt_equipment_size(host.Row("Equipment_v1", "SIZE", "2 in"), equipment))
        Assert.Equal("2 in", equipment("EQUIP_SIZE"))
        Assert.Equal("new", handler.dt_equipment_size(host.Row("Equipment_v1", "SIZE", "4 in", "remark", "new"), equipment))
        Assert.Equal("4 in", equipment("EQUIP_SIZE"))

        Dim atterberg As DataRow = host.Package.Tables("dt_atterberg").NewRow()
        ' Advancing the SampleId sequence to 1 lets the next assert see that GetLiquidLimit stores
        ' the current sample id.
        host.Connection.NewId(Connection.Ids.SampleId)
        Assert.Equal("45", handler.GetLiquidLimit(host.Row("Geotech_v1", "geo_sample_code", "G1", "liquid_limit", "45"), atterberg))
        Assert.Equal(1, CInt(atterberg("sample_id")))
        ' Without a liquid limit, DBNull is returned.
        Assert.Equal(Of Object)(DBNull.Value, handler.GetLiquidLimit(host.Row("Geotech_v1", "geo_sample_code", "G2"), atterberg))
        Assert.Equal("7440-38-2", handler.Populate_lnapl_analyte_detail(host.Row("Well_v1", "lnapl_cas_rn", "7440-38-2"), host.Package.Tables("rt_analyte_detail").NewRow()))
        ' The analyte-detail table's first row is expected to hold only the CAS number and "R" as
        ' non-null values.
        Assert.Equal({"7440-38-2", "R"}, host.Package.Tables("rt_analyte_detail").Rows(0).ItemArray.Where(Function(value) Not TypeOf value Is DBNull))
    End Sub

    <Fact>
    Public Sub PopulateFunctionsAskForTheColumnsThatDecide()
        Dim host As New HostRun(New PellazaHandler, "Pellaza.xsd")
        Dim handler As PellazaHandler = host.Handler
        Assert.False(handler.Populate_dt_coordinate(host.Row("Location_v1", "coord_type_code", "LL")))
        ' A coordinate row is wanted only once coord_identifier accompanies the coordinate type.
        Assert.True(handler.Populate_dt_coordinate(host.Row("Location_v1", "coord_type_code", "LL", "coord_identifier", "GPS")))
        Assert.True(handler.Populate_dt_well(host.Row("Well_v1", "top_casing_elev", "101.2")))
        Assert.False(handler.Populate_dt_well(host.Row("Well_v1")))
        Assert.False(handler.NeedFieldSample(host.Row("LabSamples_v1", "chain_of_custody", "C1")))
        ' Chain of custody alone does not call for a field sample, but adding a sampler does.
        Assert.True(handler.NeedFieldSample(host.Row("LabSamples_v1", "chain_of_custody", "C1", "sampler", "JD")))
        Assert.True(handler.Populate_dt_atterberg(host.Row("Geotech_v1", "geo_sample_code", "G1")))
        Assert.True(handler.Populate_dt_measure_datum(host.Row("Location_v1", "datum_start_date", #1/1/2026#)))
        Assert.False(handler.Populate_dt_sdg(host.Row("LabSamples_v1")))

        Dim logger As New HostRun(New PellazaDataLoggerHandler, "PellazaDataLogger.xsd")
        Assert.True(CType(logger.Handler, PellazaDataLoggerHandler).Populate_dt_task(logger.Row("WaterLevel_v1", "task_code", "T1")))
    End Sub

End Class

''' <summary>
''' PellazaDataLoggerHandler's Open and open dialog, through a format made from
''' src/PellazaDataLogger.xsd.
''' </summary>
Public Class LoggerTests

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test gets its own database and format
    ''' tables.
    ''' </summary>
    Private ReadOnly Host As New HostRun(New PellazaDataLoggerHandler, "PellazaDataLogger.xsd")

    ''' <summary>
    ''' The extension is appended to the temporary name so that Open sees .pdl.txt or .csv. The
    ''' tests expect tab splitting for the first and comma splitting for the second.
    ''' </summary>
    Private Shared Function Written(ByVal extension As String, ParamArray ByVal lines() As String) As String
        Dim fileName As String = Path.GetTempFileName() & extension
        File.WriteAllLines(fileName, lines)
        Return fileName
    End Function

    <Fact>
    Public Sub LoggerFileFillsTheTemplateWaterLevelsAndResults()
        ' A title line comes before the header. The first day has depth and temperature, and the
        ' second has flow and temperature but no depth.
        Dim fileName As String = Written(".pdl.txt", "Logger export",
            String.Join(vbTab, "facility_code", "location_code", "date", "time", "julian_date", "Groundwater_DTW_(BGS)", "Groundwater_DTW_(BGS)_Units", "Discharge_Flow", "Water_Temp", "Water_Temp_Units"),
            String.Join(vbTab, "F1", "MW-1", "2026-03-01", "13:45", "60", "12.3", "ft", "", "11.2", "deg C"),
            String.Join(vbTab, "F1", "MW-1", "2026-03-02", "08:00", "61", "", "", "4.5", "10.9", "deg C"))
        Assert.True(Host.Handler.Open(fileName, Host.Efd))
        ' Opening with FileShare.None would throw if Open still held the file, so this checks that
        ' the file was released.
        File.Open(fileName, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Dispose()
        Assert.Equal(2, Host.Efd.Tables("Template_v1").Rows.Count)
        Assert.Equal("12.3", Host.Efd.Tables("Template_v1").Rows(0)("groundwater_dtw_(bgs)"))

        Dim level As DataRow = Host.Efd.Tables("WaterLevel_v1").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"12.3", "ft", "MW-1"}, {level("water_level_depth"), level("depth_unit"), level("sys_loc_code")})
        Assert.Equal(#3/1/2026 1:45:00 PM#, level("measurement_date"))

        Dim results As DataRow() = Host.Efd.Tables("LoggerResults_v1").Select("", "result_date, cas_rn")
        ' Sorted by date then CAS number. The first day gives only temperature because its flow is
        ' empty and depth goes to WaterLevel_v1. The second day gives FLOW, then TEMP_FIELD.
        Assert.Equal({"TEMP_FIELD", "FLOW", "TEMP_FIELD"}, results.Select(Function(row) row("cas_rn")))
        Assert.Equal({"Discharge Flow", "4.5"}, {results(1)("chemical_name"), results(1)("result_value")})
        Assert.Equal(#3/2/2026 8:00:00 AM#, results(1)("result_date"))
        ' The sample code is the location, an underscore and the date's culture-dependent default
        ' string.
        Assert.Equal("MW-1_" & #3/2/2026 8:00:00 AM#.ToString(), results(1)("sys_sample_code"))
    End Sub

    <Fact>
    Public Sub LoggerFileWithoutAHeaderLoadsNothing()
        ' The single line is taken as no header, so Open fails and nothing is loaded.
        Assert.False(Host.Handler.Open(Written(".pdl.txt", String.Join(vbTab, "F1", "MW-1", "2026-03-01", "13:45", "60", "12.3")), Host.Efd))
        Assert.Equal(0, Host.Efd.Tables("Template_v1").Rows.Count)
    End Sub

    <Fact>
    Public Sub CsvFilesAreSplitOnCommas()
        ' The third argument names the target table. The quoted comma stays inside "MW-1, east".
        Assert.True(Host.Handler.Open(Written(".csv", "facility_code,sys_loc_code,groundwater_level", "F1,""MW-1, east"",12"), Host.Efd, "WaterLevel_v1"))
        Assert.Equal({"F1", "MW-1, east", "12"}, Host.Efd.Tables("WaterLevel_v1").Rows(0).ItemArray.Where(Function(value) Not TypeOf value Is DBNull))
    End Sub

    <Fact>
    Public Sub OpenDialogIsTitledAfterTheFormat()
        Using dialog As New OpenFileDialog
            Host.Handler.SetupOpenFileDialog(dialog, Host.Efd.Name)
            Assert.Equal("Select PellazaDataLogger Data File", dialog.Title)
        End Using
    End Sub

End Class

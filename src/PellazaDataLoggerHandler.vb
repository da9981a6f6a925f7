' Loads and checks data-logger EDDs for a custom EDP format. Open picks a loader by file extension
' and sends ".pdl.txt" files to OpenLogger. OpenLogger splits each tab-delimited logger line into
' one template row, an optional water-level row and up to five logger result rows, built with
' AddBasicInfo and ParseLine. AddDataHandlers must run first, because it stores the format
' definition that GetFacilityId queries through and attaches the column-change handlers. Grid cell
' edits are routed by table name to refresh helpers that re-run the grid update on the paired
' value or unit cell.
Imports EarthSoft.Common.Utilities
Imports EarthSoft.EDP
Imports EarthSoft.EDP.IO

''' <summary>
''' Data Handler for the Pellaza Data
''' </summary>
''' <remarks></remarks>
Public Class PellazaDataLoggerHandler : Inherits EddCustomHandler

    ''' <summary>
    ''' Set by AddDataHandlers; GetFacilityId reads its package connection, so a lookup made before
    ''' AddDataHandlers runs fails and returns Integer.MinValue.
    ''' </summary>
    Dim Efd As EddFormatDefinition
    ''' <summary>
    ''' References to the format's tables, kept so their ColumnChanged events stay hooked to the
    ''' check routines below.
    ''' </summary>
    Dim WaterLevel_v1 As DataTable
    Dim DataLogger_v1 As DataTable
    ''' <summary>
    ''' Untyped, late-bound reference to the last dialog passed to SetupOpenFileDialog.
    ''' </summary>
    Dim _OpenDialog
    ''' <summary>
    ''' Looks both tables up by exact name, so the format definition must contain WaterLevel_v1 and
    ''' DataLogger_v1.
    ''' </summary>
    Public Overrides Sub AddDataHandlers(ByRef Efd As EarthSoft.EDP.EddFormatDefinition)
        Me.Efd = Efd
        WaterLevel_v1 = Efd.Tables("WaterLevel_v1")
        DataLogger_v1 = Efd.Tables("DataLogger_v1")
        AddHandler WaterLevel_v1.ColumnChanged, AddressOf CheckWaterLevel_v1
        AddHandler DataLogger_v1.ColumnChanged, AddressOf CheckDataLogger_v1
    End Sub

    ''' <summary>
    ''' returns an error message for a given error... otherwise return value is false
    ''' </summary>
    ''' <param name="err">string to return as a custom error... false if there is NO error</param>
    ''' <remarks>return empty string if there is NO error AND no warning.</remarks>
    Public Overrides Function ErrorMessage(ByVal err As EddErrors) As String
        ' Every code falls to Case Else, so the base class supplies each message; a specific case
        ' placed before Case Else would override it for that code.
        Select Case err
            Case Else

        End Select
        Return MyBase.ErrorMessage(err)
    End Function

    Private Sub CheckWaterLevel_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        ' Column names are lowercased before matching, so any case labels added here must be
        ' written in lowercase.
        Select Case e.Column.ColumnName.ToLower
            Case Else
        End Select
    End Sub

    Private Sub CheckDataLogger_v1(ByVal sender As Object, ByVal e As DataColumnChangeEventArgs)
        ' The same lowercase matching rule applies to column changes in DataLogger_v1.
        Select Case e.Column.ColumnName.ToLower
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Executed after EDP Grid updates a cell ... casefold fieldnames and refresh standard stuff
    ''' </summary>
    ''' <param name="e"></param>
    ''' <param name="edp"></param>
    ''' <remarks></remarks>
    Public Overrides Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        Try
            ' The table name comes from the DataRowView bound to the edited grid row, reached
            ' through late binding on e; any exception here, such as a row not bound to a
            ' DataRowView, is caught and ignored so the grid edit itself is not interrupted.
            Dim table As String = CType(e.cell.row.listObject, DataRowView).DataView.Table.TableName
            Select Case table
                Case "WaterLevel_v1"
                    WaterLevel_Refresh(sender, e, edp)
                Case "DataLogger_v1"
                    DataLogger_Refresh(sender, e, edp)
            End Select
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' When a value cell or its unit cell changes, the grid update is re-run on the partner cell in
    ''' the same row so checks that depend on both are refreshed; for example, editing
    ''' groundwater_level re-runs the update for groundwater_level_unit. Other columns do nothing.
    ''' </summary>
    Private Sub WaterLevel_Refresh(ByVal sender, ByVal e, ByVal edp)
        Select Case e.Cell.Column.Key.ToLower
            Case "groundwater_level" : edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("groundwater_level_unit"))
            Case "groundwater_level_unit" : edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("groundwater_level"))
        End Select
    End Sub
    ''' <summary>
    ''' Applies the same pairing to four value/unit pairs of DataLogger_v1; each edit triggers
    ''' exactly one partner refresh, and keys are compared in lowercase.
    ''' </summary>
    Private Sub DataLogger_Refresh(ByVal sender, ByVal e, ByVal edp)
        Select Case e.Cell.Column.Key.ToLower
            Case "discharge_flow" : edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("discharge_flow_unit"))
            Case "discharge_flow_unit" : edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("discharge_flow"))
            Case "water_temp" : edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("water_temp_unit"))
            Case "water_temp_unit" : edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("water_temp"))
            Case "air_temp" : edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("air_temp_unit"))
            Case "air_temp_unit" : edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("air_temp"))
            Case "conductivity" : edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("conductivity_unit"))
            Case "conductivity_unit" : edp.AfterCellUpdate(sender, e.Cell.Row.Cells.Item("conductivity"))
        End Select
    End Sub

    ''' <summary>
    ''' Queries dt_facility for the facility_id matching the row's facility_code; Integer.MinValue
    ''' means no match or a failure.
    ''' </summary>
    Public Function GetFacilityId(ByVal eddrow As DataRow, ByVal targetRow As DataRow) As Integer
        Dim facilityId As Integer = Integer.MinValue
        Try
            Dim facilityCode As String = eddrow("facility_code").ToString
            Dim temp As DataSet = New DataSet
            ' Single quotes are doubled so the code stays inside the SQL literal; a code A'B is
            ' sent as 'A''B'.
            Dim selectStatement As String = String.Format("select facility_id from dt_facility where facility_code = '{0}'", facilityCode.Replace("'", "''"))
            Efd.package.Connection.Fill(temp, "facilityId", selectStatement)

            ' If several facilities share a code, only the first returned row is used.
            If temp.Tables("facilityId").Rows.Count > 0 Then
                facilityId = temp.Tables("facilityId").Rows(0).Item(0)
            End If

        Catch ex As Exception
            ' Any failure, such as a missing facility_code column or no connection, returns the
            ' same value as no match, so callers cannot tell the two apart.
            facilityId = Integer.MinValue
        End Try
        Return facilityId
    End Function


    Public Function Populate_dt_task(ByVal eddRow As DataRow) As Boolean
        ' True exactly when task_code holds a non-null value.
        Return (eddRow.IsNull("task_code") = False)
    End Function

    ''' <summary>
    ''' A null date returns Date.MinValue; otherwise seconds and fractions are dropped, so
    ''' 10:15:42.7 becomes 10:15:00 on the same day.
    ''' </summary>
    Public Function GetSmallMeasurementDate(ByVal eddRow As DataRow) As Date
        If eddRow.IsNull("measurement_date") Then
            Return Date.MinValue
        End If
        Dim inDate As Date = eddRow("measurement_date")
        Return New Date(inDate.Year, inDate.Month, inDate.Day, inDate.Hour, inDate.Minute, 0)
    End Function

    ''' <summary>
    ''' Same minute truncation as GetSmallMeasurementDate, applied to result_date.
    ''' </summary>
    Public Function GetSmallResultDate(ByVal eddRow As DataRow) As Date
        If eddRow.IsNull("result_date") Then
            Return Date.MinValue
        End If
        Dim inDate As Date = eddRow("result_date")
        Return New Date(inDate.Year, inDate.Month, inDate.Day, inDate.Hour, inDate.Minute, 0)
    End Function
    Public Overrides Sub SetupOpenFileDialog(ByVal dialog As Object, ByVal FormatName As String)
        ' Members are set through late binding; a FormatName of Logger gives the title "Select
        ' Logger Data File".
        dialog.Title = String.Format("Select {0} Data File", FormatName)
        dialog.FilterIndex = 0
        dialog.Multiselect = False
        _OpenDialog = dialog
    End Sub

    ''' <summary>
    ''' Chooses a loader from the lowercase extension and returns that loader's result; ActiveTable
    ''' is used only by the CSV and plain-text paths.
    ''' </summary>
    Public Overrides Function Open(ByVal filename As String, ByRef Efd As EarthSoft.EDP.EddFormatDefinition, Optional ByVal ActiveTable As String = "") As Boolean
        Dim retVal As Boolean = False
        Select Case System.IO.Path.GetExtension(filename).ToLower
            Case ".xls" : retVal = IO.ExcelFile.LoadWorkbook(filename, Efd)
            Case ".xml" : retVal = IO.XmlFile.LoadFile(filename, Efd)
            ' CSV files load into the single table named by ActiveTable, using a comma separator
            ' and a double-quote qualifier.
            Case ".csv" : retVal = IO.TextFile.LoadFile(filename, Efd.GetTable(ActiveTable), ","c, """"c)
            Case ".zip", ".edd" : retVal = IO.ZipFile.LoadFile(filename, Efd)
            Case ".mdb" : retVal = IO.MdbFile.LoadDatabase(filename, Efd)

            Case Else
                ' GetExtension of "site.pdl.txt" returns ".txt", so such files reach Case Else and
                ' are recognized by the double extension here; the Using block closes the stream
                ' after OpenLogger returns.
                If filename.Contains(".pdl.txt") Then 'necessary here to open three EDDs from one file
                    Using stream As New System.IO.FileStream(filename, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                        retVal = Me.OpenLogger(filename, stream, Efd)
                    End Using
                Else
                    ' Any other extension is loaded as text into the active table with
                    ' TextFile.LoadFile's default settings.
                    retVal = IO.TextFile.LoadFile(filename, Efd.GetTable(ActiveTable))
                End If
        End Select
        Return retVal
    End Function

    ''' <summary>
    ''' Reads a tab-delimited logger file and fills Template_v1, WaterLevel_v1 and LoggerResults_v1.
    ''' It returns True only if at least one water-level or result row was added; template rows
    ''' alone do not count.
    ''' </summary>
    Public Function OpenLogger(ByVal filename As String, ByVal fileStream As System.IO.Stream, ByRef Efd As EddFormatDefinition) As Boolean
        Dim count As Integer = 0
        Dim defaultLocationCode As String = String.Empty
        Dim table As EddTable = Efd.Tables("Template_v1")
        Dim waterLevelTable As EddTable = Efd.Tables("WaterLevel_v1")
        Dim resultsTable As EddTable = Efd.Tables("LoggerResults_v1")

        Dim reader As System.IO.StreamReader
        Dim headerRow As Object()

        ' Each InitializeLoad is paired with a FinalizeLoad in the Finally block, so all three
        ' tables are finalized even when loading is cancelled or fails.
        waterLevelTable.InitializeLoad()
        resultsTable.InitializeLoad()
        table.InitializeLoad()

        ' Decodes with the system default encoding; the stream belongs to the caller, which closes
        ' it.
        reader = New System.IO.StreamReader(fileStream, System.Text.Encoding.Default)
        Try

            headerRow = Nothing
            ' Peek returns -1 at end of stream, so the loop reads every remaining line.
            While reader.Peek > -1
                Dim dataRow As Object() = ParseLine(reader.ReadLine)
                ' Lines before the header are skipped; the header is the first line whose first
                ' field equals facility_code in any letter case.
                If headerRow Is Nothing Then
                    If dataRow(0).ToString.ToLower = "facility_code" Then
                        headerRow = dataRow
                    End If
                Else
                    ' The first five fields are fixed by position: facility code, location code,
                    ' date, time and Julian date. Later fields are interpreted by the header name
                    ' in the same position.
                    Dim info As DataRow = table.NewRow
                    info.Item("facility_code") = dataRow(0)
                    info.Item("location_code") = dataRow(1)
                    info.Item("date") = dataRow(2)
                    info.Item("time") = dataRow(3)
                    info.Item("julian_date") = dataRow(4)

                    Dim waterLevel As DataRow = Nothing
                    Dim streamStage As DataRow = Nothing
                    Dim dischargeFlow As DataRow = Nothing
                    Dim waterTemp As DataRow = Nothing
                    Dim airTemp As DataRow = Nothing
                    Dim conductivity As DataRow = Nothing

                    ' Each measurement's row is created lazily the first time any of its columns
                    ' holds a non-DBNull value, so a measurement whose columns are all empty on a
                    ' line produces no row. For example, a line with only Air_Temp and
                    ' Air_Temp_Units filled yields one LoggerResults_v1 row and adds 1 to count.
                    For ind As Integer = 5 To dataRow.Length - 1
                        If dataRow(ind) IsNot DBNull.Value Then
                            ' Header names are compared in lowercase against lowercased literals;
                            ' headers that match no case are ignored.
                            Select Case headerRow(ind).ToString.ToLower
                                Case "Groundwater_DTW_(BGS)".ToLower
                                    If waterLevel Is Nothing Then
                                        waterLevel = AddBasicInfo(waterLevelTable, dataRow, "ground")
                                    End If
                                    waterLevel.Item("water_level_depth") = dataRow(ind)
                                    info.Item("groundwater_dtw_(bgs)") = dataRow(ind)
                                Case "Groundwater_DTW_(BGS)_Units".ToLower
                                    If waterLevel Is Nothing Then
                                        waterLevel = AddBasicInfo(waterLevelTable, dataRow, "ground")
                                    End If
                                    waterLevel.Item("depth_unit") = dataRow(ind)
                                    info.Item("groundwater_dtw_(bgs)_units") = dataRow(ind)
                                Case "Groundwater_Table_Level_Instrument".ToLower
                                    If waterLevel Is Nothing Then
                                        waterLevel = AddBasicInfo(waterLevelTable, dataRow, "ground")
                                    End If
                                    ' Instrument values go only to the measurement row, not to the
                                    ' template row.
                                    waterLevel.Item("equipment_code") = dataRow(ind)
                                Case "Stream_Stage".ToLower
                                    If streamStage Is Nothing Then
                                        streamStage = AddBasicInfo(resultsTable, dataRow, "stream stage")
                                    End If
                                    streamStage.Item("result_value") = dataRow(ind)
                                    info.Item("stream_stage") = dataRow(ind)
                                Case "Stream_Stage_Units".ToLower
                                    If streamStage Is Nothing Then
                                        streamStage = AddBasicInfo(resultsTable, dataRow, "stream stage")
                                    End If
                                    streamStage.Item("result_unit") = dataRow(ind)
                                    info.Item("stream_stage_units") = dataRow(ind)
                                Case "Stream_Stage_Instrument".ToLower
                                    If streamStage Is Nothing Then
                                        streamStage = AddBasicInfo(resultsTable, dataRow, "stream stage")
                                    End If
                                    streamStage.Item("instrument_id") = dataRow(ind)
                                Case "Discharge_Flow".ToLower
                                    If dischargeFlow Is Nothing Then
                                        dischargeFlow = AddBasicInfo(resultsTable, dataRow, "discharge flow")
                                    End If
                                    dischargeFlow.Item("result_value") = dataRow(ind)
                                    info.Item("discharge_flow") = dataRow(ind)
                                Case "Discharge_Flow_Units".ToLower
                                    If dischargeFlow Is Nothing Then
                                        dischargeFlow = AddBasicInfo(resultsTable, dataRow, "discharge flow")
                                    End If
                                    dischargeFlow.Item("result_unit") = dataRow(ind)
                                    info.Item("discharge_flow_units") = dataRow(ind)
                                Case "Discharge_Flow_Instrument".ToLower
                                    If dischargeFlow Is Nothing Then
                                        dischargeFlow = AddBasicInfo(resultsTable, dataRow, "discharge flow")
                                    End If
                                    dischargeFlow.Item("instrument_id") = dataRow(ind)
                                Case "Discharge_Flow_Measurement_Method".ToLower
                                    If dischargeFlow Is Nothing Then
                                        dischargeFlow = AddBasicInfo(resultsTable, dataRow, "discharge flow")
                                    End If
                                    dischargeFlow.Item("sampling_method") = dataRow(ind)
                                    info.Item("discharge_flow_measurement_method") = dataRow(ind)
                                Case "Water_Temp".ToLower
                                    If waterTemp Is Nothing Then
                                        waterTemp = AddBasicInfo(resultsTable, dataRow, "water temp")
                                    End If
                                    waterTemp.Item("result_value") = dataRow(ind)
                                    info.Item("water_temp") = dataRow(ind)
                                Case "Water_Temp_Units".ToLower
                                    If waterTemp Is Nothing Then
                                        waterTemp = AddBasicInfo(resultsTable, dataRow, "water temp")
                                    End If
                                    waterTemp.Item("result_unit") = dataRow(ind)
                                    info.Item("water_temp_units") = dataRow(ind)
                                Case "Water_Temp_Instrument".ToLower
                                    If waterTemp Is Nothing Then
                                        waterTemp = AddBasicInfo(resultsTable, dataRow, "water temp")
                                    End If
                                    waterTemp.Item("instrument_id") = dataRow(ind)
                                Case "Air_Temp".ToLower
                                    If airTemp Is Nothing Then
                                        airTemp = AddBasicInfo(resultsTable, dataRow, "air temp")
                                    End If
                                    airTemp.Item("result_value") = dataRow(ind)
                                    info.Item("air_temp") = dataRow(ind)
                                Case "Air_Temp_Units".ToLower
                                    If airTemp Is Nothing Then
                                        airTemp = AddBasicInfo(resultsTable, dataRow, "air temp")
                                    End If
                                    airTemp.Item("result_unit") = dataRow(ind)
                                    info.Item("air_temp_units") = dataRow(ind)
                                Case "Air_Temp_Instrument".ToLower
                                    If airTemp Is Nothing Then
                                        airTemp = AddBasicInfo(resultsTable, dataRow, "air temp")
                                    End If
                                    airTemp.Item("instrument_id") = dataRow(ind)
                                Case "Specific_Conductivity".ToLower
                                    If conductivity Is Nothing Then
                                        conductivity = AddBasicInfo(resultsTable, dataRow, "conductivity")
                                    End If
                                    conductivity.Item("result_value") = dataRow(ind)
                                    info.Item("specific_conductivity") = dataRow(ind)
                                Case "Specific_Conductivity_Units".ToLower
                                    If conductivity Is Nothing Then
                                        conductivity = AddBasicInfo(resultsTable, dataRow, "conductivity")
                                    End If
                                    conductivity.Item("result_unit") = dataRow(ind)
                                    info.Item("specific_conductivity_units") = dataRow(ind)
                                Case "Specific_Conductivity_Instrument".ToLower
                                    If conductivity Is Nothing Then
                                        conductivity = AddBasicInfo(resultsTable, dataRow, "conductivity")
                                    End If
                                    conductivity.Item("instrument_id") = dataRow(ind)

                            End Select
                        End If
                    Next ind
                    ' Rows are added only after the whole line is processed, so a line that throws
                    ' partway through adds none of its rows.
                    table.Rows.Add(info)
                    If waterLevel IsNot Nothing Then
                        waterLevelTable.Rows.Add(waterLevel)
                        count += 1
                    End If
                    If streamStage IsNot Nothing Then
                        resultsTable.Rows.Add(streamStage)
                        count += 1
                    End If
                    If dischargeFlow IsNot Nothing Then
                        resultsTable.Rows.Add(dischargeFlow)
                        count += 1
                    End If
                    If waterTemp IsNot Nothing Then
                        resultsTable.Rows.Add(waterTemp)
                        count += 1
                    End If
                    If airTemp IsNot Nothing Then
                        resultsTable.Rows.Add(airTemp)
                        count += 1
                    End If
                    If conductivity IsNot Nothing Then
                        resultsTable.Rows.Add(conductivity)
                        count += 1
                    End If
                End If
            End While
        Catch ex As EarthSoft.EDP.CancelLoadException
            'do nothing
        Catch ex As Exception
            'set status to Error
            Debug.WriteLine(ex.ToString)
            ' On an unexpected error, a row built from the exception message is added to each
            ' table; count keeps its earlier value, so the result still reflects rows added before
            ' the error.
            waterLevelTable.Rows.Add(ex.Message)
            resultsTable.Rows.Add(ex.Message)
            table.Rows.Add(ex.Message)
        Finally
            waterLevelTable.FinalizeLoad()
            resultsTable.FinalizeLoad()
            table.FinalizeLoad()
        End Try
        ' For example, three data lines that each carry a water level and a water temperature give
        ' count 6 and return True.
        Return count > 0
    End Function

    ''' <summary>
    ''' Builds a new row with the shared location and time columns but does not add it; the caller
    ''' adds it once the line is complete. The type selects the analyte for result rows, and
    ''' "ground" matches no analyte case.
    ''' </summary>
    Private Function AddBasicInfo(ByVal table As DataTable, ByVal dataRow() As Object, ByVal type As String) As DataRow
        Dim result As DataRow = Nothing
        result = table.NewRow
        result.Item("facility_code") = dataRow(0)
        result.Item("sys_loc_code") = dataRow(1)
        result.Item("julian_date") = dataRow(4)
        Select Case table.TableName
            Case "WaterLevel_v1"
                ' Joins the date field, formatted yyyy-MM-dd, with the raw time text and parses
                ' the result; a time field of 14:30 gives "yyyy-MM-dd 14:30". A date that cannot
                ' be converted or a time that cannot be parsed throws into OpenLogger's error
                ' handling.
                result.Item("measurement_date") = Date.Parse(String.Format("{0:yyyy-MM-dd} {1}", CType(dataRow(2), Date), dataRow(3)))
            Case "LoggerResults_v1"
                result.Item("result_date") = Date.Parse(String.Format("{0:yyyy-MM-dd} {1}", CType(dataRow(2), Date), dataRow(3)))
                ' Joins the location code and the default text form of result_date with an
                ' underscore, so all results from one location at one time share a sample code.
                result.Item("sys_sample_code") = String.Format("{0}_{1}", result.Item("sys_loc_code"), result.Item("result_date"))
                ' An unrecognized type leaves cas_rn and chemical_name unset.
                Select Case type.ToLower
                    Case "stream stage"
                        result.Item("cas_rn") = "STAGE_STREAM"
                        result.Item("chemical_name") = "Stage, Stream"
                    Case "discharge flow"
                        result.Item("cas_rn") = "FLOW"
                        result.Item("chemical_name") = "Discharge Flow"
                    Case "water temp"
                        result.Item("cas_rn") = "TEMP_FIELD"
                        result.Item("chemical_name") = "Temperature (Water), Field"
                    Case "air temp"
                        result.Item("cas_rn") = "TEMP_AIR"
                        result.Item("chemical_name") = "Temperature (Air), Field"
                    Case "conductivity"
                        result.Item("cas_rn") = "SPC_FIELD"
                        result.Item("chemical_name") = "Specific Conductivity"
                End Select
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Splits one line into values using tab as the separator and double quote as the qualifier; an
    ''' empty line returns an empty array.
    ''' </summary>
    Public Shared Function ParseLine(ByVal line As String) As Object()
        Dim retVal As New ArrayList
        If line.Length > 0 Then
            Dim index As Integer = 0
            ' The loop relies on NextValue advancing index past each value it reads; otherwise it
            ' would never end.
            Do While index < line.Length
                retVal.Add(EarthSoft.Common.Utilities.String.NextValue(line, index, ControlChars.Tab, """"c))
            Loop
        End If
        Return retVal.ToArray
    End Function

End Class

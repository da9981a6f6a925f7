Imports EarthSoft.EDP
Imports EarthSoft.Common

Partial Public Class PellazaHandler
    Inherits EarthSoft.EDP.EddCustomHandler

    'REGION: Methods used only in export
#Region "Export Methods"

    ''' <summary>
    ''' Return value for small_result table for result_date. 
    ''' </summary>
    ''' <param name="eddRow">The row of data returned from an EDD query</param>
    ''' <returns>rounded date value</returns>
    ''' <remarks>This method is used in export to format the result_date field that resides in the small_result table. 
    ''' The sql queries for export will round the field down to the minute.  </remarks>
    Public Function GetSmallResultDate(ByVal eddRow As DataRow) As Date
        Return GetSmallDateTime(eddRow, "result_date")
    End Function


    ''' <summary>
    ''' Return value for small_result table for sample_date. Current sql queries for export will round the field down to the minute.  
    ''' </summary>
    ''' <param name="eddRow">The row of data returned from an EDD query</param>
    ''' <returns>rounded date value</returns>
    Public Function GetSmallSampleDate(ByVal eddRow As DataRow) As Date
        Return GetSmallDateTime(eddRow, "sample_date")
    End Function

    ''' <summary>
    ''' Return value for small_result table for sent_to_lab_date. Current sql queries for export will round the field down to the minute.  
    ''' </summary>
    ''' <param name="eddRow">The row of data returned from an EDD query</param>
    ''' <returns>rounded date value</returns>
    Public Function GetSmallSentToLabDate(ByVal eddRow As DataRow) As Date

        Return GetSmallDateTime(eddRow, "sent_to_lab_date")
    End Function

    ''' <summary>
    ''' Return value for small_result table for start_date. Current sql queries for export will round the field down to the minute.  
    ''' </summary>
    ''' <param name="eddRow">The row of data returned from an EDD query</param>
    ''' <returns>rounded date value</returns>
    Public Function GetSmallStartDate(ByVal eddRow As DataRow) As Date

        Return GetSmallDateTime(eddRow, "start_date")
    End Function

    ''' <summary>
    ''' Return value for small_result table for start_measure_date. Current sql queries for export will round the field down to the minute.  
    ''' </summary>
    ''' <param name="eddRow">The row of data returned from an EDD query</param>
    ''' <returns>rounded date value</returns>
    Public Function GetSmallStartMeasureDate(ByVal eddRow As DataRow) As Date

        Return GetSmallDateTime(eddRow, "start_measure_date")
    End Function

    ''' <summary>
    ''' Return value for small_sample table for sample_receipt_date. Current sql queries for export will round the field down to the minute.  
    ''' </summary>
    ''' <param name="eddRow">The row of data returned from an EDD query</param>
    ''' <returns>rounded date value</returns>
    Public Function GetSmallSampleReceiptDate(ByVal eddRow As DataRow) As Date

        Return GetSmallDateTime(eddRow, "sample_receipt_date")
    End Function

    ''' <summary>
    ''' Returns the small version of the datetime field.  The sql queries pulling data from the database do not strip seconds and milliseconds
    ''' as done in previous pellaza queries.  
    ''' </summary>
    ''' <param name="eddRow">The row of data returned from an EDD query</param>
    ''' <returns>Returns the small version of the datetime field</returns>
    Private Function GetSmallDateTime(ByVal eddRow As DataRow, ByVal columnName As String) As Object
        ' A null column gives Date.MinValue, which the callers' Date results take for no date.
        If eddRow.IsNull(columnName) Then Return Date.MinValue
        ' CDate throws if the column holds a value that cannot be read as a date.
        Dim dt As DateTime = CDate(eddRow(columnName))
        ' Seconds and milliseconds are dropped, not rounded, so 14:37:52.900 becomes 14:37:00. The
        ' new value has Kind Unspecified whatever the source Kind was.
        Return New DateTime(dt.Year, dt.Month, dt.Day, dt.Hour, dt.Minute, 0)
    End Function


    ''' <summary>
    ''' Return the Reporting Detection Limit and if null, place Method Detection Limit into Reporting Detection Limit
    ''' [P-1716]
    ''' </summary>
    ''' <param name="eddrow"></param>
    ''' <returns>Reporting Detection Limit or Method Detection Limit</returns>
    Public Function GetRDL(ByVal eddrow As DataRow) As Object
        With eddrow
            ' Only a null reporting limit falls back to the method limit, so a zero reporting
            ' limit is returned as is. If both are null, DBNull is returned.
            If .IsNull("reporting_detection_limit") Then
                Return .Item("method_detection_limit")
            End If
            Return .Item("reporting_detection_limit")
        End With
    End Function

    ''' <summary>
    ''' Returns a report code from the available fields.
    ''' </summary>
    ''' <param name="eddRow">a voa eddrow</param>
    ''' <returns>a custom report code</returns>
    Public Function GetReportCode(ByVal eddRow As DataRow) As String
        ' Permit and monitor numbers are upper-cased but report_type keeps its case. The date part
        ' is always eight digits, month and day zero-padded and a four-digit year, with no
        ' separators.
        Return String.Format("{0}_{1}_{2}_{3}", eddRow("permit_number").ToString.ToUpper, _
                                                  eddRow("monitor_number").ToString.ToUpper, _
                                                  eddRow("report_type").ToString, _
                     CDate(eddRow("effective_date").ToString).ToString("MMddyyyy"))
    End Function

#End Region 'Export Methods

End Class

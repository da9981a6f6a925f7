''' <summary>
''' Checks two static helpers. Tab splitting of a logger line keeps a quoted field's inner tab and
''' turns an empty field into DBNull. Sample-date truncation drops the seconds and maps DBNull to
''' Date.MinValue.
''' </summary>
Public Class ParseTests

    <Fact>
    Public Sub ParseLineSplitsOnTabsAndKeepsQuotedText()
        Dim values As Object() = PellazaDataLoggerHandler.ParseLine("F1" & vbTab & """MW-1" & vbTab & "east""" & vbTab & vbTab & "60")
        Assert.Equal(New Object() {"F1", "MW-1" & vbTab & "east", DBNull.Value, "60"}, values)
    End Sub

    <Fact>
    Public Sub SmallDatesDropSecondsAndGiveMinValueForNull()
        Dim table As New DataTable
        table.Columns.Add("sample_date", GetType(Date))
        Dim handler As New PellazaHandler
        Assert.Equal(Date.MinValue, handler.GetSmallSampleDate(table.Rows.Add(DBNull.Value)))
        Assert.Equal(#3/1/2026 2:37:00 PM#, handler.GetSmallSampleDate(table.Rows.Add(#3/1/2026 2:37:52 PM#)))
    End Sub

End Class

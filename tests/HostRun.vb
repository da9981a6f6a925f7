''' <summary>
''' Joins a handler as the host does: a database made from stubs/database.sql holding the test's own
''' rows, a package of all its tables, the format made from a format file, and AddDataHandlers.
''' </summary>
Public Class HostRun

    Public ReadOnly Connection As Connection
    Public ReadOnly Package As New EddPackage
    Public ReadOnly Efd As EddFormatDefinition
    Public ReadOnly Handler As EddCustomHandler

    Public Sub New(ByVal handler As EddCustomHandler, ByVal format As String, ParamArray ByVal inserts() As String)
        Dim database As String = Path.GetTempFileName()
        Using db As New SqliteConnection("Data Source=" & database)
            db.Open()
            Using command As New SqliteCommand(File.ReadAllText(Local("database.sql")) & String.Join(";", inserts), db)
                command.ExecuteNonQuery()
            End Using
        End Using
        Connection = New Connection(database)
        Package.Connection = Connection
        Dim names As New DataSet
        Connection.Fill(names, "names", "select name from sqlite_master where type in ('table', 'view')")
        For Each name As DataRow In names.Tables("names").Rows
            Connection.Fill(Package, name(0).ToString, "select * from " & name(0).ToString)
        Next
        Efd = New EddFormatDefinition(Local(format), Package)
        Me.Handler = handler
        handler.AddDataHandlers(Efd)
    End Sub

    Public Shared Function Local(ByVal name As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, name)
    End Function

    ''' <summary>
    ''' Adds a row to the table, then sets its cells in the order given as name, value pairs.
    ''' </summary>
    Public Function Row(ByVal table As String, ParamArray ByVal cells() As Object) As DataRow
        Dim added As DataRow = Efd.Tables(table).NewRow()
        Efd.Tables(table).Rows.Add(added)
        For index As Integer = 0 To cells.Length - 1 Step 2
            added(CStr(cells(index))) = cells(index + 1)
        Next
        Return added
    End Function

    ''' <summary>
    ''' Whether the cell's error shows the handler's message for the code.
    ''' </summary>
    Public Function Has(ByVal row As DataRow, ByVal column As String, ByVal code As EddErrors) As Boolean
        Return row.GetColumnError(column).Contains(Handler.ErrorMessage(code))
    End Function

End Class

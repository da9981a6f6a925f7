''' <summary>
''' Plays the host's part for a handler: Example DATABASE FORMAT HANDLER COMMAND ARGS…
''' It fills the package from DATABASE, makes the format from FORMAT, creates HANDLER by its class
''' name and adds its data handlers, then runs one command: open [FILE [TABLE]], edit FILE TABLE ROW
''' COLUMN VALUE, presample FACILITY TASK field|lab, call FILE TABLE ROW FUNCTION [TARGET] or sign FILE.
''' </summary>
Module Program

    Private Handler As EddCustomHandler
    Private Efd As EddFormatDefinition

    <STAThread>
    Sub Main(ByVal args As String())
        ' args(0) to args(3) are read without a length check, so fewer than four arguments throws
        ' here or below.
        Dim connection As New Connection(args(0))
        Dim package As New EddPackage With {.Connection = connection}
        Dim names As New DataSet
        connection.Fill(names, "names", "select name from sqlite_master where type in ('table', 'view')")
        For Each name As DataRow In names.Tables("names").Rows
            ' Each table or view listed in sqlite_master is filled into the package under its own
            ' name, and the name is wrapped in double quotes as a SQLite identifier.
            connection.Fill(package, name(0).ToString, String.Format("select * from ""{0}""", name(0)))
        Next
        Efd = New EddFormatDefinition(args(1), package)
        ' The type is looked up in the assembly that holds PellazaHandler, and the True argument
        ' makes an unknown class name throw instead of returning Nothing.
        Handler = CType(Activator.CreateInstance(GetType(PellazaHandler).Assembly.GetType(args(2), True)), EddCustomHandler)
        Handler.AddDataHandlers(Efd)

        Select Case args(3).ToLower
            Case "open"
                Dim dialog As New OpenFileDialog
                Handler.SetupOpenFileDialog(dialog, Efd.Name)
                ' With no FILE argument a dialog picks the file, and cancelling it ends the run
                ' with no output.
                If args.Length < 5 AndAlso dialog.ShowDialog() <> DialogResult.OK Then
                    Return
                End If
                ' Argument(args, 5) supplies the optional TABLE, or an empty string when it is
                ' absent.
                Console.WriteLine("Open: {0}", Handler.Open(If(args.Length < 5, dialog.FileName, args(4)), Efd, Argument(args, 5)))
                PrintErrors()

            Case "edit"
                OpenFile(args)
                Dim table As DataTable = Efd.Tables(args(5))
                ' ROW is one-based on the command line, so ROW 3 becomes index 2.
                Dim index As Integer = CInt(args(6)) - 1
                ' An empty VALUE stores DBNull, which leaves the cell null rather than holding
                ' empty text.
                table.Rows(index)(args(7)) = If(args(8).Length = 0, DBNull.Value, CObj(args(8)))
                Dim host As New GridHost
                ' The same index is used on DefaultView, so it points at the edited row only while
                ' the view keeps table order.
                Handler.Grid_AfterCellUpdate(Nothing, New CellEventArgs(New GridRow(table.DefaultView(index)).Cells(args(7))), host)
                For Each cell As GridCell In host.Refreshed
                    Console.WriteLine("Refreshed: {0}", cell.Column.Key)
                Next
                PrintErrors()

            Case "presample"
                For Each facility As DataRow In package.Tables("dt_facility").Rows
                    If facility("facility_code").ToString = args(4) Then
                        ' When several facility rows share the code, the last match wins, and no
                        ' match leaves SelectedFacility unchanged.
                        connection.SelectedFacility = New Facility With {.Id = CInt(facility("facility_id")), .Code = args(4)}
                    End If
                Next
                Console.WriteLine("File name: {0}", Handler.PopulatePreSamplingEdd(Efd, package, args(5), args(6)))
                For Each table As DataTable In Efd.Tables
                    For Each row As DataRow In table.Rows
                        Console.WriteLine("{0}: {1}", table.TableName, Cells(row))
                    Next
                Next

            Case "call"
                OpenFile(args)
                Dim row As DataRow = Efd.Tables(args(5)).Rows(CInt(args(6)) - 1)
                ' A ninth argument names a package table, and a new unattached row from it is
                ' passed as a second argument for the method to fill, then printed.
                If args.Length > 8 Then
                    Dim target As DataRow = package.Tables(args(8)).NewRow()
                    ' CallByName binds late, so the method name and its parameter count are
                    ' checked only at run time.
                    Console.WriteLine("Returns: {0}", CallByName(Handler, args(7), CallType.Method, row, target))
                    Console.WriteLine("Target: {0}", Cells(target))
                Else
                    Console.WriteLine("Returns: {0}", CallByName(Handler, args(7), CallType.Method, row))
                End If

            Case "sign"
                OpenFile(args)
                Dim form As New SignSubmit(Efd)
                form.ShowDialog()
        End Select
    End Sub

    Private Function Argument(ByVal args As String(), ByVal index As Integer) As String
        ' A missing optional argument becomes an empty string instead of an index error.
        Return If(args.Length > index, args(index), String.Empty)
    End Function

    Private Sub OpenFile(ByVal args As String())
        Handler.Open(args(4), Efd, Argument(args, 5))
    End Sub

    ''' <summary>
    ''' The row's filled cells as column=value.
    ''' </summary>
    Private Function Cells(ByVal row As DataRow) As String
        ' Null cells are skipped, so a row with no filled cells prints as an empty string.
        Return String.Join(", ", row.Table.Columns.Cast(Of DataColumn).Where(Function(column) Not row.IsNull(column)).Select(Function(column) column.ColumnName & "=" & row(column).ToString))
    End Function

    ''' <summary>
    ''' Each table's row count, then each cell or row error: table, line, column, text.
    ''' </summary>
    Private Sub PrintErrors()
        For Each table As DataTable In Efd.Tables
            Console.WriteLine("{0}: {1} rows", table.TableName, table.Rows.Count)
        Next
        For Each table As DataTable In Efd.Tables
            ' line counts from 1 for the printout, while the row index is line - 1.
            For line As Integer = 1 To table.Rows.Count
                Dim row As DataRow = table.Rows(line - 1)
                For Each column As DataColumn In row.GetColumnsInError()
                    Console.WriteLine("{0}, line {1}, {2}: {3}", table.TableName, line, column.ColumnName, row.GetColumnError(column))
                Next
                ' RowError holds an empty string when unset, so only rows with text are printed.
                If row.RowError.Length > 0 Then
                    Console.WriteLine("{0}, line {1}, row: {2}", table.TableName, line, row.RowError)
                End If
            Next
        Next
    End Sub

End Module

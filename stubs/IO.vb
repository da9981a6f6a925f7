' Stand-in for the host program's library (EarthSoft.EDP.IO), written from what src/ calls: the
' loaders of text, XML, zip, Excel and Access files. Each brackets the tables it fills with
' InitializeLoad and FinalizeLoad and returns True when it loaded rows.

Namespace EarthSoft.EDP.IO

    ''' <summary>
    ''' A text file: the first line names the columns, each later line is a row.
    ''' </summary>
    Public Class TextFile

        Public Shared Function LoadFile(ByVal fileName As String, ByVal table As EddTable, Optional ByVal delimiter As Char = ControlChars.Tab, Optional ByVal qualifier As Char = """"c) As Boolean
            Dim count As Integer
            table.InitializeLoad()
            Using reader As New StreamReader(fileName)
                count = LoadLines(reader, table, delimiter, qualifier)
            End Using
            table.FinalizeLoad()
            Return count > 0
        End Function

        ''' <summary>
        ''' Adds a row for each line after the header, split with Utilities.String.NextValue; blank
        ''' lines are skipped. Gives the number of rows added.
        ''' </summary>
        Friend Shared Function LoadLines(ByVal reader As TextReader, ByVal table As DataTable, ByVal delimiter As Char, ByVal qualifier As Char) As Integer
            Dim count As Integer = 0
            Dim header As Object() = Split(reader.ReadLine(), delimiter, qualifier)
            Dim line As String = reader.ReadLine()
            Do While line IsNot Nothing
                If line.Length > 0 Then
                    LoadRow(table, header, Split(line, delimiter, qualifier))
                    count += 1
                End If
                line = reader.ReadLine()
            Loop
            Return count
        End Function

        ''' <summary>
        ''' Adds a row of the fields under the named columns that the table holds; the others keep
        ''' their default.
        ''' </summary>
        Friend Shared Sub LoadRow(ByVal table As DataTable, ByVal names As Object(), ByVal fields As Object())
            Dim values(table.Columns.Count - 1) As Object
            For index As Integer = 0 To Math.Min(names.Length, fields.Length) - 1
                Dim ordinal As Integer = table.Columns.IndexOf(Convert.ToString(names(index)))
                If ordinal >= 0 Then
                    values(ordinal) = If(fields(index), DBNull.Value)
                End If
            Next
            table.LoadDataRow(values, False)
        End Sub

        Private Shared Function Split(ByVal line As String, ByVal delimiter As Char, ByVal qualifier As Char) As Object()
            Dim values As New List(Of Object)
            Dim index As Integer = 0
            Do While line IsNot Nothing AndAlso index < line.Length
                values.Add(EarthSoft.Common.Utilities.String.NextValue(line, index, delimiter, qualifier))
            Loop
            Return values.ToArray()
        End Function

        ''' <summary>
        ''' Begins a load of every table of the format, reads, and ends the load of every table once
        ''' all are read. True when rows were added.
        ''' </summary>
        Friend Shared Function LoadTables(ByVal efd As EddFormatDefinition, ByVal read As Action) As Boolean
            Dim before As Integer = efd.Tables.Cast(Of DataTable).Sum(Function(table) table.Rows.Count)
            For Each table As EddTable In efd.Tables
                table.InitializeLoad()
            Next
            read()
            For Each table As EddTable In efd.Tables
                table.FinalizeLoad()
            Next
            Return efd.Tables.Cast(Of DataTable).Sum(Function(table) table.Rows.Count) > before
        End Function

    End Class

    ''' <summary>
    ''' A DataSet XML file of the format's tables.
    ''' </summary>
    Public Class XmlFile
        Public Shared Function LoadFile(ByVal fileName As String, ByVal efd As EddFormatDefinition) As Boolean
            Return TextFile.LoadTables(efd, Sub() efd.ReadXml(fileName, XmlReadMode.IgnoreSchema))
        End Function
    End Class

    ''' <summary>
    ''' A zip of tab-separated text entries named after the tables, as SignAndSave writes them.
    ''' </summary>
    Public Class ZipFile
        Public Shared Function LoadFile(ByVal fileName As String, ByVal efd As EddFormatDefinition) As Boolean
            Using zip As New ZipArchive(File.OpenRead(fileName))
                Return TextFile.LoadTables(efd, Sub()
                                                    For Each entry As ZipArchiveEntry In zip.Entries
                                                        Dim table As DataTable = efd.Tables(Path.GetFileNameWithoutExtension(entry.Name))
                                                        If table IsNot Nothing Then
                                                            Using reader As New StreamReader(entry.Open())
                                                                TextFile.LoadLines(reader, table, ControlChars.Tab, """"c)
                                                            End Using
                                                        End If
                                                    Next
                                                End Sub)
            End Using
        End Function
    End Class

    ''' <summary>
    ''' An Excel workbook (.xls): one sheet per table, named after it, its first row the column names.
    ''' </summary>
    Public Class ExcelFile
        Public Shared Function LoadWorkbook(ByVal fileName As String, ByVal efd As EddFormatDefinition) As Boolean
            Using stream As Stream = File.OpenRead(fileName), reader As IExcelDataReader = ExcelReaderFactory.CreateReader(stream)
                Return TextFile.LoadTables(efd, Sub()
                                                    Do
                                                        Dim table As DataTable = efd.Tables(reader.Name)
                                                        If table IsNot Nothing AndAlso reader.Read() Then
                                                            Dim header As Object() = Enumerable.Range(0, reader.FieldCount).Select(AddressOf reader.GetValue).ToArray()
                                                            Do While reader.Read()
                                                                TextFile.LoadRow(table, header, Enumerable.Range(0, reader.FieldCount).Select(AddressOf reader.GetValue).ToArray())
                                                            Loop
                                                        End If
                                                    Loop While reader.NextResult()
                                                End Sub)
            End Using
        End Function
    End Class

    ''' <summary>
    ''' An Access database (.mdb), read through mdbtools' mdb-export for each format table that the
    ''' database holds.
    ''' </summary>
    Public Class MdbFile
        Public Shared Function LoadDatabase(ByVal fileName As String, ByVal efd As EddFormatDefinition) As Boolean
            Return TextFile.LoadTables(efd, Sub()
                                                For Each table As DataTable In efd.Tables
                                                    Dim start As New ProcessStartInfo("mdb-export", String.Format("-D ""%Y-%m-%d"" -T ""%Y-%m-%d %H:%M:%S"" ""{0}"" ""{1}""", fileName, table.TableName))
                                                    start.UseShellExecute = False
                                                    start.RedirectStandardOutput = True
                                                    start.RedirectStandardError = True
                                                    Using export As Process = Process.Start(start)
                                                        Dim output As String = export.StandardOutput.ReadToEnd()
                                                        export.StandardError.ReadToEnd()
                                                        export.WaitForExit()
                                                        If export.ExitCode = 0 Then
                                                            TextFile.LoadLines(New StringReader(output), table, ","c, """"c)
                                                        End If
                                                    End Using
                                                Next
                                            End Sub)
        End Function
    End Class

End Namespace

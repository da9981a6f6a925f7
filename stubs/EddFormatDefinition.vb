' Stand-in for the host program's library (EarthSoft.EDP), written from what src/ calls: the format
' made from a format file, its tables and relations, and the package that the handlers read.
Namespace EarthSoft.EDP

    ''' <summary>
    ''' A format: the tables and relations of an XML schema file (.xsd), and the package of reference
    ''' values and records that its handler reads.
    ''' </summary>
    Public Class EddFormatDefinition
        Inherits DataSet

        Public Property Package As EddPackage
        Public ReadOnly Property Schema As New EddSchema
        Public ReadOnly Property CommentIndicator As String() = {"#"}

        ''' <summary>
        ''' ReadXmlSchema makes plain DataTables and DataRelations, so each is copied into an EddTable
        ''' and an EddRelation, the relations without constraints.
        ''' </summary>
        Public Sub New(ByVal fileName As String, ByVal package As EddPackage)
            Dim source As New DataSet
            source.ReadXmlSchema(fileName)
            DataSetName = source.DataSetName
            Schema.Id = source.DataSetName
            For Each table As DataTable In source.Tables
                Dim copy As New EddTable(table.TableName)
                copy.Merge(table)
                Tables.Add(copy)
            Next
            For Each relation As DataRelation In source.Relations
                Relations.Add(New EddRelation(relation.RelationName, Copies(relation.ParentColumns), Copies(relation.ChildColumns)))
            Next
            Me.Package = package
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return DataSetName
            End Get
        End Property

        Public Function GetTable(ByVal name As String) As EddTable
            Return CType(Tables(name), EddTable)
        End Function

        ''' <summary>
        ''' Writes the EDD's tables into a zip at fileName, one tab-separated text entry per table
        ''' with a header line of column names, and a signature entry holding the user and a hash of
        ''' the entries keyed by the hashed password.
        ''' </summary>
        Public Function SignAndSave(ByVal fileName As String, ByVal user As String, ByVal hashedPassword As String) As Boolean
            Using zip As New ZipArchive(File.Create(fileName), ZipArchiveMode.Create), hash As New HMACSHA256(Encoding.UTF8.GetBytes(hashedPassword))
                For Each table As DataTable In Tables
                    Dim text As New StringBuilder
                    text.AppendLine(String.Join(ControlChars.Tab, table.Columns.Cast(Of DataColumn).Select(Function(column) column.ColumnName)))
                    For Each row As DataRow In table.Rows
                        text.AppendLine(String.Join(ControlChars.Tab, row.ItemArray.Select(AddressOf Quote)))
                    Next
                    Dim data As Byte() = Encoding.UTF8.GetBytes(text.ToString())
                    hash.TransformBlock(data, 0, data.Length, Nothing, 0)
                    WriteEntry(zip, table.TableName & ".txt", data)
                Next
                hash.TransformFinalBlock(New Byte() {}, 0, 0)
                WriteEntry(zip, "signature.txt", Encoding.UTF8.GetBytes(user & ControlChars.Tab & Convert.ToBase64String(hash.Hash)))
            End Using
            Return True
        End Function

        Private Function Copies(ByVal columns As DataColumn()) As DataColumn()
            Return columns.Select(Function(column) Tables(column.Table.TableName).Columns(column.ColumnName)).ToArray()
        End Function

        ''' <summary>
        ''' Dates are written as yyyy-MM-dd HH:mm:ss; a value holding a tab or a quote is quoted.
        ''' </summary>
        Private Shared Function Quote(ByVal value As Object) As String
            Dim text As String = If(TypeOf value Is Date, CDate(value).ToString("yyyy-MM-dd HH:mm:ss"), Convert.ToString(value))
            If text.IndexOfAny({ControlChars.Tab, """"c}) < 0 Then
                Return text
            End If
            Return """" & text.Replace("""", """""") & """"
        End Function

        Private Shared Sub WriteEntry(ByVal zip As ZipArchive, ByVal name As String, ByVal data As Byte())
            Using stream As Stream = zip.CreateEntry(name).Open()
                stream.Write(data, 0, data.Length)
            End Using
        End Sub

    End Class

    ''' <summary>
    ''' The format's schema, named by its Id.
    ''' </summary>
    Public Class EddSchema
        Public Property Id As String
    End Class

    ''' <summary>
    ''' The reference values (rt_…) and records (dt_…) that the handlers read, and the connection
    ''' that they come from.
    ''' </summary>
    Public Class EddPackage
        Inherits DataSet

        Public Property Connection As Connection
    End Class

    ''' <summary>
    ''' A table of the format. A load adds rows between InitializeLoad and FinalizeLoad.
    ''' </summary>
    Public Class EddTable
        Inherits DataTable

        Private _loadStart As Integer

        Public Sub New()
        End Sub

        Public Sub New(ByVal tableName As String)
            MyBase.New(tableName)
        End Sub

        Public Sub InitializeLoad()
            _loadStart = Rows.Count
        End Sub

        ''' <summary>
        ''' Sets every cell of the loaded rows again, so that the handlers' column checks run on
        ''' whole rows.
        ''' </summary>
        Public Sub FinalizeLoad()
            For index As Integer = _loadStart To Rows.Count - 1
                Dim row As DataRow = Rows(index)
                For Each column As DataColumn In Columns
                    row(column) = row(column)
                Next
            Next
        End Sub
    End Class

    ''' <summary>
    ''' A relation of the format's tables.
    ''' </summary>
    Public Class EddRelation
        Inherits DataRelation

        Public Sub New(ByVal relationName As String, ByVal parentColumns As DataColumn(), ByVal childColumns As DataColumn())
            MyBase.New(relationName, parentColumns, childColumns, False)
        End Sub

        Public Function GetParentRow(ByVal row As DataRow) As DataRow
            Return row.GetParentRow(Me)
        End Function
    End Class

End Namespace

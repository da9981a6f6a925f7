' Stand-in for the host program's library (EarthSoft.Common.Data), written from what src/ calls: the
' host's database connection, here to a SQLite database file through Mono.Data.Sqlite.

Namespace EarthSoft.Common.Data

    ''' <summary>
    ''' A connection to a SQLite database file, the facility that the host has selected, and the ids
    ''' that it hands out.
    ''' </summary>
    Public Class Connection

        Public Enum Ids
            SampleId
            [Default]
        End Enum

        Private ReadOnly _connectionString As String
        Private ReadOnly _ids As New Dictionary(Of Ids, Integer)

        Public Property SelectedFacility As New Facility

        Public Sub New(ByVal databaseFile As String)
            _connectionString = "Data Source=" & databaseFile
        End Sub

        Public ReadOnly Property FacilityId As Integer
            Get
                Return SelectedFacility.Id
            End Get
        End Property

        ''' <summary>
        ''' Runs the SQL and fills that table of the DataSet with its rows.
        ''' </summary>
        Public Sub Fill(ByVal dataSet As DataSet, ByVal tableName As String, ByVal sql As String)
            Using adapter As New SqliteDataAdapter(sql, _connectionString)
                adapter.Fill(dataSet, tableName)
            End Using
        End Sub

        ''' <summary>
        ''' Hands out the next id of that kind.
        ''' </summary>
        Public Function NewId(ByVal kind As Ids) As Integer
            _ids(kind) = CurrentId(kind) + 1
            Return _ids(kind)
        End Function

        ''' <summary>
        ''' The last id of that kind handed out, 0 before the first.
        ''' </summary>
        Public Function CurrentId(ByVal kind As Ids) As Integer
            Dim id As Integer = 0
            _ids.TryGetValue(kind, id)
            Return id
        End Function

    End Class

    ''' <summary>
    ''' A facility that the host can select.
    ''' </summary>
    Public Class Facility
        Public Property Id As Integer
        Public Property Code As String
    End Class

End Namespace

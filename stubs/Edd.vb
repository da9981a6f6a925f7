' Stand-in for the host program's library (EarthSoft.EDP), written from what src/ calls: the error
' codes, the handlers' base class that keeps and shows the errors set on cells and rows, and the
' result checks and exception that the handlers name.
Namespace EarthSoft.EDP

    ''' <summary>
    ''' The codes that the handlers set on cells and rows.
    ''' </summary>
    Public Enum EddErrors
        ERR02
        ERR04
        ERR06
        ERR07
        ERR08
        ERR09
        ERR10
        ERR11
        ERR12
        ERR14
        ERR15
        ERR16
        ERR17
        ERR18
        ERR19
        ERR20
        ERR22
        ERR40
        ERR41
        ERR42
        ERR43
        ERR44
        ERR60
        ERR65
        ERR66
    End Enum

    ''' <summary>
    ''' An error of a handler, with the code last set on it.
    ''' </summary>
    Public Class EddError
        Public ReadOnly Property Text As String
        Public ReadOnly Property Handler As EddCustomHandler
        Public Property Status As EddErrors

        Public Sub New(ByVal text As String, ByVal handler As EddCustomHandler)
            Me.Text = text
            Me.Handler = handler
        End Sub

        Public Sub SetStatus(ByVal code As EddErrors)
            Status = code
        End Sub
    End Class

    ''' <summary>
    ''' Raised to stop a load.
    ''' </summary>
    Public Class CancelLoadException
        Inherits Exception
    End Class

    ''' <summary>
    ''' The base of the format handlers. It keeps the codes set on each cell (or row) and shows them
    ''' as that cell's column error (the row error), made of the handler's ErrorMessage for each code.
    ''' </summary>
    Public Class EddCustomHandler

        Protected _Err As EddError
        Private ReadOnly _codes As New Dictionary(Of Tuple(Of DataRow, DataColumn), List(Of EddErrors))

        Public Sub New()
        End Sub

        Public Overridable Property Err() As EddError
            Get
                Return _Err
            End Get
            Set(ByVal Value As EddError)
                _Err = Value
            End Set
        End Property

        Public Overridable ReadOnly Property edpSubmit_Url() As String
            Get
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' The host's text for a code that a handler does not name: the code's name.
        ''' </summary>
        Public Overridable Function ErrorMessage(ByVal err As EddErrors) As String
            Return err.ToString()
        End Function

        Public Overridable Sub AddDataHandlers(ByRef Efd As EddFormatDefinition)
        End Sub

        Public Overridable Sub Grid_AfterCellUpdate(ByVal sender As Object, ByVal e As Object, ByVal edp As Object)
        End Sub

        ''' <summary>
        ''' The host leaves its open dialog as it is unless a handler sets it up.
        ''' </summary>
        Public Overridable Sub SetupOpenFileDialog(ByVal dialog As Object, ByVal FormatName As String)
        End Sub

        ''' <summary>
        ''' The host's own open: .xml as DataSet XML, .zip and .edd as zipped text tables, any other
        ''' file as text into ActiveTable.
        ''' </summary>
        Public Overridable Function Open(ByVal filename As String, ByRef Efd As EddFormatDefinition, Optional ByVal ActiveTable As String = "") As Boolean
            Select Case System.IO.Path.GetExtension(filename).ToLower
                Case ".xml"
                    Return IO.XmlFile.LoadFile(filename, Efd)
                Case ".zip", ".edd"
                    Return IO.ZipFile.LoadFile(filename, Efd)
                Case Else
                    Return IO.TextFile.LoadFile(filename, Efd.GetTable(ActiveTable))
            End Select
        End Function

        ''' <summary>
        ''' The host fills no pre-sampling template unless a handler does; it suggests no file name.
        ''' </summary>
        Public Overridable Function PopulatePreSamplingEdd(ByVal Efd As EddFormatDefinition, ByVal Pkg As EddPackage, ByVal TaskCode As String, ByVal FieldOrLab As String) As String
            Return String.Empty
        End Function

        Public Sub AddError(ByVal row As DataRow, ByVal column As DataColumn, ByVal code As EddErrors)
            Dim key As Tuple(Of DataRow, DataColumn) = Tuple.Create(row, column)
            Dim codes As List(Of EddErrors) = Nothing
            If Not _codes.TryGetValue(key, codes) Then
                codes = New List(Of EddErrors)
                _codes.Add(key, codes)
            End If
            If Not codes.Contains(code) Then
                codes.Add(code)
            End If
            ShowErrors(row, column, codes)
        End Sub

        Public Sub AddError(ByVal row As DataRow, ByVal code As EddErrors)
            AddError(row, Nothing, code)
        End Sub

        Public Sub RemoveError(ByVal row As DataRow, ByVal column As DataColumn, ByVal code As EddErrors)
            Dim codes As List(Of EddErrors) = Nothing
            If _codes.TryGetValue(Tuple.Create(row, column), codes) AndAlso codes.Remove(code) Then
                ShowErrors(row, column, codes)
            End If
        End Sub

        Public Sub RemoveError(ByVal row As DataRow, ByVal code As EddErrors)
            RemoveError(row, Nothing, code)
        End Sub

        ''' <summary>
        ''' No column stands for the row itself. No codes clear the error.
        ''' </summary>
        Private Sub ShowErrors(ByVal row As DataRow, ByVal column As DataColumn, ByVal codes As List(Of EddErrors))
            Dim text As String = String.Join(" ", codes.Select(Function(code) ErrorMessage(code)))
            If column Is Nothing Then
                row.RowError = text
            Else
                row.SetColumnError(column, text)
            End If
        End Sub

    End Class

End Namespace

Namespace EarthSoft.EDP.Checks

    ''' <summary>
    ''' The host's result checks, made for a handler.
    ''' </summary>
    Public Class Result
        Public ReadOnly Property Handler As EddCustomHandler

        Public Sub New(ByVal handler As EddCustomHandler)
            Me.Handler = handler
        End Sub
    End Class

End Namespace

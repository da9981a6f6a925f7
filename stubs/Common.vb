' Stand-in for the host program's library (EarthSoft.Common), written from what src/ calls: string
' helpers, the current user's remembered settings, messages, folders, help, resources and an FTP
' client.
Namespace EarthSoft.Common.Utilities

    ''' <summary>
    ''' The host's string helpers.
    ''' </summary>
    Public NotInheritable Class [String]

        ''' <summary>
        ''' The value in upper case, "" for a null.
        ''' </summary>
        Public Shared Function ToUpper(ByVal value As Object) As String
            Return Convert.ToString(value).ToUpper()
        End Function

        ''' <summary>
        ''' The value from index to the next delimiter outside qualifiers (a doubled qualifier inside
        ''' stands for one), DBNull.Value when it is empty. Index is moved past the delimiter.
        ''' </summary>
        Public Shared Function NextValue(ByVal line As String, ByRef index As Integer, ByVal delimiter As Char, ByVal qualifier As Char) As Object
            Dim value As New StringBuilder
            Dim quoted As Boolean = False
            Do While index < line.Length
                Dim character As Char = line(index)
                index += 1
                If character = qualifier Then
                    If quoted AndAlso index < line.Length AndAlso line(index) = qualifier Then
                        value.Append(character)
                        index += 1
                    Else
                        quoted = Not quoted
                    End If
                ElseIf character = delimiter AndAlso Not quoted Then
                    Exit Do
                Else
                    value.Append(character)
                End If
            Loop
            If value.Length = 0 Then
                Return DBNull.Value
            End If
            Return value.ToString()
        End Function

        ''' <summary>
        ''' A one-way hash of the password, as text.
        ''' </summary>
        Public Shared Function HashPassword(ByVal password As String) As String
            Using sha As SHA256 = SHA256.Create()
                Return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(password)))
            End Using
        End Function

    End Class

End Namespace

Namespace EarthSoft.Common

    ''' <summary>
    ''' The user's settings, kept in a file in the user's application-data folder so that they last
    ''' from run to run.
    ''' </summary>
    Public Class CurrentUser

        Public Shared Function GetCurrentUser() As CurrentUser
            Return New CurrentUser
        End Function

        Public Function GetValue(ByVal key As String, ByVal defaultValue As String) As String
            Dim value As String = Nothing
            If ReadValues().TryGetValue(key, value) Then
                Return value
            End If
            Return defaultValue
        End Function

        Public Sub SetValue(ByVal key As String, ByVal value As String)
            Dim values As Dictionary(Of String, String) = ReadValues()
            values(key) = value
            Directory.CreateDirectory(Path.GetDirectoryName(SettingsFile))
            File.WriteAllLines(SettingsFile, values.Select(Function(pair) pair.Key & ControlChars.Tab & pair.Value))
        End Sub

        Private Shared Function SettingsFile() As String
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "EarthSoft.Common", "user.settings")
        End Function

        Private Shared Function ReadValues() As Dictionary(Of String, String)
            Dim values As New Dictionary(Of String, String)
            If File.Exists(SettingsFile) Then
                For Each line As String In File.ReadAllLines(SettingsFile)
                    Dim pair As String() = line.Split({ControlChars.Tab}, 2)
                    values(pair(0)) = pair(1)
                Next
            End If
            Return values
        End Function

    End Class

    ''' <summary>
    ''' The host's messages, written to standard output, since a modal box would block.
    ''' </summary>
    Public Class Message
        Public Shared Sub Show(ByVal text As String)
            Console.WriteLine(text)
        End Sub

        Public Shared Sub Show(ByVal ex As Exception)
            Console.WriteLine(ex.Message)
        End Sub
    End Class

    Public Class Settings
        ''' <summary>
        ''' The user's documents folder.
        ''' </summary>
        Public Shared Function GetLocalWorkingFolder() As String
            Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        End Function
    End Class

    Public Class Help
        ''' <summary>
        ''' The host's help. There is none here, so the request is marked handled.
        ''' </summary>
        Public Shared Sub HelpRequested(ByVal sender As Object, ByVal hlpevent As HelpEventArgs)
            hlpevent.Handled = True
        End Sub
    End Class

    Public Class Resources
        Public Shared Function GetResourceManager(ByVal name As String) As System.Resources.ResourceManager
            Return New System.Resources.ResourceManager(name, GetType(Resources).Assembly)
        End Function
    End Class

End Namespace

Namespace EarthSoft.Common.Net.Ftp

    ''' <summary>
    ''' Stores files on the FTP server of a URL such as ftp://user:password@host/folder.
    ''' </summary>
    Public Class FtpClient

        Private ReadOnly _url As Uri
        Private _binary As Boolean = True

        Public Sub New(ByVal url As String)
            _url = New Uri(url.TrimEnd("/"c) & "/")
        End Sub

        Public Sub setBinaryMode(ByVal binary As Boolean)
            _binary = binary
        End Sub

        ''' <summary>
        ''' Stores the file under its own name at the URL. False when the server refuses or cannot be
        ''' reached.
        ''' </summary>
        Public Function upload(ByVal localFile As String) As Boolean
            Dim request As FtpWebRequest = CType(WebRequest.Create(New Uri(_url, Uri.EscapeDataString(Path.GetFileName(localFile)))), FtpWebRequest)
            request.Method = WebRequestMethods.Ftp.UploadFile
            request.UseBinary = _binary
            If _url.UserInfo.Length > 0 Then
                Dim user As String() = _url.UserInfo.Split({":"c}, 2)
                request.Credentials = New NetworkCredential(Uri.UnescapeDataString(user(0)), Uri.UnescapeDataString(If(user.Length > 1, user(1), "")))
            End If
            Try
                Dim data As Byte() = File.ReadAllBytes(localFile)
                Using stream As Stream = request.GetRequestStream()
                    stream.Write(data, 0, data.Length)
                End Using
                request.GetResponse().Close()
                Return True
            Catch ex As WebException
                Return False
            End Try
        End Function

    End Class

End Namespace

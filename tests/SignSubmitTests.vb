<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The Sign and Submit dialog, filled in and clicked as a user does, with the real save dialog and an
''' FTP server on this machine.
''' </summary>
Public Class SignSubmitTests

    Private ReadOnly Host As New HostRun(New PellazaHandler, "Pellaza.xsd")
    Private ReadOnly User As EarthSoft.Common.CurrentUser = EarthSoft.Common.CurrentUser.GetCurrentUser()

    Public Sub New()
        ' One lab sample row gives the signed package content that the save test looks for.
        Host.Row("LabSamples_v1", "sys_sample_code", "S1")
        ' Every test starts from the same value of this stored user setting.
        User.SetValue("Pellaza_SignedEDDSaveChecked", "False")
    End Sub

    <Fact>
    Public Sub SaveSignsTheEddWhereTheDialogPointsAndRemembersTheUser()
        Dim target As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".zip")
        Assert.Contains("EDD Signed and Saved", Click("btnSave", "ann", "secret", target))
        Using zip As New ZipArchive(File.OpenRead(target))
            ' S1 must begin a line after the header and be followed by a tab.
            Assert.Contains(vbLf & "S1" & vbTab, New StreamReader(zip.GetEntry("LabSamples_v1.txt").Open()).ReadToEnd())
            Assert.StartsWith("ann" & vbTab, New StreamReader(zip.GetEntry("signature.txt").Open()).ReadToEnd())
        End Using
        Using form As Form = Opened()
            Assert.Equal("ann", form.Controls("txtUser").Text)
            ' Because Click ticks Save Password, the reopened dialog shows the user and a hash of
            ' the password.
            Assert.Equal(EarthSoft.Common.Utilities.String.HashPassword("secret"), form.Controls("txtPassword").Text)
        End Using
    End Sub

    <Fact>
    Public Sub AnEmptyUserNameIsRefused()
        Dim target As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".zip")
        Assert.Contains("Invalid User name", Click("btnSave", "", "secret", target))
        ' The empty user name is refused before any file is written.
        Assert.False(File.Exists(target))
    End Sub

    <Fact>
    Public Sub SubmitSendsTheSignedEddByFtp()
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))).FullName
        ' Port 0 lets the system pick a free port, and the listener is stopped so the FTP server
        ' can bind to that port.
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        ' The pyftpdlib server runs with write permission (-w), user ann and password pw, rooted
        ' at the fresh folder.
        Dim server As Process = Process.Start(New ProcessStartInfo("/usr/bin/python3", String.Format("-m pyftpdlib -i 127.0.0.1 -p {0} -w -d ""{1}"" -u ann -P pw", port, folder)) With {.UseShellExecute = False, .RedirectStandardError = True})
        server.BeginErrorReadLine()
        Dim url As String = String.Format("ftp://ann:pw@127.0.0.1:{0}/", port)
        Try
            ' Polls up to 50 times at 100 ms each, about five seconds, until the server accepts
            ' connections.
            For attempt As Integer = 1 To 50
                Try
                    Using client As New Net.Sockets.TcpClient("127.0.0.1", port)
                        Exit For
                    End Using
                Catch ex As Net.Sockets.SocketException
                    Threading.Thread.Sleep(100)
                End Try
            Next
            Assert.Contains("successfully submitted", Click("btnSubmit", "ann", "secret", url))
            Assert.Single(Directory.GetFiles(folder, "*.Pellaza.zip"))
            ' The temporary sign-and-submit folder is expected to be left empty after an upload.
            Assert.Empty(Directory.GetFiles(Path.Combine(Path.GetTempPath(), "EDP Sign And Submit")))
            ' A wrong password makes the upload fail, and the dialog reports ERROR!.
            Assert.Contains("ERROR!", Click("btnSubmit", "ann", "secret", url.Replace(":pw@", ":wrong@")))
        Finally
            ' Kills the server even when an assert fails.
            server.Kill()
        End Try
        Using form As Form = Opened()
            ' The dialog remembers the last URL entered, even one whose submit failed.
            Assert.Equal(url.Replace(":pw@", ":wrong@"), form.Controls("txtSubmitUrl").Text)
        End Using
    End Sub

    Private Function Opened() As Form
        Dim form As New SignSubmit(Host.Efd)
        ' Show is not modal, so the controls exist and the test can drive them.
        form.Show()
        Return form
    End Function

    ''' <summary>
    ''' Opens the dialog, fills it in with Save Password ticked and clicks the button; a save dialog
    ''' that opens is answered with the file name. Gives the messages shown.
    ''' </summary>
    Private Function Click(ByVal button As String, ByVal userName As String, ByVal password As String, ByVal fileOrUrl As String) As String
        Dim shown As New StringWriter
        Dim standard As TextWriter = Console.Out
        ' Console output is captured because the dialog's messages are read from it.
        Console.SetOut(shown)
        ' The timer starts before the click because a save dialog would block PerformClick. Its
        ' ticks still run in the dialog's own message loop.
        Using form As Form = Opened(), answer As Timer = AnswerSaveDialog(fileOrUrl)
            form.Controls("txtUser").Text = userName
            form.Controls("txtPassword").Text = password
            form.Controls("txtSubmitUrl").Text = fileOrUrl
            CType(form.Controls("chkSavePassword"), CheckBox).Checked = True
            CType(form.Controls(button), Button).PerformClick()
        End Using
        Console.SetOut(standard)
        Return shown.ToString()
    End Function

    ''' <summary>
    ''' A timer that types the file name into the next save dialog and clicks its Save button.
    ''' </summary>
    Private Shared Function AnswerSaveDialog(ByVal fileName As String) As Timer
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   ' Any open form other than SignSubmit is taken to be the save
                                   ' dialog.
                                   Dim dialog As Form = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(form) Not TypeOf form Is SignSubmit)
                                   If dialog IsNot Nothing Then
                                       ' Stopping first keeps further ticks from answering the
                                       ' dialog again.
                                       timer.Stop()
                                       dialog.Controls.OfType(Of ComboBox).First(Function(box) box.DropDownStyle = ComboBoxStyle.DropDown).Text = fileName
                                       dialog.Controls.OfType(Of Button).First(Function(save) save.Text = "Save").PerformClick()
                                   End If
                               End Sub
        timer.Start()
        Return timer
    End Function

End Class

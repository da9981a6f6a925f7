' A dialog that signs an EDD with a user name and password, then either saves it to a file the
' user picks or uploads it over FTP. Both buttons go through SaveSubmitEdd, which checks the
' input, settles the hashed password, stores the user settings and then calls the format
' definition's SignAndSave. Sign_Load restores the stored values. The password box's Tag marks
' text that is already hashed, and any keypress clears that mark.
Option Strict Off
Option Explicit On

Imports EarthSoft.Common
Imports EarthSoft.Common.Utilities
Imports System.IO
Imports EarthSoft.Common.Net.Ftp

Public Class SignSubmit

    ''' <summary>
    ''' Picks which branch SaveSubmitEdd takes after its shared checks and settings steps.
    ''' </summary>
    Private Enum SignSubmitType
        Save
        Submit
    End Enum

    Private resource As System.Resources.ResourceManager = EarthSoft.Common.Resources.GetResourceManager("")
    Private UserName As String = String.Empty
    Private Pwd As String = String.Empty
    ''' <summary>
    ''' Either a fresh hash of the typed password or the stored hash unchanged; SignAndSave gets it,
    ''' never the plain text.
    ''' </summary>
    Private HashedPwd As String = String.Empty
    ''' <summary>
    ''' Set by the constructor; its Schema.Id names the output files and its SignAndSave writes the
    ''' signed package.
    ''' </summary>
    Public m_EFD As EarthSoft.EDP.EddFormatDefinition

    Public Sub New(ByVal efd As EarthSoft.EDP.EddFormatDefinition)
        MyBase.New()
        InitializeComponent()

        AddHandler MyBase.HelpRequested, AddressOf EarthSoft.Common.Help.HelpRequested

        m_EFD = efd
    End Sub

#Region " Control Event Handlers "

    Private Sub btnSubmit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSubmit.Click
        SaveSubmitEdd(SignSubmitType.Submit)
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        SaveSubmitEdd(SignSubmitType.Save)
    End Sub

    Private Sub SaveSubmitEdd(ByVal type As SignSubmitType)
        Dim sfd As New SaveFileDialog
        Dim user As CurrentUser = CurrentUser.GetCurrentUser
        Dim producer As String = "Pellaza"
        Try
            Cursor.Current = Cursors.WaitCursor

            UserName = Me.txtUser.Text.Trim
            Pwd = Me.txtPassword.Text.Trim

            ' An empty value after trimming returns before any setting is written and moves focus
            ' to that box.
            If UserName.Length = 0 Then
                Message.Show("Invalid User name")
                Me.txtUser.Focus()
                Return
            End If

            If Pwd.Length = 0 Then
                Message.Show("Invalid Password")
                Me.txtPassword.Focus()
                Return
            End If

            ' A non-Nothing Tag means Sign_Load filled the box with the stored hash, and hashing
            ' it again would give a different value; typed text clears the Tag and is hashed here.
            If txtPassword.Tag Is Nothing Then
                HashedPwd = Utilities.String.HashPassword(Pwd)
            Else
                HashedPwd = Pwd
            End If

            ' save the user, password and url
            If Me.chkSavePassword.Checked Then
                user.SetValue(producer & "_SignedEDDUser", UserName)
                If chkSavePassword.Checked Then user.SetValue(producer & "_SignedEDDPassword", HashedPwd)
                user.SetValue(producer & "_SignedEDDSaveChecked", "True")
            Else
                ' Only the flag is reset; the stored user and password remain but Sign_Load
                ' ignores them.
                user.SetValue(producer & "_SignedEDDSaveChecked", "False")
            End If

            ' write the file

            Select Case type
                Case SignSubmitType.Submit
                    Me.statusText.Text = "Packaging EDD ..."
                    ' The URL is stored on every submit, whatever the checkbox says.
                    Dim submitUrl As String = Me.txtSubmitUrl.Text.Trim(" "c)
                    user.SetValue(producer + "_SignedEDDUrl", submitUrl)

                    ' The name uses a timestamp to the minute plus the schema Id, so two submits
                    ' of one schema in the same minute share a name.
                    Dim fileName As String = String.Format("{0:yyyyMMdd HHmm}.{1}.zip", DateTime.Now, m_EFD.Schema.Id)
                    Dim tempFolder As String = Path.GetTempPath & "EDP Sign And Submit\"
                    If Not Directory.Exists(tempFolder) Then
                        Directory.CreateDirectory(tempFolder)
                    End If
                    Dim tempFullFileName As String = tempFolder & fileName

                    Try
                        If Me.m_EFD.SignAndSave(tempFullFileName, UserName, HashedPwd) Then
                            Me.statusText.Text = "Sending EDD ..."
                            Dim ftp As FtpClient = New FtpClient(submitUrl)
                            ftp.setBinaryMode(True)
                            ' A False result only changes the message; the form still closes.
                            Dim submitSuccessful As Boolean = ftp.upload(tempFullFileName)
                            If submitSuccessful Then
                                Message.Show(String.Format("Your EDD ({0}) has been successfully submitted.  Please check your email for further information.", fileName))
                            Else
                                Message.Show(String.Format("ERROR!  There was a problem while trying to submit your EDD.", fileName))
                            End If
                            Me.statusText.Text = "Complete."
                        Else
                            Message.Show(String.Format("Error occurred while trying to create EDD ({0}).", fileName))
                        End If
                        ' Reached after a False from SignAndSave as well, so the form closes on
                        ' any outcome that does not throw.
                        Me.Close()
                    Catch ex As Exception
                        Message.Show(ex)
                    Finally
                        ' The temporary package is removed whether the upload succeeded, failed or
                        ' threw.
                        If File.Exists(tempFullFileName) Then
                            File.Delete(tempFullFileName)
                        End If
                        Cursor.Current = Cursors.Default
                        Me.statusText.Text = ""
                    End Try
                Case SignSubmitType.Save
                    With sfd
                        .InitialDirectory = Settings.GetLocalWorkingFolder
                        .AddExtension = True
                        .Title = "Save Data File As"
                        .Filter = "Zipped EDD (*.zip)|*.zip|EDD (*.edd)|*.edd"
                        .DefaultExt = ".zip"
                        ' No extension is given; with AddExtension the dialog appends one.
                        .FileName = String.Format("{0:yyyyMMdd HHmm}.{1}", DateTime.Now, m_EFD.Schema.Id)
                        ' Clearing the name on Cancel makes the length check below skip signing
                        ' and keeps the form open.
                        If (.ShowDialog = Windows.Forms.DialogResult.Cancel) Then .FileName = String.Empty
                    End With

                    If sfd.FileName.Length > 0 Then
                        ' On False nothing is shown and the form stays open for another try.
                        If Me.m_EFD.SignAndSave(sfd.FileName, UserName, HashedPwd) Then
                            Message.Show("EDD Signed and Saved")
                            Me.Close()
                        End If
                    End If
            End Select

        Catch ex As Exception
            Message.Show(ex)
        Finally
            ' Runs for every path, including the early returns after failed checks.
            Cursor.Current = Cursors.Default
            Me.statusText.Text = ""
        End Try
    End Sub

#End Region

    Private Sub Sign_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim user As CurrentUser = CurrentUser.GetCurrentUser
        Dim producer As String = "Pellaza"
        ' Saved credentials are restored only if the last run had saving checked; a blank stored
        ' password leaves the user blank and the box unchecked.
        If user.GetValue(producer + "_SignedEDDSaveChecked", String.Empty) = "True" Then
            Me.txtPassword.Text = user.GetValue(producer + "_SignedEDDPassword", String.Empty)
            If Me.txtPassword.Text.Length > 0 Then
                Me.txtUser.Text = user.GetValue(producer + "_SignedEDDUser", String.Empty)
                ' Marks the text as already hashed so SaveSubmitEdd passes it through as is.
                Me.txtPassword.Tag = True
                Me.chkSavePassword.Checked = True
            Else
                Me.chkSavePassword.Checked = False
            End If
        End If
        ' The URL is restored whether or not saving was checked.
        Me.txtSubmitUrl.Text = user.GetValue(producer + "_SignedEDDUrl", String.Empty)
    End Sub

    Private Sub txtPassword_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPassword.KeyPress
        ' Once a key is typed the text no longer equals the stored hash, so SaveSubmitEdd must
        ' hash it.
        Me.txtPassword.Tag = Nothing
    End Sub

End Class

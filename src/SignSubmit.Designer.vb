Option Strict Off
Option Explicit On

Partial Class SignSubmit
    Inherits System.Windows.Forms.Form

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents txtUsername As System.Windows.Forms.TextBox
    Friend WithEvents lblUsername As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents chkSavePassword As System.Windows.Forms.CheckBox
    Friend WithEvents btnSubmit As System.Windows.Forms.Button
    Friend WithEvents txtUser As System.Windows.Forms.TextBox
    Friend WithEvents statusText As System.Windows.Forms.TextBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents toolTip As System.Windows.Forms.ToolTip
    Friend WithEvents txtSubmitUrl As System.Windows.Forms.TextBox
    Friend WithEvents lblSubmitURL As System.Windows.Forms.Label
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.lblUsername = New System.Windows.Forms.Label
        Me.txtPassword = New System.Windows.Forms.TextBox
        Me.lblPassword = New System.Windows.Forms.Label
        Me.chkSavePassword = New System.Windows.Forms.CheckBox
        Me.btnSubmit = New System.Windows.Forms.Button
        Me.txtUser = New System.Windows.Forms.TextBox
        Me.toolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.btnSave = New System.Windows.Forms.Button
        Me.statusText = New System.Windows.Forms.TextBox
        Me.lblSubmitURL = New System.Windows.Forms.Label
        Me.txtSubmitUrl = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'lblUsername
        '
        Me.lblUsername.AutoSize = True
        Me.lblUsername.Location = New System.Drawing.Point(23, 11)
        Me.lblUsername.Name = "lblUsername"
        Me.lblUsername.Size = New System.Drawing.Size(63, 13)
        Me.lblUsername.TabIndex = 0
        Me.lblUsername.Text = "User Name:"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(89, 40)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassword.Size = New System.Drawing.Size(210, 21)
        Me.txtPassword.TabIndex = 2
        Me.toolTip.SetToolTip(Me.txtPassword, "Enter the password for the data submitter")
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(29, 43)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(57, 13)
        Me.lblPassword.TabIndex = 0
        Me.lblPassword.Text = "Password:"
        '
        'chkSavePassword
        '
        Me.chkSavePassword.Location = New System.Drawing.Point(24, 172)
        Me.chkSavePassword.Name = "chkSavePassword"
        Me.chkSavePassword.Size = New System.Drawing.Size(104, 23)
        Me.chkSavePassword.TabIndex = 4
        Me.chkSavePassword.Text = "Save Password"
        '
        'btnSubmit
        '
        Me.btnSubmit.Location = New System.Drawing.Point(224, 171)
        Me.btnSubmit.Name = "btnSubmit"
        Me.btnSubmit.Size = New System.Drawing.Size(75, 22)
        Me.btnSubmit.TabIndex = 6
        Me.btnSubmit.Text = "Submit"
        '
        'txtUser
        '
        Me.txtUser.Location = New System.Drawing.Point(89, 8)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Size = New System.Drawing.Size(210, 21)
        Me.txtUser.TabIndex = 1
        Me.toolTip.SetToolTip(Me.txtUser, "Enter the username for the data submitter account")
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(143, 171)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(75, 22)
        Me.btnSave.TabIndex = 5
        Me.btnSave.Text = "Save"
        Me.toolTip.SetToolTip(Me.btnSave, "Click to save EDD as a file.")
        '
        'statusText
        '
        Me.statusText.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.statusText.BackColor = System.Drawing.SystemColors.Control
        Me.statusText.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.statusText.Location = New System.Drawing.Point(-2, 208)
        Me.statusText.Name = "statusText"
        Me.statusText.Size = New System.Drawing.Size(314, 21)
        Me.statusText.TabIndex = 0
        Me.statusText.TabStop = False
        '
        'lblSubmitURL
        '
        Me.lblSubmitURL.AutoSize = True
        Me.lblSubmitURL.Location = New System.Drawing.Point(36, 77)
        Me.lblSubmitURL.Name = "lblSubmitURL"
        Me.lblSubmitURL.Size = New System.Drawing.Size(50, 13)
        Me.lblSubmitURL.TabIndex = 0
        Me.lblSubmitURL.Text = "FTP Site:"
        Me.toolTip.SetToolTip(Me.lblSubmitURL, "Please enter the FTP information in the following format: ftp://username:password" & _
                "@ftp.datasubmit.example")
        '
        'txtSubmitUrl
        '
        Me.txtSubmitUrl.Location = New System.Drawing.Point(89, 74)
        Me.txtSubmitUrl.Name = "txtSubmitUrl"
        Me.txtSubmitUrl.Size = New System.Drawing.Size(210, 21)
        Me.txtSubmitUrl.TabIndex = 3
        Me.toolTip.SetToolTip(Me.txtSubmitUrl, "Please enter the FTP information in the following format: ftp://username:password" & _
                "@ftp.datasubmit.example")
        '
        'SignSubmit
        '
        Me.AcceptButton = Me.btnSubmit
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 14)
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(311, 228)
        Me.Controls.Add(Me.txtSubmitUrl)
        Me.Controls.Add(Me.lblSubmitURL)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.statusText)
        Me.Controls.Add(Me.btnSubmit)
        Me.Controls.Add(Me.chkSavePassword)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.lblUsername)
        Me.Controls.Add(Me.txtUser)
        Me.Controls.Add(Me.lblPassword)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SignSubmit"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Sign and Submit"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class

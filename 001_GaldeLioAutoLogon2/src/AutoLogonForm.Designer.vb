<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AutoLogonForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AutoLogonForm))
        Me.lblInfo = New System.Windows.Forms.Label()
        Me.fraAutoLogon = New System.Windows.Forms.GroupBox()
        Me.optYes = New System.Windows.Forms.RadioButton()
        Me.optNo = New System.Windows.Forms.RadioButton()
        Me.DomainTextBox = New System.Windows.Forms.TextBox()
        Me.PasswordTextBox = New System.Windows.Forms.TextBox()
        Me.UsernameTextbox = New System.Windows.Forms.TextBox()
        Me.lblDomain = New System.Windows.Forms.Label()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.lblUsername = New System.Windows.Forms.Label()
        Me.OkButton = New System.Windows.Forms.Button()
        Me.fraAutoLogon.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblInfo
        '
        Me.lblInfo.Location = New System.Drawing.Point(15, 14)
        Me.lblInfo.Name = "lblInfo"
        Me.lblInfo.Size = New System.Drawing.Size(398, 32)
        Me.lblInfo.TabIndex = 0
        Me.lblInfo.Text = "This computer can be configured to automatically logon when Windows™ starts.  Ple" &
    "ase enter the automatic logon configuration details below."
        Me.lblInfo.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'fraAutoLogon
        '
        Me.fraAutoLogon.Controls.Add(Me.optYes)
        Me.fraAutoLogon.Controls.Add(Me.optNo)
        Me.fraAutoLogon.Controls.Add(Me.DomainTextBox)
        Me.fraAutoLogon.Controls.Add(Me.PasswordTextBox)
        Me.fraAutoLogon.Controls.Add(Me.UsernameTextbox)
        Me.fraAutoLogon.Controls.Add(Me.lblDomain)
        Me.fraAutoLogon.Controls.Add(Me.lblPassword)
        Me.fraAutoLogon.Controls.Add(Me.lblUsername)
        Me.fraAutoLogon.Location = New System.Drawing.Point(15, 56)
        Me.fraAutoLogon.Name = "fraAutoLogon"
        Me.fraAutoLogon.Size = New System.Drawing.Size(401, 180)
        Me.fraAutoLogon.TabIndex = 1
        Me.fraAutoLogon.TabStop = False
        '
        'optYes
        '
        Me.optYes.AutoSize = True
        Me.optYes.Location = New System.Drawing.Point(17, 53)
        Me.optYes.Name = "optYes"
        Me.optYes.Size = New System.Drawing.Size(252, 17)
        Me.optYes.TabIndex = 3
        Me.optYes.TabStop = True
        Me.optYes.Text = "Logon to Windows™ with the following account:"
        Me.optYes.UseVisualStyleBackColor = True
        '
        'optNo
        '
        Me.optNo.AutoSize = True
        Me.optNo.Location = New System.Drawing.Point(17, 19)
        Me.optNo.Name = "optNo"
        Me.optNo.Size = New System.Drawing.Size(221, 17)
        Me.optNo.TabIndex = 2
        Me.optNo.TabStop = True
        Me.optNo.Text = "Do not automatically logon to Windows™."
        Me.optNo.UseVisualStyleBackColor = True
        '
        'DomainTextBox
        '
        Me.DomainTextBox.Location = New System.Drawing.Point(121, 139)
        Me.DomainTextBox.Name = "DomainTextBox"
        Me.DomainTextBox.Size = New System.Drawing.Size(208, 20)
        Me.DomainTextBox.TabIndex = 9
        '
        'PasswordTextBox
        '
        Me.PasswordTextBox.Location = New System.Drawing.Point(121, 113)
        Me.PasswordTextBox.Name = "PasswordTextBox"
        Me.PasswordTextBox.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.PasswordTextBox.Size = New System.Drawing.Size(208, 20)
        Me.PasswordTextBox.TabIndex = 7
        '
        'UsernameTextbox
        '
        Me.UsernameTextbox.Location = New System.Drawing.Point(121, 87)
        Me.UsernameTextbox.Name = "UsernameTextbox"
        Me.UsernameTextbox.Size = New System.Drawing.Size(208, 20)
        Me.UsernameTextbox.TabIndex = 5
        '
        'lblDomain
        '
        Me.lblDomain.AutoSize = True
        Me.lblDomain.Location = New System.Drawing.Point(56, 142)
        Me.lblDomain.Name = "lblDomain"
        Me.lblDomain.Size = New System.Drawing.Size(46, 13)
        Me.lblDomain.TabIndex = 8
        Me.lblDomain.Text = "Domain:"
        '
        'lblPassword
        '
        Me.lblPassword.AutoSize = True
        Me.lblPassword.Location = New System.Drawing.Point(56, 116)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(56, 13)
        Me.lblPassword.TabIndex = 6
        Me.lblPassword.Text = "Password:"
        '
        'lblUsername
        '
        Me.lblUsername.AutoSize = True
        Me.lblUsername.Location = New System.Drawing.Point(55, 90)
        Me.lblUsername.Name = "lblUsername"
        Me.lblUsername.Size = New System.Drawing.Size(58, 13)
        Me.lblUsername.TabIndex = 4
        Me.lblUsername.Text = "Username:"
        '
        'OkButton
        '
        Me.OkButton.Location = New System.Drawing.Point(341, 250)
        Me.OkButton.Name = "OkButton"
        Me.OkButton.Size = New System.Drawing.Size(75, 23)
        Me.OkButton.TabIndex = 10
        Me.OkButton.Text = "OK"
        Me.OkButton.UseVisualStyleBackColor = True
        '
        'AutoLogonForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(428, 288)
        Me.Controls.Add(Me.OkButton)
        Me.Controls.Add(Me.fraAutoLogon)
        Me.Controls.Add(Me.lblInfo)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AutoLogonForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Windows Automatic Logon"
        Me.fraAutoLogon.ResumeLayout(False)
        Me.fraAutoLogon.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblInfo As System.Windows.Forms.Label
    Friend WithEvents fraAutoLogon As System.Windows.Forms.GroupBox
    Friend WithEvents DomainTextBox As System.Windows.Forms.TextBox
    Friend WithEvents PasswordTextBox As System.Windows.Forms.TextBox
    Friend WithEvents UsernameTextbox As System.Windows.Forms.TextBox
    Friend WithEvents lblDomain As System.Windows.Forms.Label
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents lblUsername As System.Windows.Forms.Label
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents optYes As System.Windows.Forms.RadioButton
    Friend WithEvents optNo As System.Windows.Forms.RadioButton

End Class

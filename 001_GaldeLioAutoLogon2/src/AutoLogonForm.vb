Public Class AutoLogonForm

    Private Sub UsernameTextbox_Enter(sender As Object, e As EventArgs) Handles UsernameTextbox.Enter
        ' SelectAll is queued so it runs after focus handling finishes; run at once, a mouse click
        ' entering the box can undo the selection.
        BeginInvoke(Sub() UsernameTextbox.SelectAll())
    End Sub

    Private Sub PasswordTextBox_Enter(sender As Object, e As EventArgs) Handles PasswordTextBox.Enter
        BeginInvoke(Sub() PasswordTextBox.SelectAll())
    End Sub

    Private Sub DomainTextBox_Enter(sender As Object, e As EventArgs) Handles DomainTextBox.Enter
        BeginInvoke(Sub() DomainTextBox.SelectAll())
    End Sub

    Private Sub AutoLogonForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim winlogonRegKey As Microsoft.Win32.RegistryKey

        winlogonRegKey = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon")

        If Not winlogonRegKey Is Nothing Then
            ' Val takes the leading number of the stored text, so "1" checks Yes while "0" or text
            ' without leading digits gives 0.
            optYes.Checked = Val(winlogonRegKey.GetValue("AutoAdminLogon")) > 0

            ' Called by hand because setting Checked to the value it already has raises no
            ' CheckedChanged, which would leave the boxes out of step.
            EnableLogonControls(Me, New EventArgs())

            UsernameTextbox.Text = CStr(winlogonRegKey.GetValue("DefaultUserName"))
            PasswordTextBox.Text = CStr(winlogonRegKey.GetValue("DefaultPassword"))
            DomainTextBox.Text = CStr(winlogonRegKey.GetValue("DefaultDomainName"))

            winlogonRegKey.Close()
        Else
            optYes.Checked = True
        End If
    End Sub

    Protected Friend Sub OkButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OkButton.Click
        Dim winlogonRegKey As Microsoft.Win32.RegistryKey

        Try
            ' When access is refused, the Catch leaves winlogonRegKey as Nothing, so every write
            ' below is skipped.
            winlogonRegKey = My.Computer.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon", True)
        Catch ex As Exception When TypeOf ex Is Security.SecurityException OrElse TypeOf ex Is UnauthorizedAccessException
            ' Without administrator rights the key cannot be opened for writing: this is said, and
            ' the form closes as below.
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        If Not winlogonRegKey Is Nothing Then
            winlogonRegKey.SetValue("AutoAdminLogon", IIf(optYes.Checked, 1, 0), Microsoft.Win32.RegistryValueKind.DWord)

            winlogonRegKey.SetValue("DefaultUserName", UsernameTextbox.Text.Trim(), Microsoft.Win32.RegistryValueKind.String)
            ' All three values are trimmed, so spaces at either end of the password are dropped.
            ' With automatic logon off, the cleartext password is removed instead of kept.
            If optYes.Checked Then
                winlogonRegKey.SetValue("DefaultPassword", PasswordTextBox.Text.Trim(), Microsoft.Win32.RegistryValueKind.String)
            Else
                winlogonRegKey.DeleteValue("DefaultPassword", False)
            End If
            winlogonRegKey.SetValue("DefaultDomainName", DomainTextBox.Text.Trim(), Microsoft.Win32.RegistryValueKind.String)

            winlogonRegKey.Close()
        End If

        Me.Close()
    End Sub

    Private Sub EnableLogonControls(ByVal sender As Object, ByVal e As System.EventArgs) Handles optYes.CheckedChanged, optNo.CheckedChanged
        Dim blnEnable As Boolean
        Dim clrBackColor As Color

        If optYes.Checked Then
            blnEnable = True
            clrBackColor = SystemColors.Window
        Else
            blnEnable = False
            clrBackColor = SystemColors.ButtonFace
        End If

        ' Keeps the two options opposite even on the direct call from load, where only optYes was
        ' set.
        optNo.Checked = Not optYes.Checked

        UsernameTextbox.Enabled = blnEnable
        UsernameTextbox.BackColor = clrBackColor

        PasswordTextBox.Enabled = blnEnable
        PasswordTextBox.BackColor = clrBackColor

        DomainTextBox.Enabled = blnEnable
        DomainTextBox.BackColor = clrBackColor
    End Sub

    Private Sub UsernameTextbox_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles UsernameTextbox.LostFocus
        If UsernameTextbox.Text Like "*\*" Then
            If DomainTextBox.Text.Trim().Length = 0 Then
                DomainTextBox.Text = UsernameTextbox.Text.Substring(0, UsernameTextbox.Text.IndexOf("\")).ToUpper()
                UsernameTextbox.Text = UsernameTextbox.Text.Substring(UsernameTextbox.Text.IndexOf("\") + 1)
            End If
        End If
    End Sub
End Class

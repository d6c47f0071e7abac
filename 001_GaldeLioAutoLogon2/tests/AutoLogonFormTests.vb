''' <summary>
''' What the form does (show, Yes/No, domain split, select on entry, OK) through AutoLogonForm as the
''' program shows it, against the Winlogon key in HKLM
''' (under Mono: /etc/mono/registry/LocalMachine). One class, so the tests never run at once.
''' </summary>
Public Class AutoLogonFormTests
    Implements IDisposable

    ''' <summary>
    ''' Path of the Winlogon key under HKLM. Every test and Dispose open it, and the form under test
    ''' reads and writes the same key.
    ''' </summary>
    Private Const WinlogonKey As String = "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon"
    ''' <summary>
    ''' Records whether the key was there before the test. Dispose uses it to choose between
    ''' deleting only the four values the tests touch and deleting the whole key the test created.
    ''' </summary>
    Private ReadOnly _keyExisted As Boolean
    ''' <summary>
    ''' Holds every form ShowForm opened, so Dispose can close them all even when an assertion
    ''' failed partway.
    ''' </summary>
    Private ReadOnly _forms As New List(Of Form)

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this constructor and Dispose bracket every
    ''' single test.
    ''' </summary>
    Public Sub New()
        ' OpenSubKey without the writable flag opens read-only and returns Nothing when the key is
        ' missing.
        Using key = Registry.LocalMachine.OpenSubKey(WinlogonKey)
            _keyExisted = key IsNot Nothing
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each f In _forms
            f.Dispose()
        Next
        If _keyExisted Then
            Using key = Registry.LocalMachine.OpenSubKey(WinlogonKey, True)
                For Each name In {"AutoAdminLogon", "DefaultUserName", "DefaultPassword", "DefaultDomainName"}
                    ' With False, DeleteValue does not throw for a value that is absent. Values
                    ' other than these four are left as they were.
                    key.DeleteValue(name, False)
                Next
            End Using
        Else
            ' With False, a missing key is not an error.
            Registry.LocalMachine.DeleteSubKeyTree(WinlogonKey, False)
        End If
    End Sub

    ''' <summary>
    ''' Passing strings to SetValue stores string values, so AutoAdminLogon goes in as "0" or "1"
    ''' rather than as a number.
    ''' </summary>
    Private Shared Sub StoreValues(autoAdminLogon As String, user As String, password As String, domain As String)
        Using key = Registry.LocalMachine.CreateSubKey(WinlogonKey)
            key.SetValue("AutoAdminLogon", autoAdminLogon)
            key.SetValue("DefaultUserName", user)
            key.SetValue("DefaultPassword", password)
            key.SetValue("DefaultDomainName", domain)
        End Using
    End Sub

    ''' <summary>
    ''' DoEvents after Show and Activate lets the form's load and activation handlers run before the
    ''' test reads its controls.
    ''' </summary>
    Private Function ShowForm() As AutoLogonForm
        Dim f As New AutoLogonForm
        _forms.Add(f)
        f.Show()
        f.Activate()
        Application.DoEvents()
        Return f
    End Function

    ''' <summary>
    ''' DoEvents lets the focus change's Enter and Leave handlers run before the test goes on.
    ''' </summary>
    Private Shared Sub MoveFocus(control As Control)
        control.Focus()
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub ShowsStoredValues()
        ' A stored "0" should show No selected and the fields disabled.
        StoreValues("0", "ann", "secret", "CORP")
        Dim f = ShowForm()
        Assert.True(f.optNo.Checked)
        Assert.False(f.optYes.Checked)
        Assert.Equal("ann", f.UsernameTextbox.Text)
        Assert.Equal("secret", f.PasswordTextBox.Text)
        Assert.Equal("CORP", f.DomainTextBox.Text)
        Assert.False(f.UsernameTextbox.Enabled)

        ' A second form reads the key afresh. Here "1" selects Yes, and the empty password and
        ' domain load as blanks.
        StoreValues("1", "bob", "", "")
        f = ShowForm()
        Assert.True(f.optYes.Checked)
        Assert.Equal("bob", f.UsernameTextbox.Text)
        Assert.True(f.UsernameTextbox.Enabled)
    End Sub

    <Fact>
    Public Sub WithNoKeyChoosesYesAndLeavesFieldsBlank()
        ' Called without False, DeleteSubKeyTree throws for a missing key, hence the guard. The
        ' test needs the key absent.
        If _keyExisted Then Registry.LocalMachine.DeleteSubKeyTree(WinlogonKey)
        Dim f = ShowForm()
        Assert.True(f.optYes.Checked)
        Assert.Equal("", f.UsernameTextbox.Text)
        Assert.Equal("", f.PasswordTextBox.Text)
        Assert.Equal("", f.DomainTextBox.Text)
    End Sub

    <Fact>
    Public Sub NoDisablesAndGreysTheFieldsAndYesEnablesThem()
        StoreValues("1", "ann", "secret", "CORP")
        Dim f = ShowForm()
        ' Setting Checked from code raises CheckedChanged as a click would, so the handlers run at
        ' once.
        f.optNo.Checked = True
        For Each box In {f.UsernameTextbox, f.PasswordTextBox, f.DomainTextBox}
            Assert.False(box.Enabled)
            ' Disabled fields are expected in ButtonFace, and enabled ones in Window.
            Assert.Equal(SystemColors.ButtonFace, box.BackColor)
        Next
        f.optYes.Checked = True
        ' The two options are one group, so checking Yes unchecks No.
        Assert.False(f.optNo.Checked)
        For Each box In {f.UsernameTextbox, f.PasswordTextBox, f.DomainTextBox}
            Assert.True(box.Enabled)
            Assert.Equal(SystemColors.Window, box.BackColor)
        Next
    End Sub

    <Fact>
    Public Sub DomainIsSplitFromUsernameOnlyWhileDomainIsBlank()
        StoreValues("1", "", "", "")
        Dim f = ShowForm()
        MoveFocus(f.UsernameTextbox)
        ' Worked case: with the domain blank, leaving "corp\ann" should yield domain "CORP"
        ' (upper-cased) and user "ann".
        f.UsernameTextbox.Text = "corp\ann"
        MoveFocus(f.PasswordTextBox)
        Assert.Equal("CORP", f.DomainTextBox.Text)
        Assert.Equal("ann", f.UsernameTextbox.Text)

        ' Once the domain is not blank, the same entry must stay as typed and the domain
        ' unchanged.
        f.DomainTextBox.Text = "HOME"
        MoveFocus(f.UsernameTextbox)
        f.UsernameTextbox.Text = "corp\ann"
        MoveFocus(f.PasswordTextBox)
        Assert.Equal("HOME", f.DomainTextBox.Text)
        Assert.Equal("corp\ann", f.UsernameTextbox.Text)
    End Sub

    <Fact>
    Public Sub EnteringAFieldSelectsItsText()
        StoreValues("1", "ann", "secret", "CORP")
        Dim f = ShowForm()
        For Each box In {f.UsernameTextbox, f.PasswordTextBox, f.DomainTextBox}
            ' Focus leaves the box first and its selection is cleared. Entering it again is then a
            ' fresh Enter, and a full selection can only come from the form.
            MoveFocus(f.OkButton)
            box.Select(0, 0)
            MoveFocus(box)
            Assert.Equal(0, box.SelectionStart)
            Assert.Equal(box.Text.Length, box.SelectionLength)
        Next
    End Sub

    <Fact>
    Public Sub OkWritesTheTrimmedValuesAndCloses()
        StoreValues("0", "", "", "")
        Dim f = ShowForm()
        ' Values are padded with spaces so the saved ones show the trimming.
        f.UsernameTextbox.Text = "  ann "
        f.PasswordTextBox.Text = " secret  "
        f.DomainTextBox.Text = " CORP "
        f.optYes.Checked = True
        f.OkButton.PerformClick()
        ' Lets the close that OK triggers finish before Visible is checked.
        Application.DoEvents()

        Assert.False(f.Visible)
        Using key = Registry.LocalMachine.OpenSubKey(WinlogonKey)
            ' The form writes AutoAdminLogon as a DWord, though StoreValues left a string there.
            Assert.Equal(RegistryValueKind.DWord, key.GetValueKind("AutoAdminLogon"))
            Assert.Equal(1, key.GetValue("AutoAdminLogon"))
            Assert.Equal("ann", key.GetValue("DefaultUserName"))
            Assert.Equal("secret", key.GetValue("DefaultPassword"))
            Assert.Equal("CORP", key.GetValue("DefaultDomainName"))
        End Using

        ' No turns automatic logon off and leaves no cleartext password behind.
        f = ShowForm()
        ' OK with No writes 0, keeps the user name and removes DefaultPassword, so GetValue
        ' returns Nothing.
        f.optNo.Checked = True
        f.OkButton.PerformClick()
        Using key = Registry.LocalMachine.OpenSubKey(WinlogonKey)
            Assert.Equal(0, key.GetValue("AutoAdminLogon"))
            Assert.Equal("ann", key.GetValue("DefaultUserName"))
            Assert.Null(key.GetValue("DefaultPassword"))
        End Using
    End Sub
End Class

Imports System.IO
Imports System.Windows
Imports System.Windows.Markup
Imports Microsoft.Win32
Imports Prism.Commands

''' <summary>
''' The window is its own DataContext, so its XAML binds straight to these commands and properties,
''' and changes reach the UI through PropertyChanged.
''' </summary>
Public Class OptionsWindow
    Implements System.ComponentModel.INotifyPropertyChanged

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub


    ''' <summary>
    ''' Holds a handle only while the AutoLogon tool runs; the Exited handler disposes it and sets
    ''' it back to Nothing.
    ''' </summary>
    Private _autoLogon2Process As Process

    Private _BrowseForLogFolderCommand As New DelegateCommand(AddressOf BrowseForLogFolder)
    Public ReadOnly Property BrowseForLogFolderCommand As DelegateCommand
        Get
            Return _BrowseForLogFolderCommand
        End Get
    End Property

    Private Sub BrowseForLogFolder()
        Dim path As String = GaldeLio.Common6.UI.BrowseForFolder.ShowDialog(FindParent(Of Window)(Me), "Select Logs folder", Settings.LogLocation)
        ' String comparison treats Nothing as "", so a cancelled dialog returning Nothing or ""
        ' leaves LogLocation unchanged.
        If path > "" Then Settings.LogLocation = path
    End Sub

    Private _ChangePasswordCommand As New DelegateCommand(AddressOf ChangePassword)
    Public ReadOnly Property ChangePasswordCommand As DelegateCommand
        Get
            Return _ChangePasswordCommand
        End Get
    End Property

    ''' <summary>
    ''' Only the MD5 checksum of the new password is stored. AllowBlankPasswords stays False, so a
    ''' blank entry is rejected.
    ''' </summary>
    Private Sub ChangePassword()
        Dim w As New EditPasswordWindow()

        w.Owner = Me

        If w.ShowDialog() = True Then
            Settings.Password = GetMD5CheckSum(w.NewPasswordBox.Password)
            ' Password is changed on the settings object directly rather than through the Settings
            ' setter, so PasswordText must be notified here.
            NotifyPropertyChanged("PasswordText")
        End If
    End Sub

    Private _Settings As BSSettings
    Public Property Settings As BSSettings
        Get
            Return _Settings
        End Get
        Set(value As BSSettings)
            ' When the field is still Nothing, even assigning Nothing raises both notifications.
            If _Settings Is Nothing OrElse Not _Settings.Equals(value) Then
                _Settings = value
                ' Supplies an empty UpdatesSettings object so the update options have an object to
                ' edit.
                If _Settings IsNot Nothing AndAlso _Settings.UpdatesSettings Is Nothing Then _Settings.UpdatesSettings = New GaldeLio.Common6.Updates.UpdatesSettings()
                NotifyPropertyChanged("Settings")
                NotifyPropertyChanged("PasswordText")
            End If
        End Set
    End Property

    Public ReadOnly Property PasswordText As String
        Get
            ' Either a missing Settings or a Nothing Password gives "No password set"; an empty
            ' string still counts as set.
            If _Settings?.Password Is Nothing Then Return "No password set"
            Return "You have set a password"
        End Get
    End Property

    Private _AutoLogonInfoText As String
    Public Property AutoLogonInfoText As String
        Get
            Return _AutoLogonInfoText
        End Get
        Set(value As String)
            If _AutoLogonInfoText Is Nothing OrElse Not _AutoLogonInfoText.Equals(value) Then
                _AutoLogonInfoText = value
                NotifyPropertyChanged("AutoLogonInfoText")
            End If
        End Set
    End Property

    Private _AutoLogonUsername As String
    Public Property AutoLogonUsername As String
        Get
            Return _AutoLogonUsername
        End Get
        Set(value As String)
            If _AutoLogonUsername Is Nothing OrElse Not _AutoLogonUsername.Equals(value) Then
                _AutoLogonUsername = value
                NotifyPropertyChanged("AutoLogonUsername")
            End If
        End Set
    End Property

    Private _ChangeAutoLogonCommand As New DelegateCommand(AddressOf ChangeAutoLogon, AddressOf CanChangeAutoLogon)
    Public ReadOnly Property ChangeAutoLogonCommand As DelegateCommand
        Get
            Return _ChangeAutoLogonCommand
        End Get
    End Property

    ''' <summary>
    ''' Keeps the command disabled while the tool runs, so only one copy is started from here.
    ''' </summary>
    Private Function CanChangeAutoLogon() As Boolean
        Return Not AutoLogonActive
    End Function

    Private _AutoLogonActive As Boolean
    Public Property AutoLogonActive As Boolean
        Get
            Return _AutoLogonActive
        End Get
        Set(value As Boolean)
            If Not _AutoLogonActive.Equals(value) Then
                _AutoLogonActive = value
                NotifyPropertyChanged("AutoLogonActive")
                ' Makes bound buttons query CanChangeAutoLogon again as soon as the state flips.
                ChangeAutoLogonCommand.RaiseCanExecuteChanged()
            End If
        End Set
    End Property

    Private Sub ChangeAutoLogon()
        ' The registered location is tried first; if the value is missing, "" comes back and the
        ' Common Program Files (x86) path is tried next.
        Dim autoLogonLocation As String = BRRegistry.ReadString(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, "SOFTWARE\PrinoVik\Utils\AutoLogon v2", "AppLocation", "")

        Dim wasFileFound As Boolean = CheckFileExists(autoLogonLocation)

        If Not wasFileFound Then
            autoLogonLocation = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFilesX86), "GaldeLio Shared", "AutoLogon", "AutoLogon2.exe")
            wasFileFound = CheckFileExists(autoLogonLocation)
        End If

        If Not wasFileFound Then
            MessageBox.Show(String.Format("The AutoLogon configuration tool was not found in '{0}'", autoLogonLocation), GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        ' After the tool closes, the handler re-reads the Winlogon settings so the window shows
        ' any changes, releases the process, and only then re-enables the command.
        Dim ProcessOnExited As EventHandler =
            Sub(sender As Object, e As EventArgs)
                ReadAutoLogonInfo()

                _autoLogon2Process.Dispose()
                _autoLogon2Process = Nothing

                AutoLogonActive = False
            End Sub

        Try
            _autoLogon2Process = New Process()

            ' Exited is never raised unless this is True.
            _autoLogon2Process.EnableRaisingEvents = True

            _autoLogon2Process.StartInfo.FileName = autoLogonLocation

            AddHandler _autoLogon2Process.Exited, ProcessOnExited

            _autoLogon2Process.Start()

            ' Set only after Start succeeds, so a failed start leaves the command enabled.
            AutoLogonActive = True

        Catch ex As Exception
            ReportError("opening the AutoLogon configuration tool", ex, False)
        End Try
    End Sub

    Private Sub ReadAutoLogonInfo()
        Dim regLocation As String = "SOFTWARE\Microsoft\Windows NT\CurrentVersion\Winlogon"

        Try
            ' Asking for the 64-bit view makes a 32-bit process read the real SOFTWARE key rather
            ' than its redirected copy.
            Using hklm As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
                Using regKey As RegistryKey = hklm.OpenSubKey(regLocation)
                    ' A missing value reads as 0. A missing key or a non-numeric value throws and
                    ' is reported by the Catch below.
                    If CInt(regKey.GetValue("AutoAdminLogon", 0)) = 0 Then
                        AutoLogonInfoText = "This computer is not configured to automatically log in to Windows."
                        AutoLogonUsername = Nothing
                    Else
                        Dim domain As Object = regKey.GetValue("DefaultDomainName")
                        Dim user As Object = regKey.GetValue("DefaultUserName")

                        If domain > "" Then
                            user = domain & "\" & user
                        End If

                        AutoLogonUsername = user

                        AutoLogonInfoText = "This computer will automatically log in to Windows as:"
                    End If
                End Using
            End Using

        Catch ex As Exception
            ReportError("reading the Windows AutoLogon configuration", ex, False)
        End Try
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click
        ' Settings must already be assigned here, or this line throws.
        If String.IsNullOrWhiteSpace(Settings.LogLocation) Then
            MessageBox.Show("You have not specified a Log location.", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        DialogResult = True
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As RoutedEventArgs) Handles CancelButton.Click
        DialogResult = False
    End Sub

    Private Sub OptionsWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' set windows language for correct number formatting
        Language = XmlLanguage.GetLanguage(System.Threading.Thread.CurrentThread.CurrentCulture.Name)

        ' disable the title bar buttons
        RemoveWindowControlBoxes(Me)

        ' Bindings resolve only once this is set, after load; the caller's Settings is then picked
        ' up through the property.
        DataContext = Me

        ' Fills the AutoLogon text and user name for the first display.
        ReadAutoLogonInfo()
    End Sub
End Class

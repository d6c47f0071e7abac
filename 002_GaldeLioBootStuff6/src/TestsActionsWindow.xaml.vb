' A WPF dialog for editing the primary and alternate BSSequence held by a BSContext. The
' constructor lists the audio capture and render devices on two parallel tasks and waits for both.
' It passes the two lists to both test controls, then assigns the sequences, whose setters push
' each one into its own control. The OK handler validates every enabled sequence and stops with a
' message at the first problem. Only when all checks pass does it log the change, copy the
' alternate sequence's enabled flag into the settings and close with True.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Markup
Imports GaldeLio.Common6
Imports GaldeLio.Smx6
Public Class TestsActionsWindow
    Implements INotifyPropertyChanged

#Region "Property Change Notifications"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
#End Region


    ''' <summary>
    ''' Supplies both sequences. On OK it receives the log entry and the UseAlternateSequence
    ''' setting.
    ''' </summary>
    Private _context As BSContext

    Public Sub New(context As BSContext)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _context = context

        ' Set before the sequences are assigned, so the PropertyChanged events their setters raise
        ' reach bindings that already point here.
        DataContext = Me

        ' Each task fills only its own field, so the two lists can be built at the same time.
        Dim inTask = Task.Run(Sub() EnumWaveInDevs())
        Dim outTask = Task.Run(Sub() EnumWaveOutDevs())

        ' Blocks the constructor until both lists are filled, because the lines below read the
        ' fields. If either task throws, WaitAll throws an AggregateException and the window is
        ' not created.
        Task.WaitAll(inTask, outTask)
        ' Either list may be Nothing when the enumerator reported no devices of that kind.
        PrimaryTestsControl.AudioInDevices = _AudioInDevices
        PrimaryTestsControl.AudioOutDevices = _AudioOutDevices
        AlternateTestsControl.AudioInDevices = _AudioInDevices
        AlternateTestsControl.AudioOutDevices = _AudioOutDevices

        ' Assigned through the properties, not the fields, so the setters also hand each sequence
        ' to its test control.
        PrimarySequence = context.PrimarySequence
        AlternateSequence = context.AlternateSequence
    End Sub

    Private Sub TestsActionsWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Language = XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)
        HelperWpf.RemoveWindowControlBoxes(Me)
    End Sub

    Private Sub OkButton_Click(sender As Object, e As RoutedEventArgs) Handles OkButton.Click

        'conditions to check...
        'If any Action is enabled, check it's file existence in case of typo
        'if any sequence is not enabled, skip checks
        'If ping, check ip address
        'If Wait, check number of seconds
        'If SQL, call CheckSettingsValid
        'If Share, check share name
        'If Drive, check drive letter

        Dim AppTitle = ___BRGeneral.GetApplicationTitle()

        ' The primary sequence must always have an action, whatever its IsEnabled value.
        If PrimarySequence.Actions.Count = 0 Then
            MessageBox.Show("You have not added any Primary Actions to run.", AppTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        If AlternateSequence.IsEnabled AndAlso AlternateSequence.Actions.Count = 0 Then
            MessageBox.Show("You have not added any Alternate Actions to run.", AppTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        ' Using the alternate sequence requires at least one enabled primary test.
        If AlternateSequence.IsEnabled AndAlso PrimarySequence.EnabledTests.Count = 0 Then
            MessageBox.Show("You must select at least 1 Primary test to use if you want to use the Alternate Sequence.", AppTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If


        ' Pass 1 checks the primary sequence and pass 2 the alternate. A disabled sequence skips
        ' every check below, and any failure exits with the dialog still open.
        For seqCount = 1 To 2
            Dim seq = If(seqCount = 1, PrimarySequence, AlternateSequence)
            If seq.IsEnabled Then
                Dim prefix = If(seqCount = 1, "Primary", "Alternate")

                'Check actions exist
                For Each act In seq.Actions
                    ' A missing action file is only a warning. Yes moves on to the next action,
                    ' and No cancels the save.
                    If act.IsEnabled Then
                        If Not ___BRGeneral.CheckFileExists(act.Path) Then
                            If MessageBox.Show($"{prefix} Action '{act.DisplayName}' was not found at '{act.Path}'.{vbLf}{vbLf}Do you want to save anyway ?", AppTitle, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.No Then
                                Exit Sub
                            End If
                        End If
                    End If
                Next

                'Ping Tests
                If seq.PingTest.IsEnabled AndAlso String.IsNullOrWhiteSpace(seq.PingTest.Data) Then
                    ' The ping, wait, share and drive checks reject only blank or whitespace data.
                    ' The content's format is not checked here.
                    MessageBox.Show($"{prefix} Test: You have not entered an address to Ping.", AppTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Exit Sub
                End If

                'Wait Tests
                If seq.WaitTest.IsEnabled AndAlso String.IsNullOrWhiteSpace(seq.WaitTest.Data) Then
                    MessageBox.Show($"{prefix} Test: You have not entered a number of seconds to wait for.", AppTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Exit Sub
                End If

                'SQL Tests
                If seq.SQLServerTest.IsEnabled Then
                    ' The test data is expected to be JSON for SqlConnectionSettings. A
                    ' deserialization error, a null result (its method call then throws) or a
                    ' failed settings check all leave this False.
                    Dim IsValidSQL = False
                    Try
                        Dim sql = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SqlConnectionSettings)(seq.SQLServerTest.Data)
                        IsValidSQL = sql.CheckSettingsValid(True)
                    Catch ex As Exception
                    End Try


                    If Not IsValidSQL Then
                        MessageBox.Show($"{prefix} Test: You have not entered a valid SQL Server instance to check for.", AppTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        Exit Sub
                    End If
                End If

                'Shares
                If seq.ShareTest.IsEnabled AndAlso String.IsNullOrWhiteSpace(seq.ShareTest.Data) Then
                    MessageBox.Show($"{prefix} Test: You have not entered a share name to check for.", AppTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Exit Sub
                End If

                'Drives
                If seq.DriveTest.IsEnabled AndAlso String.IsNullOrWhiteSpace(seq.DriveTest.Data) Then
                    MessageBox.Show($"{prefix} Test: You have not selected a drive letter to check for.", AppTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                    Exit Sub
                End If

                'Audio In test
                If seq.AudioInTest.IsEnabled Then
                    Dim IsValidAudio = False
                    Try
                        Dim Info = Newtonsoft.Json.JsonConvert.DeserializeObject(Of BSAudioDeviceInfo)(seq.AudioInTest.Data)
                        ' VB compares Nothing as an empty string, so a null Info or Name gives
                        ' False. A name such as "Mic" compares greater than "" and gives True.
                        IsValidAudio = Info?.Name > ""
                    Catch ex As Exception
                    End Try


                    If Not IsValidAudio Then
                        MessageBox.Show($"{prefix} Test: You have not selected an Audio In device to check for.", AppTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        Exit Sub
                    End If
                End If

                'Audio Out test
                If seq.AudioOutTest.IsEnabled Then
                    ' Same rule as the audio-in check, applied to the render-device data.
                    Dim IsValidAudio = False
                    Try
                        Dim Info = Newtonsoft.Json.JsonConvert.DeserializeObject(Of BSAudioDeviceInfo)(seq.AudioOutTest.Data)
                        IsValidAudio = Info?.Name > ""
                    Catch ex As Exception
                    End Try


                    If Not IsValidAudio Then
                        MessageBox.Show($"{prefix} Test: You have not selected an Audio Out device to check for.", AppTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        Exit Sub
                    End If
                End If
            End If

        Next

        ' Reached only when every enabled sequence passed. Logging and the settings update happen
        ' before DialogResult closes the window.
        _context.WriteToLogFile("Tests and Actions Changed")
        ' Read from the context's alternate sequence, the same object this window was given in the
        ' constructor.
        _context.Settings.UseAlternateSequence = _context.AlternateSequence.IsEnabled

        DialogResult = True
    End Sub

    Private _PrimarySequence As BSSequence
    Public Property PrimarySequence As BSSequence
        Get
            Return _PrimarySequence
        End Get
        Set(value As BSSequence)
            ' Besides notifying, the setter keeps PrimaryTestsControl pointing at the current
            ' sequence, so replace the sequence only through this property.
            If _PrimarySequence Is Nothing OrElse Not _PrimarySequence.Equals(value) Then
                _PrimarySequence = value
                PrimaryTestsControl.BootSequence = _PrimarySequence
                NotifyPropertyChanged("PrimarySequence")
            End If
        End Set
    End Property

    Private _AlternateSequence As BSSequence
    Public Property AlternateSequence As BSSequence
        Get
            Return _AlternateSequence
        End Get
        Set(value As BSSequence)
            ' Mirrors the primary setter for AlternateTestsControl.
            If _AlternateSequence Is Nothing OrElse Not _AlternateSequence.Equals(value) Then
                _AlternateSequence = value
                AlternateTestsControl.BootSequence = _AlternateSequence
                NotifyPropertyChanged("AlternateSequence")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Written on a worker thread by EnumWaveInDevs and read only after Task.WaitAll in the
    ''' constructor.
    ''' </summary>
    Private _AudioInDevices As List(Of BSAudioDeviceInfo)

    Private _AudioOutDevices As List(Of BSAudioDeviceInfo)

    Private Sub EnumWaveInDevs()

        ' EnumerateDevices fills the enumerator's CaptureDevices. Each entry is reduced to a
        ' BSAudioDeviceInfo holding its name and id.
        SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Capture)
        If SmxDeviceEnumerator.CaptureDevices Is Nothing Then
            _AudioInDevices = Nothing
            Exit Sub
        End If

        _AudioInDevices = SmxDeviceEnumerator.CaptureDevices.Select(Function(d) New BSAudioDeviceInfo(d.Name, d.Id)).ToList

    End Sub
    Private Sub EnumWaveOutDevs()
        ' The render-device counterpart of EnumWaveInDevs, feeding the audio-out list.
        SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Render)
        If SmxDeviceEnumerator.RenderDevices Is Nothing Then
            _AudioOutDevices = Nothing
            Exit Sub
        End If

        _AudioOutDevices = SmxDeviceEnumerator.RenderDevices.Select(Function(d) New BSAudioDeviceInfo(d.Name, d.Id)).ToList

    End Sub

End Class

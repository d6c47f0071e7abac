Imports NetSparkleUpdater.Enums
Imports System.Windows
Imports System.Windows.Input
Imports System.ComponentModel
Imports System.Threading
Imports Prism.Commands
Imports System.IO
Imports System.Reflection
Imports NetSparkleUpdater
Imports Hardcodet.Wpf.TaskbarNotification
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI

''' <summary>
''' Main window of the app and the data source for its own bindings: it exposes Prism
''' DelegateCommands that the XAML binds to and forwards them to the shared BSContext, which runs
''' the primary and alternate test-and-action sequences. Loaded sets DataContext to this window,
''' creates the close-cancellation token and starts the sequences. It also asks the updater for a
''' new version on a pool thread. Editing tests or options asks for the admin password when one is
''' set, stops the context, edits a clone in a modal window and copies values back only when the
''' dialog returns True. When the context raises SequencesComplete, the window minimizes to the tray
''' and may count down to closing itself; Closed then runs the application's own shutdown before
''' ending WPF.
''' </summary>
Public Class MainWindow
    Implements INotifyPropertyChanged

    Private _CloseTask As Task
    ''' <summary>
    ''' Cancels the close-on-completion countdown. It is created in Loaded and replaced with a fresh
    ''' source each time the user restarts the tests, because a cancelled source cannot be reused.
    ''' </summary>
    Private _CloseCancelToken As CancellationTokenSource
    Private _CloseMessageWindow As MessageWindow

#Region "Property Notification"

    ''' <summary>
    ''' Raises PropertyChanged so bindings on this window refresh; each property setter below calls
    ''' it only when the value actually changes.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region
    ''' <summary>
    ''' Updater taken from the application in the constructor; it may be Nothing, which Loaded
    ''' checks before the quiet update check.
    ''' </summary>
    Private WithEvents _SparkleHandler As SparkleUpdater

    Private Sub _SparkleHandler_UpdateDetected(ByVal sender As Object, ByVal e As NetSparkleUpdater.Events.UpdateDetectedEventArgs) Handles _SparkleHandler.UpdateDetected
        Try
            ' The updater may raise this event off the UI thread, so the flag that bindings watch
            ' is set through DispatchService.
            DispatchService.InvokeAsync(Sub() UpdateAvailable = True)
        Catch ex As Exception
            '***** squash and all is well (technically, it isn't but telling the user this will only throw into concern
        End Try
    End Sub

#Region "Constructor"

    ''' <summary>
    ''' Context must be assigned before Loaded runs, because Loaded reads its Settings and starts
    ''' its sequences.
    ''' </summary>
    Public Sub New(newContext As BSContext)

        InitializeComponent()

        Context = newContext
        _SparkleHandler = My.Application.SparkleHandler
    End Sub

#End Region

#Region "Commands"

    Public ReadOnly Property CheckForUpdatesCommand As New DelegateCommand(AddressOf CheckForUpdates)

    ''' <summary>
    ''' Asks the updater at user request and shows its update dialog only when the status is
    ''' UpdateAvailable; any other status ends quietly, and errors go to ReportError with the action
    ''' name.
    ''' </summary>
    Private Async Sub CheckForUpdates()

        Try
            Dim updateInfo As UpdateInfo = Await _SparkleHandler?.CheckForUpdatesAtUserRequest(False)

            Select Case updateInfo.Status
                Case UpdateStatus.UpdateAvailable
                    ' Can disable this if you execute your own UI when UpdateDetecgted event is thrown
                    _SparkleHandler.ShowUpdateNeededUI(False)
            End Select
        Catch ex As Exception
            ReportError("checking for updates", ex, False)
        End Try
    End Sub

    Public ReadOnly Property OpenAppCommand As New DelegateCommand(AddressOf OpenApp)

    ''' <summary>
    ''' Restores the window from the tray: StateChanged may have hidden it after minimizing, so it
    ''' is shown, put back in the taskbar, set to Normal and brought to the front; any failure is
    ''' ignored.
    ''' </summary>
    Private Sub OpenApp()

        Try
            Show()
            ShowInTaskbar = True
            WindowState = WindowState.Normal
            Activate()
        Catch
            'do nothing
        End Try
    End Sub

    Public ReadOnly Property ExitCommand As New DelegateCommand(AddressOf ExitApp)

    Private Sub ExitApp()

        ' Shutdown closes this window, so Closing and Closed still run and the application's
        ' shutdown work happens there.
        My.Application.Shutdown()

    End Sub

    Public ReadOnly Property ToggleTestsCommand As New DelegateCommand(AddressOf ToggleTestSequence)

    ''' <summary>
    ''' Works as a toggle: while tests are running it only stops them; otherwise it stops any
    ''' running actions, replaces the close token and starts the sequences again with a zero
    ''' TimeSpan.
    ''' </summary>
    Private Async Sub ToggleTestSequence()

        If Context.IsTesting Then

            Await Context.StopAsync(True)
            Exit Sub
        ElseIf Context.IsRunning Then

            Await Context.StopAsync(True)
        End If

        ' Cancelling the old token ends any close countdown still waiting on it, so the countdown
        ' cannot close the window during the new run.
        _CloseCancelToken.Cancel(False)
        _CloseCancelToken?.Dispose()
        _CloseCancelToken = New CancellationTokenSource

        Context.StartAsync(BSContext.StartTestsReasonEnum.UserStarted, TimeSpan.Zero)

    End Sub

    Public ReadOnly Property AddTestActionSequenceCommand As New DelegateCommand(AddressOf AddTestActionSequence)

    ''' <summary>
    ''' Edits happen on a clone, so cancelling the dialog leaves the live context untouched; on OK
    ''' both sequences and the settings are copied back, bindings are told Settings changed, and
    ''' WriteSettings is called.
    ''' </summary>
    Private Async Sub AddTestActionSequence()

        If Context.Settings.UsePassword Then
            If CheckAdminPassword() = False Then
                Exit Sub
            End If
        End If

        Await Context.StopAsync(True)

        Dim clonedContext As BSContext

        ' The wait cursor is scoped by Using to the Clone call alone and is restored before the
        ' dialog opens.
        Using New WaitCursor

            clonedContext = Me.Context.Clone
        End Using

        Dim w As New TestsActionsWindow(clonedContext) With {.Owner = Me}

        If w.ShowDialog Then

            Me.Context.WriteToLogFile("Tests and Actions changed")

            Me.Context.PrimarySequence = clonedContext.PrimarySequence
            Me.Context.AlternateSequence = clonedContext.AlternateSequence
            Me.Context.Settings = clonedContext.Settings
            Me.Context.NotifyPropertyChanged(NameOf(BSContext.Settings))
            Me.Context.WriteSettings()

            ' With the alternate sequence on, the status caption gets 500 units of width,
            ' otherwise 140; Loaded applies the same rule at start-up.
            StatusCaptionMaxWidth = If(Me.Context.Settings.UseAlternateSequence, 500, 140)
        End If

    End Sub

    Public ReadOnly Property OptionsCommand As New DelegateCommand(AddressOf ViewOptions)

    ''' <summary>
    ''' Same password, stop, clone and edit pattern as the tests editor, but only Settings are
    ''' copied back on OK; the sequences stay as they were.
    ''' </summary>
    Private Async Sub ViewOptions()

        If Context.Settings.UsePassword Then
            If CheckAdminPassword() = False Then
                Exit Sub
            End If
        End If

        Await Context.StopAsync(True)

        Dim clonedContext As BSContext

        Using New WaitCursor

            clonedContext = Me.Context.Clone
        End Using

        ' The options window edits the clone's Settings object, so the live context sees the
        ' changes only through the assignment on OK.
        Dim w As New OptionsWindow With {.Owner = Me, .Settings = clonedContext.Settings}

        If w.ShowDialog Then

            Me.Context.Settings = clonedContext.Settings
            Me.Context.WriteSettings()
        End If
    End Sub

    Public ReadOnly Property ViewTodaysLogFileCommand As New DelegateCommand(AddressOf ViewTodaysLogFile)

    Private Sub ViewTodaysLogFile()

        ' Now supplies today's date; OpenLogFile uses only its date part to build the yyyyMMdd
        ' file name.
        OpenLogFile(Now)
    End Sub

    ''' <summary>
    ''' Lists every *.log file at the top level of the log folder, newest last write first, each
    ''' labelled with its local short date.
    ''' </summary>
    Private Function GetLogFiles() As List(Of LogFile)

        Dim res As List(Of LogFile)
        ' A blank or missing log folder holds no log files.
        If Not Directory.Exists(_Context.Settings.LogLocation) Then Return New List(Of LogFile)

        Using New WaitCursor

            ' Labels come from the UTC write time converted to local time, so at UTC minus five a
            ' write at 02:00 UTC is labelled with the previous day.
            res = (From fi In (From f In My.Computer.FileSystem.GetFiles(_Context.Settings.LogLocation, FileIO.SearchOption.SearchTopLevelOnly, "*.log") Select New FileInfo(f)) Order By fi.LastWriteTimeUtc Descending Select New LogFile With {.FileInfo = fi, .DisplayName = fi.LastWriteTimeUtc.ToLocalTime.ToShortDateString()}).ToList
        End Using

        Return res
    End Function

    Public ReadOnly Property ViewOtherLogFileCommand As New DelegateCommand(AddressOf ViewOtherLogFile)

    ''' <summary>
    ''' Opens the picker only if at least one file was last written before today; the list passed to
    ''' the picker still includes today's files.
    ''' </summary>
    Private Sub ViewOtherLogFile()

        Dim logFiles = GetLogFiles()

        If (From f In logFiles Where f.FileInfo.LastWriteTimeUtc.ToLocalTime.Date < Now.Date).ToList.Count = 0 Then
            MessageBox.Show("There are no Log files before today.", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Asterisk)
            Exit Sub
        End If

        Dim w As New SelectLogFileWindow(logFiles) With {.Owner = Me}
        Dim res = w.ShowDialog()

        If res.GetValueOrDefault AndAlso w.SelectedLogFile IsNot Nothing Then

            ' OpenLogFile rebuilds the file name from this write date rather than using the
            ' selected FileInfo directly.
            OpenLogFile(w.SelectedLogFile.FileInfo.LastWriteTimeUtc.ToLocalTime)
        End If
    End Sub

    ''' <summary>
    ''' Builds LogLocation plus the date as yyyyMMdd.log and opens it maximized in Notepad; a blank
    ''' location or a missing file only shows a message.
    ''' </summary>
    Private Sub OpenLogFile(logDate As Date)

        If String.IsNullOrWhiteSpace(Context?.Settings?.LogLocation) Then
            MessageBox.Show("No log location has been set.", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Exit Sub
        End If

        Dim fileName = Path.Combine(Context.Settings.LogLocation, logDate.ToString("yyyyMMdd") & ".log")

        If Not CheckFileExists(fileName) Then
            MessageBox.Show(String.Format("No log file exists for {0}.", logDate.ToString("G")), GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        Try
            ' The path is wrapped in quotes so that a folder name with spaces reaches Notepad as a
            ' single argument.
            Process.Start(New ProcessStartInfo With {.FileName = "notepad", .Arguments = """" & fileName & """", .WindowStyle = ProcessWindowStyle.Maximized})
        Catch ex As Exception
            ReportError($"opening the log file '{fileName}'", ex.Message, False)
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when GetMD5CheckSum of the entered text equals the stored
    ''' Settings.Password; cancelling the input box returns False without any message.
    ''' </summary>
    Private Function CheckAdminPassword() As Boolean

        Dim pwd As String = Nothing
        Dim params As New GoodInputBoxParams With {.IsPassword = True}

        If Not GoodInputbox.Show(Me, "Please enter the Password:", pwd, "", "Settings Password", params) Then
            Return False
        End If

        If GetMD5CheckSum(pwd) <> Context.Settings.Password Then
            MessageBox.Show("The password you entered was incorrect!", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return False
        Else
            Return True
        End If
    End Function

    Public ReadOnly Property ShowVersionInfoCommand As New DelegateCommand(AddressOf ShowVersionInfo)

    Private Sub ShowVersionInfo()

        ' Looks for the history file in a Docs folder beside the running assembly; if it is
        ' missing nothing happens, and launch errors are passed to AppendException2.
        Dim versionFile As String = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly.Location), "Docs", BootStuffShared.BS_VERSION_HISTORY_FILENAME)

        If CheckFileExists(versionFile) Then

            Try

                Process.Start(versionFile)
            Catch ex As Exception

                AppendException2(ex)
            End Try
        End If
    End Sub

    Public ReadOnly Property OpenBRWebsiteCommand As New DelegateCommand(AddressOf OpenBRWebsite)

    Private Sub OpenBRWebsite()

        Try
            Process.Start("http://www.galdelio.com")
        Catch ex As Exception
            ReportError("opening the GaldeLio website", ex, False)
        End Try
    End Sub

    Public ReadOnly Property StopMonitoringCommand As New DelegateCommand(AddressOf StopMonitoring)

    ''' <summary>
    ''' Turns off monitoring and detaches each action from its tracked process: ProcessId goes to 0,
    ''' Monitoring actions fall back to Running and PendingRestart ones to Closed, and other
    ''' statuses stay as they are.
    ''' </summary>
    Private Sub StopMonitoring()

        Context.IsMonitoring = False

        For Each a In Context.PrimarySequence.Actions
            a.ProcessId = 0
            If a.Status = BSAction.ActionStatusEnum.Monitoring Then
                a.Status = BSAction.ActionStatusEnum.Running
            ElseIf a.Status = BSAction.ActionStatusEnum.PendingRestart Then
                a.Status = BSAction.ActionStatusEnum.Closed
            End If
        Next

        ' Alternate actions are touched only when that sequence is enabled.
        If Context.AlternateSequence.IsEnabled Then

            For Each a In Context.AlternateSequence.Actions
                a.ProcessId = 0
                If a.Status = BSAction.ActionStatusEnum.Monitoring Then
                    a.Status = BSAction.ActionStatusEnum.Running
                ElseIf a.Status = BSAction.ActionStatusEnum.PendingRestart Then
                    a.Status = BSAction.ActionStatusEnum.Closed
                End If
            Next
        End If
    End Sub
#End Region

    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing

        ' Sets the application's exit flag whichever way the close started; nothing here ever
        ' clears it.
        If Not My.Application.ExitInProgress Then
            My.Application.ExitInProgress = True
        End If

    End Sub

    Public Sub ShowBalloonTip(title As String, message As String, icon As BalloonIcon)
        SystemTrayIcon.ShowBalloonTip(title, message, icon)
    End Sub

#Region "Private Methods"

    Private Sub MainWindow_StateChanged(sender As Object, e As EventArgs) Handles MyBase.StateChanged

        ' Minimizing hides the window entirely, leaving only the tray icon; OpenApp brings it
        ' back.
        If WindowState = WindowState.Minimized Then
            Hide()
        End If

    End Sub

#End Region

#Region "Public Properties"

    Private WithEvents _Context As BSContext
    Public Property Context As BSContext
        Get
            Return _Context
        End Get
        Set(value As BSContext)

            ' Notifies only when the new context differs by Equals; while _Context is still
            ' Nothing, every assignment notifies.
            If _Context Is Nothing OrElse Not _Context.Equals(value) Then

                _Context = value
                NotifyPropertyChanged(NameOf(Context))
            End If
        End Set
    End Property

    Private _StatusCaptionMaxWidth As Double
    Public Property StatusCaptionMaxWidth As Double
        Get
            Return _StatusCaptionMaxWidth
        End Get
        Set(value As Double)

            If Not _StatusCaptionMaxWidth.Equals(value) Then

                _StatusCaptionMaxWidth = value
                NotifyPropertyChanged(NameOf(StatusCaptionMaxWidth))
            End If
        End Set
    End Property

#End Region

#Region "Private Event Handlers"

    Private Sub _Context_SequencesComplete(sender As Object, e As EventArgs) Handles _Context.SequencesComplete

        ' The event may come from a worker thread, so the minimize and the close decision run on
        ' the UI thread; the countdown starts only if close-on-completion is set and nothing is
        ' being monitored.
        Dispatcher.Invoke(
            Sub()
                WindowState = WindowState.Minimized
                If Context.Settings.CloseOnCompletion AndAlso Not Context.IsMonitoring Then

                    BeginCloseOnCompletion()
                End If
            End Sub)
    End Sub

    ''' <summary>
    ''' Waits one second, then counts down in the status caption once per second while the context
    ''' is running and not testing, and closes the window at zero; if that condition fails early,
    ''' the counting simply stops.
    ''' </summary>
    Private Async Sub BeginCloseOnCompletion()

        Try
            Await Task.Delay(1000, _CloseCancelToken.Token)

            Dim closeSeconds As Integer = 10

            ' closeSeconds starts at 10, so the caption shows 10, 9 and so on down to 1, and Close
            ' runs after the tenth wait, about eleven seconds after completion.
            While Context.IsRunning AndAlso Not Context.IsTesting
                Context.StatusCaption = $"Closing in {ToInvariantString(closeSeconds)}..."

                Await Task.Delay(1000, _CloseCancelToken.Token)

                closeSeconds -= 1
                If closeSeconds < 1 Then
                    Close()
                    Exit While
                End If
            End While
        Catch ex As TaskCanceledException
            ' Cancelling the token, as ToggleTestSequence does, lands here and asks the context to
            ' stop with False; other errors are ignored, and Finally clears the caption in every
            ' case.
            CancelCloseOnCompletion()
        Catch ex As Exception
            'Do nothing
        Finally
            Context.StatusCaption = Nothing
        End Try
    End Sub

    Private Async Sub CancelCloseOnCompletion()

        Await Context.StopAsync(False)

    End Sub

    Private Async Sub MainWindow_Closed(sender As Object, e As EventArgs) Handles Me.Closed

        ' The tray icon is disposed first, then the application's shutdown is awaited before WPF
        ' itself is shut down.
        SystemTrayIcon?.Dispose()
        Await My.Application.ShutdownApplicationAsync()
        Application.Current.Shutdown()
    End Sub


#End Region

    Private Sub PrimaryTestsMouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim test = TryCast(PrimaryTestsGridView.SelectedItem, BSTest)

        ' A null selection or empty status text does nothing, because Nothing > "" is False in
        ' Visual Basic string comparison.
        If test?.StatusText > "" Then
            MessageBox.Show($"Primary Test {EnumDescription(test.TestType)} failed:{vbLf}{vbLf}{test.StatusText}", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
        End If
    End Sub

    Private Sub AlternateTestsMouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        Dim test = TryCast(AlternateTestsGridView.SelectedItem, BSTest)

        If test?.StatusText > "" Then
            MessageBox.Show($"Alternate Test {EnumDescription(test.TestType)} failed:{vbLf}{vbLf}{test.StatusText}", GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
        End If
    End Sub

    Private Sub MainWindow_SourceInitialized(sender As Object, e As EventArgs) Handles Me.SourceInitialized
        ' Title comes from the assembly info once the window handle exists.
        Title = My.Application.Info.Title
    End Sub

#Region "Properties"

    Private _UpdateAvailable As Boolean
    ''' <summary>
    ''' Set both by the updater's UpdateDetected event and by the quiet check in Loaded.
    ''' </summary>
    Public Property UpdateAvailable As Boolean
        Get
            Return _UpdateAvailable
        End Get
        Set(value As Boolean)

            If Not _UpdateAvailable.Equals(value) Then

                _UpdateAvailable = value
                NotifyPropertyChanged(NameOf(UpdateAvailable))
            End If
        End Set
    End Property

#End Region

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' WPF formats bound dates and numbers as en-US unless Language is set, so this applies the
        ' thread's current culture.
        Language = Markup.XmlLanguage.GetLanguage(Thread.CurrentThread.CurrentCulture.Name)

        SystemTrayIcon.ToolTipText = My.Application.Info.Title

        ' DataContext must point at this window before the commands and properties above can bind.
        DataContext = Me

        StatusCaptionMaxWidth = If(Context.Settings.UseAlternateSequence, 500, 140)

        ' The token must exist before the start-up sequences can complete, because the countdown
        ' waits on it.
        _CloseCancelToken = New CancellationTokenSource
#Region "Start Sequence(s)"
        ' Not awaited, so Loaded finishes while the context starts with the AppStartUp reason and
        ' a one-second TimeSpan.
        Context.StartAsync(BSContext.StartTestsReasonEnum.AppStartUp, TimeSpan.FromSeconds(1))


#End Region

        If _SparkleHandler IsNot Nothing Then
            ' The quiet check runs on a pool thread and sets UpdateAvailable from there; a Nothing
            ' result leaves the flag unchanged.
            Task.Run(Async Function()
                         Dim updateInfo As UpdateInfo = Await _SparkleHandler.CheckForUpdatesQuietly(False)

                         If updateInfo IsNot Nothing Then

                             UpdateAvailable = (updateInfo.Status = UpdateStatus.UpdateAvailable)
                         End If
                     End Function)
        End If

    End Sub

End Class

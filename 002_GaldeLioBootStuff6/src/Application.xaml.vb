Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports GaldeLio.Common6
Imports GaldeLio.Common6.UI
Imports GaldeLio.Smx6
Imports NetSparkleUpdater
Imports NetSparkleUpdater.AssemblyAccessors
Imports NetSparkleUpdater.Configurations
Imports NetSparkleUpdater.Enums
Imports NetSparkleUpdater.Interfaces
Imports NetSparkleUpdater.SignatureVerifiers
Imports NetSparkleUpdater.UI.WPF
Imports Telerik.Windows.Controls

Partial Public Class Application
    Implements INotifyPropertyChanged
    ''' <summary>
    ''' Application exit codes
    ''' </summary>
    ''' <remarks>Exit values must not exceed 255</remarks>
    Public Enum ExitCodesEnum
        ''' <summary>
        ''' Values are process exit codes, so they must stay within 0 to 255.
        ''' </summary>
        Ok = 0
        AlreadyRunning = 99
    End Enum

    Public AppMetrics As New Metrics(Me, False)


    ''' <summary>
    ''' Report app statistics to Azure Monitor via App. Metrics
    ''' </summary>
    ''' <param name="props">Optional additional details to report</param>
    Friend Sub SendMetrics(props As Dictionary(Of String, String))
        'get app stats
        Dim customMetrics As New Dictionary(Of String, Double)
        With BootStuffContext.Settings
            If .UsePassword Then
                customMetrics.Add("usePassword", 1)
                If .AlternateSequenceDelay > 0 Then customMetrics.Add("altSequenceDelay", .AlternateSequenceDelay)
                ' Enabled flags are sent as -1, the numeric value of True in Visual Basic.
                If .UseAlternateSequence Then customMetrics.Add("useAltSequence", -1)
            End If
        End With
        ' Pass 1 reads the primary sequence and pass 2 the alternate; the distinct key prefixes
        ' keep Dictionary.Add from throwing on duplicate keys.
        For seq As Integer = 1 To 2
            Dim sequence As BSSequence
            If seq = 1 Then
                sequence = BootStuffContext.PrimarySequence
            Else
                sequence = BootStuffContext.AlternateSequence
            End If
            If sequence.IsEnabled Then
                Dim testSeq As String
                If seq = 1 Then
                    testSeq = "primaryTest"
                Else
                    testSeq = "alternateTest"
                End If
                With sequence
                    If .PingTest.IsEnabled Then
                        customMetrics.Add(testSeq & ".ping.enabled", -1)
                    End If
                    If .WaitTest.IsEnabled Then
                        customMetrics.Add(testSeq & ".wait.enabled", -1)
                        ' Val reads only the leading number, so "30s" gives 30 and non-numeric
                        ' data gives 0.
                        customMetrics.Add(testSeq & ".wait.time", Val(.WaitTest.Data))
                    End If
                    If .SQLServerTest.IsEnabled Then
                        customMetrics.Add(testSeq & ".sqlServer.enabled", -1)
                    End If
                    If .ShareTest.IsEnabled Then
                        customMetrics.Add(testSeq & ".share.enabled", -1)
                    End If
                    If .DriveTest.IsEnabled Then
                        customMetrics.Add(testSeq & ".drive.enabled", -1)
                    End If
                    If .AudioInTest.IsEnabled Then
                        customMetrics.Add(testSeq & ".audioIn.enabled", -1)
                    End If
                    If .AudioOutTest.IsEnabled Then
                        customMetrics.Add(testSeq & ".audioOut.enabled", -1)
                    End If
                    ' The action count is sent for every enabled sequence, even when it is 0.
                    customMetrics.Add(testSeq & ".actionCount", .EnabledActions.Count)
                End With
            End If
        Next
        AppMetrics.TrackEvent("App.Statistics", props, customMetrics)
    End Sub

    Public Property BootStuffContext As BSContext

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' True if user previously selected to exit the application.
    ''' </summary>
    ''' <remarks>Can't override OnShutdown so use this instead.</remarks>
    Public Property ExitInProgress As Boolean
        Get
            Return _ExitInProgress
        End Get
        Friend Set(value As Boolean)
            ' The event is raised only when the value really changes.
            If Not _ExitInProgress.Equals(value) Then
                _ExitInProgress = value
                NotifyPropertyChanged("ExitInProgress")
            End If
        End Set
    End Property
    Dim _ExitInProgress As Boolean

    ''' <summary>
    ''' Handles all app update checks
    ''' </summary>
    ''' <remarks>Replacing the standard Windows Installer updating supplied by Wix.</remarks>
    Friend WithEvents SparkleHandler As SparkleUpdater

    ''' <summary>
    ''' Sets appropriate dark/light mode for the specified window
    ''' </summary>
    Public Shared Sub SetWindowColors(win As Window)
        win.Background = New SolidColorBrush(Office2019Palette.Palette.MainBackgroundColor)
        win.Foreground = New SolidColorBrush(Office2019Palette.Palette.MainForegroundColor)
        TextBlock.SetForeground(win, New SolidColorBrush(Office2019Palette.Palette.MainForegroundColor))
    End Sub


    ''' <summary>
    ''' Support writing settings to per-user Registry area (NetSparkle supports machine-level only)
    ''' </summary>
    Private Class SparkleBRRegistryConfiguration
        Inherits RegistryConfiguration

        Public Sub New(referenceAssembly As String)
            MyBase.New(New AssemblyReflectionAccessor(referenceAssembly))
        End Sub

        ''' <summary>
        ''' NetSparkle stores its update settings under this per-user path.
        ''' </summary>
        Public Overrides Function BuildRegistryPath() As String
            Return BootStuffShared.SharedHkcuRegistryKey & "\AutoUpdate"
        End Function
    End Class


    ''' <summary>
    ''' Run this just after main startup
    ''' </summary>
    Private Async Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        ' Debug output has to be set up from the command-line arguments before any trace call.
        ___BRDebug.InitDebug(e.Args.ToList)
        ___BRDebug.EnterMethod2(DebugMode.Trace, "")
        CommonShared.SetDebugMode(___BRDebug.SharedConfig)
        ' The instance check comes before metrics start, so a second instance exits with code 99
        ' and reports nothing.
        If ___BRGeneral.IsApplicationAlreadyRunning(False) Then
            'Some other instance is already running: don't run a new one
            Shutdown(ExitCodesEnum.AlreadyRunning)
        Else
            'Init app metrics
            AppMetrics.InitializeApplication(New Metrics.InitMetricsParams(BootStuffShared.BS_APPINSIGHTS_CONNSTRING,
                                                                           BootStuffShared.BS_RAYGUN_ID, True))
            Metrics.SetRaygunUserId(My.Computer.Name)
            'Do some app startup stuff
            Dim exitCode = Await StartApplicationAsync()
            ' A non-zero code aborts start-up and becomes the process exit code; Ok (0) continues.
            If exitCode Then
                Shutdown(exitCode)
            Else
                My.Application.AppMetrics.ApplicationStartupFinished()
                'Setup the updates handler
                SetupUpdateHandlerAsync()
                'show the main window
                Dim win As New MainWindow(BootStuffContext)
                ' The update setup above is not awaited, so this window can appear before the feed
                ' check finishes.
                win.Show()
                ___BRDebug.ExitMethod2(DebugMode.Trace, "")
            End If

        End If

    End Sub
    ''' <summary>
    ''' Setup handling app updates
    ''' </summary>
    Friend Async Function SetupUpdateHandlerAsync() As Task
        ' Disposing an earlier handler lets this setup run again without two updaters running at
        ' once.
        If SparkleHandler IsNot Nothing Then
            SparkleHandler.Dispose()
            SparkleHandler = Nothing
        End If
        'Get this machine's update preference from settings
        Dim updPref As Updates.UpdatesSettings = BootStuffContext.Settings.UpdatesSettings
        'set default update check settings, if not set already
        Dim updatesWereEmpty As Boolean = False
        ' Missing update settings mark a first run: updates on, daily checks, and the version
        ' track is detected below.
        If updPref Is Nothing Then
            updPref = New Updates.UpdatesSettings
            With updPref
                .IsEnabled = True
                .CheckFrequency = Updates.CheckFrequencyEnum.Daily
                updatesWereEmpty = True
            End With
        End If
        If updPref.IsEnabled Then
            'do initial full application update
            Try
                Dim appcastUrl = updPref.GetAppCastUrl("00000000-0000-0000-0000-000000000000")
                ' Strict mode makes NetSparkle reject update items without a valid signature
                ' checked against the named DSA key file.
                SparkleHandler = New SparkleUpdater(appcastUrl, New DSAChecker(NetSparkleUpdater.Enums.SecurityMode.Strict, Nothing, "NetSparkle_DSA.pub")) With {
                    .Configuration = New SparkleBRRegistryConfiguration(Nothing)}
                Using ic As Icon = Icon.ExtractAssociatedIcon(Reflection.Assembly.GetEntryAssembly().ManifestModule.FullyQualifiedName)
                    Dim uiFactory = New UIFactory(IconUtilities.ToImageSource(ic))
                    If TelerikMethods.Current.IsDarkTheme Then
                        uiFactory.ProcessWindowAfterInit = AddressOf SetWindowColors
                    End If

                    SparkleHandler.UIFactory = uiFactory
                End Using
                'Don't confuse users: display nothing until they ask to check for updates
                SparkleHandler.ShowsUIOnMainThread = False
                ' The update feed is fetched over TLS 1.2 only.
                SparkleHandler.SecurityProtocolType = Net.SecurityProtocolType.Tls12
                ' On first run every track is included so the running version can be found in the
                ' feed whichever track it was released on.
                If updatesWereEmpty Then
                    'include everything (user can change it)
                    updPref.IncludeAlpha = True
                    updPref.IncludeBeta = True
                    SparkleHandler.AppCastUrl = updPref.GetAppCastUrl("00000000-0000-0000-0000-000000000000")
                    'only include appropriate track in check
                    Dim trackChanged = Await NetSparkleHelper.CheckForCurrentVersionTrackInAppCast(
                        My.Application.Info.Version, SparkleHandler)
                    'sync app version and prefs
                    updPref.IncludeAlpha = False
                    updPref.IncludeBeta = False
                    If trackChanged Then
                        ' This relies on the enum's numeric order: any frequency ordered below
                        ' AppStartup is raised to AppStartup, and higher ones are kept.
                        If updPref.CheckFrequency < Updates.CheckFrequencyEnum.AppStartup Then
                            updPref.CheckFrequency = Updates.CheckFrequencyEnum.AppStartup
                        End If
                        ' A non-zero result is treated as True, and only Alpha or Beta switch on
                        ' their matching track.
                        updPref.IncludeAlpha = (trackChanged = NetSparkleHelper.CheckTrackResultEnum.Alpha)
                        updPref.IncludeBeta = (trackChanged = NetSparkleHelper.CheckTrackResultEnum.Beta)
                    End If
                    ' The feed URL is rebuilt so later checks use only the track chosen above.
                    SparkleHandler.AppCastUrl = updPref.GetAppCastUrl("00000000-0000-0000-0000-000000000000")
                End If

                ' No check is made on first run; later runs check here only when the frequency is
                ' AppStartup.
                If Not updatesWereEmpty AndAlso updPref.CheckFrequency = Updates.CheckFrequencyEnum.AppStartup Then
                    'do check for update
                    Dim res = Await SparkleHandler.CheckForUpdatesQuietly(False)
                    If res.Status = UpdateStatus.UpdateAvailable Then
                        'force the Updates screen to show when the app is displayed
                        Task.Run(Async Function()
                                     Await Task.Delay(10000)
                                     If Not _IsShutdown Then SparkleHandler.ShowUpdateNeededUI(False)
                                 End Function)
                    End If
                End If
            Catch ex As Exception
                ' Errors are reported and not rethrown, so first-run settings below are still
                ' saved.
                ___BRDebug.ReportErrorAsync("checking the Updates server for any updates for BootStuff", ex, False)
            End Try
        End If
        'Save revised updates settings, if app was run for the first time
        If updatesWereEmpty Then
            BootStuffContext.Settings.UpdatesSettings = updPref
            BootStuffContext.WriteSettings()
        End If
    End Function
    ''' <summary>
    ''' An update is detected and the app is closing
    ''' </summary>
    Private Async Function SparkleHandler_PreparingToExitAsync(sender As Object, e As CancelEventArgs) As Task Handles SparkleHandler.PreparingToExitAsync
        AppMetrics.TrackEvent("ExitForAutomaticUpdate")
        Await Task.CompletedTask
    End Function

    ''' <summary>
    ''' Use reflection to get correct Assembly info
    ''' </summary>
    ''' <remarks> https://stackoverflow.com/a/16993691/2405841 </remarks>
    Friend ReadOnly Property Info As _
            Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        <DebuggerHidden()>
        Get
            ' The executing assembly is used, so the details are those of this assembly rather
            ' than the entry assembly.
            Return New Global.Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly)
        End Get
    End Property
    ''' <summary>
    ''' NB Shutdown isn't always processed at exit
    ''' </summary>
    Private Async Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
        ___BRDebug.EnterMethod2(DebugMode.Trace, $"Exit Code: {e.ApplicationExitCode}")
        ' The flag skips a second shutdown after CloseApplicationAsync has already run one.
        If Not _IsShutdown Then Await ShutdownApplicationAsync()
        ___BRDebug.ExitMethod2(DebugMode.Trace, "")
    End Sub

    Private Sub SparkleHandler_PreparingToExit(sender As Object, e As CancelEventArgs) Handles SparkleHandler.PreparingToExit
        AppMetrics.TrackEvent("ExitForAutomaticUpdate")
    End Sub

    Private Async Function SparkleHandler_CloseApplicationAsync() As Task Handles SparkleHandler.CloseApplicationAsync
        ' This is set first so that code reacting to the exit sees it before the window closes.
        ExitInProgress = True
        Try
            ' The main window is closed through the dispatch service, so the close does not run on
            ' this handler's thread.
            DispatchService.Invoke(Sub() Me.MainWindow.Close())
            Await ShutdownApplicationAsync()
        Catch ex As Exception
            ___BRDebug.AppendException2(ex)
        End Try
        ' Shutdown is sent to the UI thread and runs even if closing or cleanup threw.
        Await Dispatcher.InvokeAsync(Sub() Shutdown())
    End Function
    ''' <summary>
    ''' Fire up the app
    ''' </summary>
    ''' <returns>0 for 'good to go', not 0 for 'abort start-up'</returns>
    Public Async Function StartApplicationAsync() As Task(Of ExitCodesEnum)
        ' There are no other awaits, so this whole method runs synchronously on the calling
        ' thread.
        Await Task.CompletedTask
        'load audio framework
        Smx.InitialiseLibrary(___BRDebug.DebugMode, 44100UI)
        ' The dispatcher is captured here because this runs on the UI thread before any await.
        BootStuffContext = New BSContext With {.Dispatcher = System.Windows.Threading.Dispatcher.CurrentDispatcher}
        With BootStuffContext
            'read settings from file
            .ReadSettings()
            'announce start-up to the Application Log
            .WriteToLogFile("BootStuff is starting up")
            'log which tests and actions are enabled
            For Each t In .PrimarySequence.EnabledTests
                .WriteToLogFile($"Primary test : {EnumFunctions.EnumDescription(t.TestType)} ({t.Data})")
            Next
            For Each a In .PrimarySequence.EnabledActions
                .WriteToLogFile($"Primary action: {a.DisplayName} ({a.Path} {a.CommandLine}) Wait for action to complete is {If(a.WaitForEnd, "ON", "OFF")}")
            Next
            For Each t In .AlternateSequence.EnabledTests
                .WriteToLogFile($"Alternate test : {EnumFunctions.EnumDescription(t.TestType)} ({t.Data})")
            Next
            For Each a In .AlternateSequence.EnabledActions
                .WriteToLogFile($"Alternate action: {a.DisplayName} ({a.Path} {a.CommandLine}) Wait for action to complete is {If(a.WaitForEnd, "ON", "OFF")}")
            Next
        End With
        'all go! 
        Return ExitCodesEnum.Ok
    End Function

    Private _IsShutdown As Boolean

    ''' <summary>
    ''' Called at application exit and after CloseApplication finished.
    ''' </summary>
    Public Async Function ShutdownApplicationAsync() As Task
        ___BRDebug.EnterMethod2(DebugMode.Trace, "")
        If _IsShutdown Then
            ___BRDebug.ExitMethod2(DebugMode.Trace, "Already shutdown")
            Exit Function
        Else
            BootStuffContext.WriteToLogFile("BootStuff is shutting down")
            Await BootStuffContext.StopAsync(True)
            Smx.TerminateLibrary()
            ' The flag is set only after the context has stopped and the audio library has
            ' terminated.
            _IsShutdown = True
            ___BRDebug.ExitMethod2(DebugMode.Trace, "")
        End If
    End Function

End Class

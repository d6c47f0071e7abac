' Coordinates a primary and an alternate BSSequence and reports their state through
' change-notified properties. StartAsync stops any loop already running, sets IsRunning and runs
' TestLoopAsync on the thread pool. The loop polls until one sequence's tests complete, runs that
' sequence's actions, raises SequencesComplete and exits. StopAsync clears the flags, resets both
' sequences and awaits the loop task it captured. The property setters skip notification when the
' new value equals the old one, and WriteToLogFile appends lines to a per-day log under
' Settings.LogLocation.
Imports System.IO
Imports System.ComponentModel
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports Newtonsoft.Json

Public Class BSContext
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Protected Friend lets other types in the assembly raise change notifications with this
    ''' context as the sender.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Not serialized, so a Clone has no Dispatcher, and calls that show or hide the alternate
    ''' window need it set first.
    ''' </summary>
    <JsonIgnore>
    Public Property Dispatcher As Windows.Threading.Dispatcher

    ''' <summary>
    ''' The value is written into the log text, for example "Start Tests (UserStarted)".
    ''' </summary>
    Public Enum StartTestsReasonEnum
        AppStartUp
        UserStarted
    End Enum

    ''' <summary>
    ''' Raised from the test loop, which runs via Task.Run, so handlers may not be on the UI thread.
    ''' </summary>
    Public Event SequencesComplete(sender As Object, e As EventArgs)

    Private WithEvents _MetricsWatcher As New ObjectWatcher(Me)
    ''' <summary>
    ''' Fires on the 24-hour interval set in the constructor and tags each metrics send as periodic.
    ''' </summary>
    Private Sub _MetricsWatcher_Timer(sender As ObjectWatcher, e As ObjectWatcher.TimerElapsedEventArgs) Handles _MetricsWatcher.Timer
        Dim data As New Dictionary(Of String, String) From {
            {"reason", "periodic"}
            }
        My.Application.SendMetrics(data)
    End Sub

    ''' <summary>
    ''' Nothing whenever no notice is shown; the show method checks it so only one window exists at
    ''' a time.
    ''' </summary>
    Private _alternateActiveWindow As Windows.Window

    ''' <summary>
    ''' Task of the most recent loop started by StartAsync; StopAsync awaits it to know the loop has
    ''' ended.
    ''' </summary>
    Private _testTask As Task

    Public Sub New()
        ' Only the primary sequence is enabled here; the alternate one is used only when
        ' Settings.UseAlternateSequence is set.
        PrimarySequence = New BSSequence(Me) With {
            .IsPrimary = True,
            .IsEnabled = True
        }
        AlternateSequence = New BSSequence(Me)
        Settings = New BSSettings(Me)

        'Send usage metrics every 24 hours
        _MetricsWatcher.TimerInterval = TimeSpan.FromHours(24)
        _MetricsWatcher.TimerEnabled = True
    End Sub

    Friend Sub ShowAlternateActiveWindow()
        ' The loop calls this from a pool thread, so the window is created and shown through
        ' Dispatcher.Invoke, which blocks until the UI thread has done it.
        If _alternateActiveWindow Is Nothing Then Dispatcher.Invoke(Sub()
                                                                        _alternateActiveWindow = New MessageWindow With {
                                                                            .Message = "BootStuff v6: Alternate configuration is active"
                                                                        }
                                                                        _alternateActiveWindow.Show()
                                                                    End Sub)
    End Sub
    Friend Sub HideAlternateActiveWindow()
        If _alternateActiveWindow IsNot Nothing Then Dispatcher.Invoke(Sub()
                                                                           _alternateActiveWindow.Close()
                                                                           ' Clearing the field lets a later show create a
                                                                           ' fresh window.
                                                                           _alternateActiveWindow = Nothing
                                                                       End Sub)
    End Sub

    Public Property PrimarySequence As BSSequence
        Set(value As BSSequence)
            ' A Nothing backing field always takes the value and notifies, even when the value is
            ' also Nothing.
            If _PrimarySequence Is Nothing OrElse Not _PrimarySequence.Equals(value) Then
                _PrimarySequence = value
                NotifyPropertyChanged(NameOf(PrimarySequence))
            End If
        End Set
        Get
            Return _PrimarySequence
        End Get
    End Property
    Private _PrimarySequence As BSSequence


    Public Property AlternateSequence As BSSequence
        Set(value As BSSequence)
            If _AlternateSequence Is Nothing OrElse Not _AlternateSequence.Equals(value) Then
                _AlternateSequence = value
                NotifyPropertyChanged(NameOf(AlternateSequence))
            End If
        End Set
        Get
            Return _AlternateSequence
        End Get
    End Property
    Private _AlternateSequence As BSSequence


    Public Property StatusCaption As String
        Set(value As String)
            ' Equals is ordinal, so a caption differing only in case still notifies.
            If _StatusCaption Is Nothing OrElse Not _StatusCaption.Equals(value) Then
                _StatusCaption = value
                NotifyPropertyChanged(NameOf(StatusCaption))
            End If
        End Set
        Get
            Return _StatusCaption
        End Get
    End Property
    Private _StatusCaption As String

    ''' <summary>
    ''' The test loop's While condition; the loop ends at its next check after this turns False.
    ''' </summary>
    Public Property IsRunning As Boolean
        Set(value As Boolean)
            If Not _IsRunning.Equals(value) Then
                _IsRunning = value
                NotifyPropertyChanged(NameOf(IsRunning))
            End If
        End Set
        Get
            Return _IsRunning
        End Get
    End Property
    Private _IsRunning As Boolean


    Public Property IsTesting As Boolean
        Set(value As Boolean)
            If Not _IsTesting.Equals(value) Then
                _IsTesting = value
                NotifyPropertyChanged(NameOf(IsTesting))
            End If
        End Set
        Get
            Return _IsTesting
        End Get
    End Property
    Private _IsTesting As Boolean

    ''' <summary>
    ''' True while a finished sequence has any action marked AutoRestart or WaitForEnd.
    ''' </summary>
    Public Property IsMonitoring As Boolean
        Set(value As Boolean)
            If Not _IsMonitoring.Equals(value) Then
                _IsMonitoring = value
                NotifyPropertyChanged(NameOf(IsMonitoring))
            End If
        End Set
        Get
            Return _IsMonitoring
        End Get
    End Property
    Private _IsMonitoring As Boolean


    Public Property Settings As BSSettings

    Public Sub ReadSettings()
        Settings.ReadSettings()
    End Sub

    Public Sub WriteSettings()
        Settings.WriteSettings()
        ' Every settings write is logged, even if no option actually changed.
        WriteToLogFile("Application Options changed")
    End Sub


    'Just type checked Clone
    Public Function Clone() As BSContext
        ' Copies only the state Json.NET serializes. The deserializer goes through the
        ' parameterless constructor, so the clone builds its own sequences and starts its own
        ' metrics timer.
        Return JsonConvert.DeserializeObject(Of BSContext)(JsonConvert.SerializeObject(Me))
    End Function


    ''' <summary>
    ''' The log file is named by the local date in yyyyMMdd form. Each line holds the current time,
    ''' the user name, a tab and the text. Failures are recorded with AppendException and never
    ''' thrown to the caller.
    ''' </summary>
    Public Sub WriteToLogFile(ByVal text As String)
        'Create the log file folder, if it doesn't exist
        If Not Directory.Exists(Settings.LogLocation) Then
            Try
                Directory.CreateDirectory(Settings.LogLocation)
            Catch ex As Exception
                ex.AppendException()
                ' Without the folder nothing can be written, so the method gives up after logging
                ' the error.
                Exit Sub
            End Try
        End If

        ' Binds My.User to the Windows account so the user name in the log line is the logged-on
        ' user.
        My.User.InitializeWithWindowsUser()
        Dbg.Append(DebugMode.Log, "LOG: " + text)
        Try : File.AppendAllText(Path.Combine(Settings.LogLocation, Format(Now, "yyyyMMdd") + ".log"), String.Format("{0} {1}{2}{3}{4}", Now, My.User.Name, vbTab, text, vbLf))
        Catch ex As Exception : ex.AppendException()
        End Try
    End Sub

    ''' <summary>
    ''' Async Sub, so callers cannot await it. Awaiting StopAsync first means only one loop runs at
    ''' a time.
    ''' </summary>
    Public Async Sub StartAsync(reason As StartTestsReasonEnum, startDelay As TimeSpan?)
        If IsRunning Then Await StopAsync(True)

        ' Fire-and-forget; the metrics send does not delay the loop. It is tagged firstRun on
        ' every start, not only the first.
        Task.Run(Sub()
                     Dim data As New Dictionary(Of String, String) From {
                         {"reason", "firstRun"}
                     }
                     My.Application.SendMetrics(data)
                 End Sub)

        ' Set before the loop starts, so that its first While check sees it.
        IsRunning = True
        ' Task.Run unwraps the inner task, so _testTask completes only when TestLoopAsync itself
        ' finishes.
        _testTask = Task.Run(Function() TestLoopAsync(reason, startDelay))
    End Sub


    Public Async Function StopAsync(reset As Boolean) As Task
        ' Clearing IsRunning first ends the test loop at its next While check. The loop running now
        ' is the one waited for below, even if a new start replaces _testTask meanwhile.
        Dim testTask = _testTask
        IsRunning = False
        IsTesting = False
        'Reset sequences to get rid of delayed actions
        Await PrimarySequence.ResetAsync
        Await AlternateSequence.ResetAsync

        'Wait until test loop has stopped
        Await testTask

        ' A reset also hides the alternate notice and clears the caption and monitoring flag.
        If reset Then Await ResetAsync()
    End Function

    Public Async Function ResetAsync() As Task
        HideAlternateActiveWindow()
        StatusCaption = Nothing
        IsMonitoring = False
        ' Awaiting a completed task only gives the Async function an Await; it returns at once.
        Await Task.CompletedTask
    End Function

    Private Async Function TestLoopAsync(reason As StartTestsReasonEnum, startDelay As TimeSpan?) As Task
        ' A Nothing, zero or negative delay starts checking at once.
        If startDelay.HasValue AndAlso startDelay.Value > TimeSpan.Zero Then Await Task.Delay(startDelay.Value)

        Dim primaryTestsComplete = False
        Dim alternateTestsComplete = False
        Dim alternateFirstTriggered As DateTime?
        ' For example "Checking Primary and Alternate tests" when the alternate sequence is in
        ' use.
        StatusCaption = "Checking Primary" + If(Settings.UseAlternateSequence, " and Alternate", "") + " tests"
        WriteToLogFile($"Start Tests ({reason})")
        'Start Sequences
        IsTesting = True

        PrimarySequence.Start(Me)

        If Settings.UseAlternateSequence Then
            IsTesting = True
            AlternateSequence.Start(Me)
        End If

        'Say if no Primary tests
        If PrimarySequence.EnabledTests.Count = 0 Then WriteToLogFile("No Primary Tests, so effectively all Complete")

        'Say if no Alternate tests
        If Settings.UseAlternateSequence AndAlso AlternateSequence.EnabledTests.Count = 0 Then WriteToLogFile($"No Alternate Tests, so effectively all complete.  Alternate Sequence Start in {Settings.AlternateSequenceDelay} seconds")

        'Everything in here gets run twice a second
        While IsRunning
            ' Primary completion counts only while neither side has finished. An enabled alternate
            ' is reset so its pending work stops before the primary actions run.
            If Not primaryTestsComplete AndAlso Not alternateTestsComplete AndAlso PrimarySequence.IsTestsCompleted Then
                If AlternateSequence.IsEnabled Then Await AlternateSequence.ResetAsync()
                WriteToLogFile("All Primary tests complete")

                ' With no enabled actions the flag stays False, so the loop keeps polling and may
                ' reach the stop branch below.
                If PrimarySequence.EnabledActions.Any Then
                    primaryTestsComplete = True
                    IsTesting = False
                    IsMonitoring = PrimarySequence.Actions.Where(Function(a) a.AutoRestart OrElse a.WaitForEnd).Any
                    PrimarySequence.RunActions()
                End If
            End If
            ' The alternate sequence is checked only while the primary has not finished.
            If Not primaryTestsComplete AndAlso Settings.UseAlternateSequence AndAlso Not alternateTestsComplete AndAlso AlternateSequence.IsTestsCompleted Then
                If alternateFirstTriggered Is Nothing Then
                    'Time alternate actions start
                    alternateFirstTriggered = Date.UtcNow + TimeSpan.FromSeconds(Settings.AlternateSequenceDelay)
                    WriteToLogFile($"All Alternate tests complete.  Alternate actions start at {alternateFirstTriggered.Value.ToLocalTime}")
                End If
                If alternateFirstTriggered <= Date.UtcNow Then
                    'Reset Primary sequence before running Alternate
                    Await PrimarySequence.ResetAsync
                    If AlternateSequence.EnabledActions.Any Then
                        alternateTestsComplete = True
                        ShowAlternateActiveWindow()
                        IsTesting = False
                        ' Keeps a True value that the primary branch already set instead of
                        ' overwriting it.
                        If Not IsMonitoring Then IsMonitoring = AlternateSequence.Actions.Where(Function(a) a.AutoRestart OrElse a.WaitForEnd).Any
                        AlternateSequence.RunActions()
                    End If
                End If
            End If

            ' After either sequence runs its actions, the loop sets the caption, raises the event
            ' and ends for good.
            If primaryTestsComplete OrElse alternateTestsComplete Then
                If primaryTestsComplete Then
                    StatusCaption = "Primary Sequence completed"
                Else
                    StatusCaption = "Alternate Sequence completed"
                End If

                RaiseEvent SequencesComplete(Me, EventArgs.Empty)
                Exit While
            ElseIf Not PrimarySequence.EnabledActions.Any AndAlso Not (AlternateSequence.IsEnabled AndAlso AlternateSequence.EnabledActions.Any) Then
                'Exit while loop.  No actions to for either Primary or Alternate. BootStuff waiting for environmental change
                ' Not awaited: StopAsync waits for _testTask, which is this loop, and so ends only
                ' after the Exit While below.
                StopAsync(True)
                Exit While
            End If

            ' The wait comes after the checks, so the first check runs right after the sequences
            ' start.
            Await Task.Delay(500)
        End While
    End Function

End Class

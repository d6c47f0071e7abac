' Holds one test for each test type and an ordered list of actions, which are programs to launch,
' and runs both against a shared BSContext. Start begins every enabled test, and IsTestsCompleted
' reports when all of them have succeeded. RunActions launches the enabled actions in order
' through StartAction, which can block until a process ends; OnProcessExited then relaunches
' AutoRestart actions while the context is monitoring. ResetAsync cancels the tests, releases the
' Process objects and resets each action to Waiting. The _isRunning flag and the current
' cancellation token source tie these paths together.
Imports System.ComponentModel
Imports GaldeLio.Common6
Imports Newtonsoft.Json

Public Class BSSequence
  Implements INotifyPropertyChanged

  ''' <summary>
  ''' Replaced on each RunActions call and cancelled by ResetAsync; its token ends WaitForEnd
  ''' polling and the restart delays in OnProcessExited.
  ''' </summary>
  Private _cancellationTokenSource As System.Threading.CancellationTokenSource

  Private _context As BSContext
  ''' <summary>
  ''' Set by Start and cleared by ResetAsync; OnProcessExited reads it so that no action is
  ''' restarted after a reset.
  ''' </summary>
  Private _isRunning As Boolean
  Private _IsPrimary As Boolean
  Private _IsEnabled As Boolean
  Private _Tests As TrulyObservableCollection(Of BSTest)
  Private _Actions As New TrulyObservableCollection(Of BSAction)

  Private _PingTest As BSTest
  Private _WaitTest As BSTest
  Private _SQLServerTest As BSTest
  Private _ShareTest As BSTest
  Private _DriveTest As BSTest
  Private _AudioInTest As BSTest
  Private _AudioOutTest As BSTest

  Protected Friend Sub NotifyPropertyChanged(propName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub

  ''' <summary>
  ''' Creates one BSTest per TestTypeEnum value and keeps a typed reference to each in its named
  ''' property; a value the Select does not list still goes into Tests.
  ''' </summary>
  Sub New(context As BSContext)
    _context = context
    Dim tests As New List(Of BSTest)
    For Each type As BSTest.TestTypeEnum In System.Enum.GetValues(GetType(BSTest.TestTypeEnum))
      Dim t As New BSTest
      t.TestType = type
      Select Case type
        Case BSTest.TestTypeEnum.Ping
          PingTest = t
        Case BSTest.TestTypeEnum.Time
          WaitTest = t
          ' Default Data for the wait test; the other tests keep their own defaults.
          WaitTest.Data = 5
        Case BSTest.TestTypeEnum.Share
          ShareTest = t
        Case BSTest.TestTypeEnum.Drive
          DriveTest = t
        Case BSTest.TestTypeEnum.SQLServerInstance
          SQLServerTest = t
        Case BSTest.TestTypeEnum.WaveInDev
          AudioInTest = t
        Case BSTest.TestTypeEnum.WaveOutDev
          AudioOutTest = t
      End Select

      tests.Add(t)
    Next
    Me.Tests = New TrulyObservableCollection(Of BSTest)(tests)
  End Sub

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  Public Property IsPrimary As Boolean
    Get
      Return Me._IsPrimary
    End Get
    Set(value As Boolean)
      ' Copies the new value to every test, so the tests always share the sequence's primary or
      ' alternate role.
      If Not Me._IsPrimary.Equals(value) Then
        Me._IsPrimary = value
        For Each test In Me._Tests
          test.Primary = Me._IsPrimary
        Next
        NotifyPropertyChanged("IsPrimary")
      End If
    End Set
  End Property

  Public Property IsEnabled As Boolean
    Get
      Return Me._IsEnabled
    End Get
    Set(value As Boolean)
      If Not Me._IsEnabled.Equals(value) Then
        Me._IsEnabled = value
        NotifyPropertyChanged("IsEnabled")
      End If
    End Set
  End Property

  ''' <summary>
  ''' Filters the collection again on each read, so it reflects IsEnabled changes made since the
  ''' last call.
  ''' </summary>
  Public ReadOnly Property EnabledTests As List(Of BSTest)
    Get
      Return Me.Tests.Where(Function(t) t.IsEnabled).ToList
    End Get
  End Property

  Public ReadOnly Property EnabledActions As List(Of BSAction)
    Get
      Return Me.Actions.Where(Function(a) a.IsEnabled).ToList
    End Get
  End Property

  <JsonIgnore()>
  Public Property Tests As TrulyObservableCollection(Of BSTest)
    Get
      Return Me._Tests
    End Get
    Private Set(value As TrulyObservableCollection(Of BSTest))
      ' Tests is assigned only by the constructor, because the setter is private.
      If Me._Tests Is Nothing OrElse Not Me._Tests.Equals(value) Then
        Me._Tests = value
        NotifyPropertyChanged("Tests")
      End If
    End Set
  End Property

  Public Property Actions As TrulyObservableCollection(Of BSAction)
    Get
      Return Me._Actions
    End Get
    Private Set(value As TrulyObservableCollection(Of BSAction))
      If Me._Actions Is Nothing OrElse Not Me._Actions.Equals(value) Then
        Me._Actions = value
        NotifyPropertyChanged("Actions")
      End If
    End Set
  End Property


  Public Property PingTest As BSTest
    Get
      Return Me._PingTest
    End Get
    Private Set(value As BSTest)
      If Me._PingTest Is Nothing OrElse Not Me._PingTest.Equals(value) Then
        Me._PingTest = value
        NotifyPropertyChanged("PingTest")
      End If
    End Set
  End Property

  Public Property WaitTest As BSTest
    Get
      Return Me._WaitTest
    End Get
    Private Set(value As BSTest)
      If Me._WaitTest Is Nothing OrElse Not Me._WaitTest.Equals(value) Then
        Me._WaitTest = value
        NotifyPropertyChanged("WaitTest")
      End If
    End Set
  End Property

  Public Property SQLServerTest As BSTest
    Get
      Return Me._SQLServerTest
    End Get
    Private Set(value As BSTest)
      If Me._SQLServerTest Is Nothing OrElse Not Me._SQLServerTest.Equals(value) Then
        Me._SQLServerTest = value
        NotifyPropertyChanged("SQLServerTest")
      End If
    End Set
  End Property

  Public Property ShareTest As BSTest
    Get
      Return Me._ShareTest
    End Get
    Private Set(value As BSTest)
      If Me._ShareTest Is Nothing OrElse Not Me._ShareTest.Equals(value) Then
        Me._ShareTest = value
        NotifyPropertyChanged("ShareTest")
      End If
    End Set
  End Property

  Public Property DriveTest As BSTest
    Get
      Return Me._DriveTest
    End Get
    Private Set(value As BSTest)
      If Me._DriveTest Is Nothing OrElse Not Me._DriveTest.Equals(value) Then
        Me._DriveTest = value
        NotifyPropertyChanged("DriveTest")
      End If
    End Set
  End Property

    Public Property AudioInTest As BSTest
        Get
      Return Me._AudioInTest
        End Get
        Private Set(value As BSTest)
            If Me._AudioInTest Is Nothing OrElse Not Me._AudioInTest.Equals(value) Then
                Me._AudioInTest = value
                NotifyPropertyChanged("AudioInTest")
            End If
        End Set
    End Property

    Public Property AudioOutTest As BSTest
        Get
            Return Me._AudioOutTest
        End Get
        Private Set(value As BSTest)
            If Me._AudioOutTest Is Nothing OrElse Not Me._AudioOutTest.Equals(value) Then
                Me._AudioOutTest = value
                NotifyPropertyChanged("AudioOutTest")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A second call while running is ignored until ResetAsync clears the flag; the given context
    ''' replaces the one from the constructor.
    ''' </summary>
    Public Sub Start(context As BSContext)
    If _isRunning Then
      Exit Sub
    End If

    _isRunning = True
    _context = context
    For Each test In EnabledTests
      test.Start(context)
    Next
  End Sub

  Public ReadOnly Property IsTestsCompleted As Boolean
    Get
      ' Compares the succeeded count with the enabled count; for example, 2 of 3 gives False. With
      ' no enabled tests, 0 = 0 gives True.
      Return EnabledTests.Where(Function(t) t.Status = BSTest.StatusEnum.Succeeded).Count = EnabledTests.Count
    End Get
  End Property

  ''' <summary>
  ''' Launches the enabled actions one after another; an action with WaitForEnd holds back the next
  ''' until its process ends or the run is cancelled.
  ''' </summary>
  Public Sub RunActions()

    _context.StatusCaption = String.Format("{0} sequence started", If(IsPrimary, "Primary", "Alternate"))
    _context.WriteToLogFile(_context.StatusCaption)
    ' Cancelling the previous source ends any WaitForEnd loop or pending restart delay left over
    ' from an earlier run before the new token is created.
    _cancellationTokenSource?.Cancel()
    _cancellationTokenSource?.Dispose()
    _cancellationTokenSource = New System.Threading.CancellationTokenSource

    Dim haveErrors As Boolean
    Dim haveAccessDeniedError As Boolean
    Dim actionList = EnabledActions
    ' The 1-based position of the current action, compared with the list count to tell whether it
    ' is the last one.
    Dim lastActionIndex = 1
    For Each action In actionList
      If _cancellationTokenSource.IsCancellationRequested Then
        Exit For
      End If

      Try
        StartAction(action)
      Catch ex As System.ComponentModel.Win32Exception When ex.NativeErrorCode = 5 ' However, if the process is run as Administrator and the delegate is not, Error 5 access "denied" on the WaitForExit will be thrown.
        ' Only flagged here; the check after the Try decides whether the error matters.
        haveAccessDeniedError = True
      Catch ex As Exception
        _context.WriteToLogFile(String.Format("Error launching action {0}: {1}", action.Path, ex.Message))
        ___BRDebug.AppendException2(ex)
        haveErrors = True
      End Try

      ' Access denied matters only for WaitForEnd actions. For example, with 3 actions and the
      ' error on the 2nd, index 2 < 3, so monitoring is turned off and the run stops with errors.
      ' On the last action, the loop ends without marking errors.
      If haveAccessDeniedError Then
        If Not action.WaitForEnd Then
          haveAccessDeniedError = False 'no need to worry
        ElseIf lastActionIndex >= actionList.Count Then
          Exit For 'no sense continuing since most likely the next action will work anyway
        Else
          _context.WriteToLogFile(String.Format("{0} action sequence: Action {1} is set to WaitForEnd, but it cannot be monitored due to an Access Denied error (usually caused by it running elevated).  Cannot continute with subsequent actions.", If(IsPrimary, "Primary", "Alternate"), action.Path))
          _context.IsMonitoring = False
          haveErrors = True
          Exit For
        End If
      End If

      lastActionIndex += 1
    Next
    ' Appends " WITH ERRORS" when any launch failed or a WaitForEnd action could not be monitored.
    _context.WriteToLogFile(String.Format("{0} action sequence finished", If(IsPrimary, "Primary", "Alternate")) & If(haveErrors, " WITH ERRORS", ""))
  End Sub

  ''' <summary>
  ''' Reuses a running process with the same file name and arguments when one is found; otherwise it
  ''' builds and starts a new one. Its Exited event is hooked only for monitored actions.
  ''' </summary>
  Private Sub StartAction(action As BSAction)
    ___BRDebug.Append2(DebugMode.AutoRestart, String.Format("Launching action: {0} {1}", action.Path, action.CommandLine))

    Dim proc As Process = BootStuffShared.FindFirstRunningProcessWithArgs(System.IO.Path.GetFileName(action.Path), action.CommandLine)
    Dim running As Boolean = proc IsNot Nothing
    If running Then
      ' HasExited is checked only when the action will be monitored; otherwise a found process
      ' simply counts as running.
      If action.AutoRestart OrElse action.WaitForEnd Then
        Try
          running = Not proc.HasExited
        Catch ex As Win32Exception When ex.NativeErrorCode = 5 ' However, if the process is run as Administrator and the delegate is not, Error 5 access "denied" on the WaitForExit will be thrown.
          ' Rethrown so that RunActions can apply its access-denied rules.
          Throw
        Catch ex As Exception
          ' Any other failure is treated as a process that has gone, so a new one is started.
          running = False
          proc.Dispose()
          proc = Nothing
        End Try
      End If
    End If
    ' A copy that has exited is replaced by a fresh process, as one not found is.
    If Not running Then
      proc = New Process
      proc.StartInfo.FileName = action.Path
      proc.StartInfo.Arguments = action.CommandLine
      If action.StartMinimised Then
        proc.StartInfo.WindowStyle = ProcessWindowStyle.Minimized
      End If
    End If

    ' The handler is attached to a reused process as well as to a new one, so either can trigger
    ' OnProcessExited.
    If action.AutoRestart OrElse action.WaitForEnd Then
      proc.EnableRaisingEvents = True
      AddHandler proc.Exited, AddressOf OnProcessExited
    End If

    ' A reused process is not started again; its existing Id is recorded instead.
    If Not running Then
      proc.Start()
    End If
    ' OnProcessExited finds the action through this Id.
    action.ProcessId = proc.Id
    action.Process = proc

    ' AutoRestart and WaitForEnd actions are both shown as Monitoring; only unmonitored actions
    ' are shown as Running.
    If action.AutoRestart Then
      action.Status = BSAction.ActionStatusEnum.Monitoring
    ElseIf action.WaitForEnd Then
      action.Status = BSAction.ActionStatusEnum.Monitoring
    Else
      action.Status = BSAction.ActionStatusEnum.Running
    End If

    If action.WaitForEnd Then
      ' Polls every 500 ms until the process exits or the token is cancelled by ResetAsync or a
      ' new RunActions call.
      Do
        proc.WaitForExit(500) 'OnProcessExited may not yet have been catpured so this sub may not return until the OS decides to
        Try
          If proc.HasExited Then
            Exit Do
          End If
        Catch ex As InvalidOperationException
          'only valid if the action has not finished loading
          Exit Do
        End Try
      Loop While Not _cancellationTokenSource.IsCancellationRequested
    End If

  End Sub

  ''' <summary>
  ''' Does nothing unless running. Clearing the flag first means Exited handlers that fire during
  ''' the reset see it and do not restart anything. Tests are cancelled one at a time, each awaited
  ''' in turn.
  ''' </summary>
  Async Function ResetAsync() As Task
    If _isRunning Then
      _isRunning = False
    Else
      Exit Function
    End If

    For Each test In EnabledTests
      Await test.CancelAsync()
    Next

    For Each action In Actions
      If action.Process IsNot Nothing Then
        ' The handler is removed before the Process object is disposed; this releases the object
        ' and leaves the program itself running.
        RemoveHandler action.Process.Exited, AddressOf OnProcessExited
        action.Process.Dispose()
        action.Process = Nothing
      End If
      action.ProcessId = 0
      action.Status = BSAction.ActionStatusEnum.Waiting
    Next

    ' Wakes any Task.Delay in OnProcessExited with a TaskCanceledException and ends WaitForEnd
    ' polling.
    _cancellationTokenSource?.Cancel()
  End Function

  ''' <summary>
  ''' Async Sub: nothing can reach the caller, so every exception ends the handler; only a failed
  ''' restart is logged.
  ''' </summary>
  Private Async Sub OnProcessExited(sender As Object, e As EventArgs)

    Dim proc = DirectCast(sender, Process)
    If proc Is Nothing Then
      Exit Sub
    End If

    ' Matches the exited process to its action by the Id that StartAction stored.
    Dim action = (From a In Actions
                Where a.ProcessId = proc.Id).FirstOrDefault
    If action Is Nothing Then
      Exit Sub
    End If
    If action.ProcessId <> proc.Id Then
      Exit Sub
    End If

    ' ProcessId is cleared before any restart, so the action no longer matches this process;
    ' StartAction stores the new Id.
    action.Status = BSAction.ActionStatusEnum.Closed
    action.ProcessId = 0
    Try
      If Not _isRunning Then 'If ResetAsync has already been run _isRunning will be False
        Exit Sub
      ElseIf _context.IsMonitoring Then
        If action.AutoRestart Then
          ' Waits 2 s, marks the action PendingRestart, then waits AutoRestartDelay more seconds;
          ' for example, a delay of 3 gives about 5 s before relaunch. IsMonitoring is checked
          ' again after each wait because it can be switched off meanwhile.
          Await Task.Delay(2000, _cancellationTokenSource.Token)
          action.Status = BSAction.ActionStatusEnum.PendingRestart
          If _context.IsMonitoring Then
            If action.AutoRestartDelay > 0 Then
              Await Task.Delay(action.AutoRestartDelay * 1000, _cancellationTokenSource.Token)
            End If
          Else
            action.Status = BSAction.ActionStatusEnum.Closed
          End If
          If _context.IsMonitoring Then
            StartAction(action)
          End If
        Else
          action.Status = BSAction.ActionStatusEnum.Closed
        End If
      Else
        action.Status = BSAction.ActionStatusEnum.Closed
      End If

    Catch ex As TaskCanceledException
      ' Cancellation from ResetAsync or a new RunActions call ends the restart quietly.
      Exit Sub
    Catch ex As ObjectDisposedException
      Exit Sub
    Catch ex As Exception
      ' A restart that fails (the program is gone, say) is logged, and the action shown closed.
      _context.WriteToLogFile(String.Format("Error launching action {0}: {1}", action.Path, ex.Message))
      action.Status = BSAction.ActionStatusEnum.Closed
      Exit Sub
    Finally
      ' Runs for every exit inside the Try, including the early return when not running, so this
      ' Process object is always detached and released; a restart uses a new one from StartAction.
      RemoveHandler proc.Exited, AddressOf OnProcessExited
      proc.Dispose()
    End Try

  End Sub

End Class

' BSTest models one startup readiness check (ping, share, drive, timed wait, audio device or SQL
' Server instance) whose properties raise PropertyChanged so a view can bind to them. Setting
' TestType fills Name and Icon, and Data holds the check's target text. Start keeps the BSContext,
' makes a new CancellationTokenSource under _lock and runs RunTest on the thread pool. RunTest
' repeats the check about once a second until it passes or is cancelled. CancelAsync cancels,
' awaits that task and resets Status and the started flag so Start can run again.
Imports System.ComponentModel
Imports System.Net.NetworkInformation
Imports System.Text
Imports System.Threading
Imports System.Windows.Media

Imports GaldeLio.Common6
Imports GaldeLio.Smx6

Imports Newtonsoft.Json

Public Class BSTest
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    Public Enum StatusEnum
        Queued
        Running
        Failed
        Succeeded
    End Enum


    Public Enum TestTypeEnum
        <Description("Network address available")> Ping
        <Description("Network share available")> Share
        <Description("Drive letter ready")> Drive
        <Description("Wait for time")> Time
        <Description("Audio out")> WaveOutDev
        <Description("Audio in")> WaveInDev
        <Description("SQL Server instance")> SQLServerInstance
    End Enum

    Public Property CancellationTokenSource As CancellationTokenSource
    Private _context As BSContext
    Private _lock As New Object
    Private _isStarted As Boolean
    Private _testTask As Task
    Private _lastStatusTimeUtc As Date
    ''' <summary>
    ''' Only RunTest and CancelAsync change Status. Moving to Succeeded also clears StatusText,
    ''' which raises its own change notification.
    ''' </summary>
    Public Property Status As StatusEnum
        Get
            Return _Status
        End Get
        Private Set(ByVal value As StatusEnum)
            If Not _Status.Equals(value) Then
                _Status = value
                If _Status = StatusEnum.Succeeded Then StatusText = Nothing
                NotifyPropertyChanged(NameOf(Status))
            End If
        End Set
    End Property
    Private _Status As StatusEnum = StatusEnum.Queued
    <Newtonsoft.Json.JsonIgnore()>
    Public Property StatusText As String
        Get
            Return _StatusText
        End Get
        Set(ByVal value As String)
            _StatusText = value
            ' VB compares Nothing as an empty string, so both Nothing and "" skip logging, but the
            ' change notification below is still raised.
            If _StatusText > "" Then
                ___BRDebug.Append2(DebugMode.Verbose, $"Test: {Name} ({EnumFunctions.EnumDescription(TestType)}) status: " & _StatusText)
                ' _lastStatusTimeUtc starts at Date's minimum, so the first message always reaches
                ' the log file. After that, a message 30 seconds after a logged one goes only to
                ' debug output, while one 61 seconds after is also logged.
                If (_lastStatusTimeUtc + TimeSpan.FromMinutes(1)) < Date.UtcNow Then
                    _context.WriteToLogFile($"Test {TestType}: {_StatusText}")
                    _lastStatusTimeUtc = Date.UtcNow
                End If
            End If
            NotifyPropertyChanged(NameOf(StatusText))
        End Set
    End Property
    Private _StatusText As String

    Public Property IsEnabled As Boolean
        Get
            Return _isEnabled
        End Get
        Set(ByVal value As Boolean)
            If Not _isEnabled.Equals(value) Then
                _isEnabled = value
                NotifyPropertyChanged(NameOf(IsEnabled))
            End If
        End Set
    End Property
    Private _isEnabled As Boolean
    Public Property Name As String
        Get
            Return _Name
        End Get
        Private Set(ByVal value As String)
            If _Name Is Nothing OrElse Not _Name.Equals(value) Then
                _Name = value
                NotifyPropertyChanged(NameOf(Name))
            End If
        End Set
    End Property
    Private _Name As String
    Public Property Icon As ImageSource
        Get
            Return _Icon
        End Get
        Private Set(ByVal value As ImageSource)
            If _Icon Is Nothing OrElse Not _Icon.Equals(value) Then
                _Icon = value
                NotifyPropertyChanged(NameOf(Icon))
            End If
        End Set
    End Property
    Private _Icon As ImageSource
    Public Property TestType As TestTypeEnum
        Get
            Return _TestType
        End Get
        Set(ByVal value As TestTypeEnum)
            If Not _TestType.Equals(value) Then
                _TestType = value
                ' Name is read from the Description attribute of the enum member, for example
                ' "Network address available" for Ping.
                Name = EnumFunctions.EnumDescription(_TestType)
                Select Case _TestType
                    Case TestTypeEnum.Ping
                        Icon = BSIcons.PingIcon
                    Case TestTypeEnum.Time
                        Icon = BSIcons.TimeIcon
                    Case TestTypeEnum.Share
                        Icon = BSIcons.ShareIcon
                    Case TestTypeEnum.Drive
                        Icon = BSIcons.DriveIcon
                    Case TestTypeEnum.SQLServerInstance
                        Icon = BSIcons.SQLServerIcon
                    Case TestTypeEnum.WaveInDev
                        Icon = BSIcons.AudioInIcon
                    Case TestTypeEnum.WaveOutDev
                        Icon = BSIcons.AudioOutIcon
                End Select
                NotifyPropertyChanged(NameOf(TestType))
            End If
        End Set
    End Property
    ''' <summary>
    ''' The field starts at -1, which matches no member. Without it, setting TestType to Ping (0)
    ''' would equal the default, skip the block, and leave Name and Icon unset.
    ''' </summary>
    Private _TestType As TestTypeEnum = CType(-1, TestTypeEnum)

    Public Property Data As String
        Get
            Return _Data
        End Get
        Set(ByVal value As String)
            If _Data Is Nothing OrElse Not _Data.Equals(value) Then
                _Data = value
                NotifyPropertyChanged(NameOf(Data))
                ' DataDisplay is computed from Data, so its binding must be told to refresh as
                ' well.
                NotifyPropertyChanged(NameOf(DataDisplay))
            End If
        End Set
    End Property
    Private _Data As String

    ''' <summary>
    ''' Parses Data as XML into SqlConnectionSettings and returns its Description. Any failure, for
    ''' example Data being a host name, a path or Nothing, yields Nothing instead of an exception.
    ''' </summary>
    Public ReadOnly Property DataDisplay As String
        Get
            Try
                Dim sql As New SqlConnectionSettings
                Dim el As Xml.Linq.XElement = Xml.Linq.XElement.Parse(Data)
                sql.SetXml(el)
                Return sql.Description
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property

    Public Property Primary As Boolean
        Get
            Return _Primary
        End Get
        Set(ByVal value As Boolean)
            If Not _Primary.Equals(value) Then
                _Primary = value
                NotifyPropertyChanged(NameOf(Primary))
            End If
        End Set
    End Property
    Private _Primary As Boolean

    Public Sub Start(context As BSContext)
        ' A second Start is ignored until CancelAsync clears _isStarted.
        If Not _isStarted Then
            _isStarted = True
            _context = context
            _context.WriteToLogFile($"{If(Primary, "Primary", "Alternate")} test: {EnumFunctions.EnumDescription(TestType)} ({Data})")
            ' The lock keeps CancelAsync and RunTest's final success update from seeing a token
            ' source that is being swapped. The previous source is disposed before it is replaced.
            SyncLock _lock
                CancellationTokenSource?.Dispose()
                CancellationTokenSource = New CancellationTokenSource
                _testTask = Task.Run(AddressOf RunTest)
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Cancelling under _lock means RunTest's success block, which takes the same lock, cannot mark
    ''' the test Succeeded after this call. Awaiting the task makes sure RunTest has stopped before
    ''' Status returns to Queued.
    ''' </summary>
    Public Async Function CancelAsync() As Task
        SyncLock _lock
            CancellationTokenSource?.Cancel()
        End SyncLock
        If Not _testTask Is Nothing Then
            Await _testTask
        End If
        Status = StatusEnum.Queued
        _testTask = Nothing
        _isStarted = False
    End Function

    ''' <summary>
    ''' The ping object, parsed settings and audio info are kept across loop passes so they are
    ''' created only once. Most cases set success and leave the loop, and the Succeeded status is
    ''' applied after the loop.
    ''' </summary>
    Private Async Function RunTest() As Task
        Dim pinger As Ping = Nothing
        Dim sqlCsSettings As SqlConnectionSettings = Nothing
        Dim audioDevInfo As BSAudioDeviceInfo = Nothing
        Dim allDevices As List(Of SmxDeviceInfo) = Nothing
        ' The event is never signalled, so waiting on it acts as a one-second pause that
        ' cancellation can cut short.
        Dim evt As New ManualResetEventSlim(False)
        Dim success As Boolean
        Do
            Me.Status = StatusEnum.Running
            Select Case TestType
                Case TestTypeEnum.Ping
                    If pinger Is Nothing Then
                        pinger = New Ping
                    End If
                    Try
                        ' Data is used as the host name or address, with a 500 ms timeout from
                        ' BootStuffShared. A non-success reply, or an exception, becomes the
                        ' status text and the ping is retried on the next pass.
                        Dim reply = pinger.Send(Data, BootStuffShared.BS_PING_TIMEOUT, Text.Encoding.Default.GetBytes("Illegitimi non carborundum"))
                        If reply.Status = IPStatus.Success Then
                            success = True
                            Exit Do
                        Else
                            StatusText = reply.Status.ToString
                        End If
                    Catch ex As Exception
                        StatusText = ex.Message
                    End Try
                Case TestTypeEnum.Drive
                    For Each drv In My.Computer.FileSystem.Drives
                        ' Data must equal the drive's Name, which includes the trailing backslash,
                        ' as in "C:\".
                        If drv.Name = Data AndAlso drv.IsReady Then
                            success = True
                            Exit Do
                        End If
                    Next

                Case TestTypeEnum.Share
                    If My.Computer.FileSystem.DirectoryExists(Data) Then
                        success = True
                        Exit Do
                    End If

                Case TestTypeEnum.Time
                    Try
                        ' Val turns Data into seconds, so "30" waits 30 seconds. Text that isn't
                        ' numeric gives 0 and passes at once. A negative value makes Task.Delay
                        ' throw, which is reported and retried every pass. Cancellation leaves the
                        ' loop without success.
                        Await Task.Delay(TimeSpan.FromSeconds(Val(Data)), Me.CancellationTokenSource.Token)
                        success = True
                        Exit Do
                    Catch ex As TaskCanceledException
                        Exit Do
                    Catch ex As Exception
                        StatusText = ex.Message
                    End Try

                Case TestTypeEnum.SQLServerInstance
                    Try
                        ' For this type, Data is read as JSON. If deserializing throws, the
                        ' settings stay Nothing and parsing is tried again on the next pass.
                        If sqlCsSettings Is Nothing Then sqlCsSettings = Newtonsoft.Json.JsonConvert.DeserializeObject(Of SqlConnectionSettings)(Data)
                        Using sqlConn As New System.Data.SqlClient.SqlConnection(sqlCsSettings.ConnectionString)
                            ' Opening the connection is the whole check, and the connection is
                            ' disposed at once.
                            Await sqlConn.OpenAsync(Me.CancellationTokenSource.Token)
                        End Using
                        success = True
                        Exit Do
                    Catch ex As TaskCanceledException
                        Exit Do
                    Catch ex As Exception
                        StatusText = ex.Message
                    End Try
                Case TestTypeEnum.WaveOutDev, TestTypeEnum.WaveInDev
                    ' This half-second delay takes no token, so it is not cut short by
                    ' cancellation.
                    Await Task.Delay(500)
                    If Me.TestType = TestTypeEnum.WaveInDev Then
                        SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Capture)
                        allDevices = SmxDeviceEnumerator.CaptureDevices
                    Else
                        SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Render)
                        allDevices = SmxDeviceEnumerator.RenderDevices
                    End If
                    If audioDevInfo Is Nothing Then
                        Try
                            ' If Data is not JSON, the error is swallowed and Data is passed as
                            ' the first argument to the BSAudioDeviceInfo constructor instead.
                            audioDevInfo = Newtonsoft.Json.JsonConvert.DeserializeObject(Of BSAudioDeviceInfo)(Data)
                        Catch ex As Exception

                        End Try
                        If audioDevInfo Is Nothing Then audioDevInfo = New BSAudioDeviceInfo(Data, Nothing)
                    End If
                    For Each dev In allDevices
                        ' A device matches on an equal Id or on a name that starts with the
                        ' configured name, ignoring case.
                        If String.Equals(dev.Id, audioDevInfo.DeviceId) OrElse
                            dev.Name.StartsWith(audioDevInfo.Name, StringComparison.InvariantCultureIgnoreCase) Then
                            ' This case sets Succeeded directly rather than through success. It
                            ' skips that when cancelled, but it exits the loop either way.
                            If Not Me.CancellationTokenSource.IsCancellationRequested Then
                                Me.Status = StatusEnum.Succeeded
                            End If
                            Exit Do
                        End If
                    Next
                    ' This is reached only when no enumerated device matched.
                    Me.StatusText = "The device is not present."
                    Exit Select
            End Select
            ' A pass that did not leave the loop turns Running into Failed. The UI therefore shows
            ' Running and Failed alternately while the test keeps retrying.
            If Me.Status = StatusEnum.Running Then Me.Status = StatusEnum.Failed

            Try
                ' The wait throws OperationCanceledException once the token is cancelled, which
                ' ends the retry loop.
                evt.Wait(1000, Me.CancellationTokenSource.Token)
            Catch ex As OperationCanceledException
                Exit Do
            End Try
        Loop
        If success Then
            SyncLock _lock
                ' CancelAsync may have cancelled after success was set. This check, under the same
                ' lock, keeps a cancelled test from reporting Succeeded.
                If Not Me.CancellationTokenSource.IsCancellationRequested Then
                    Me.Status = StatusEnum.Succeeded
                    Me.StatusText = vbNullString
                End If
            End SyncLock
        End If
        If pinger IsNot Nothing Then pinger.Dispose()
        If evt IsNot Nothing Then evt.Dispose()

    End Function
End Class

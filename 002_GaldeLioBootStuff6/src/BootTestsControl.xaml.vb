Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Newtonsoft.Json

''' <summary>
''' Edits one sequence: its tests (each enabled or not, with its data) and its actions. The SQL Server
''' test keeps its settings as SqlConnectionSettings JSON, and the audio tests the chosen device as
''' BSAudioDeviceInfo JSON.
''' </summary>
Public Class BootTestsControl
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Bindings on LayoutRoot listen to this event. The properties derived from BootSequence have
    ''' no setters of their own, so the BootSequence setter raises it for them.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Set while this code itself fills the password box or the combo selections.
    ''' SqlPasswordChanged and AudioDeviceChanged then return early instead of writing those values
    ''' back into the sequence.
    ''' </summary>
    Private _loading As Boolean

    Public Sub New()
        InitializeComponent()
        ' XAML bindings then resolve against this control's own properties.
        LayoutRoot.DataContext = Me
    End Sub

    Private _BootSequence As BSSequence
    Public Property BootSequence As BSSequence
        Get
            Return _BootSequence
        End Get
        Set(value As BSSequence)
            _BootSequence = value
            ' Cleared first so that a failed parse cannot keep the previous sequence's settings.
            SqlSettings = Nothing
            Try
                ' Any exception from the parse is swallowed, whether from a Nothing sequence,
                ' missing data or bad JSON. The next line then falls back to default settings.
                SqlSettings = JsonConvert.DeserializeObject(Of SqlConnectionSettings)(value?.SQLServerTest.Data)
            Catch ex As Exception
            End Try
            If SqlSettings Is Nothing Then SqlSettings = New SqlConnectionSettings
            _loading = True
            ' PasswordBox.Password cannot be bound in WPF, so it is filled by hand, with _loading
            ' set.
            SqlPasswordBox.Password = If(SqlSettings.Password, "")
            _loading = False
            NotifyPropertyChanged(NameOf(BootSequence))
            NotifyPropertyChanged(NameOf(IsAlternate))
            NotifyPropertyChanged(NameOf(SqlSettings))
            NotifyPropertyChanged(NameOf(CanAddAction))
            ' Runs last, once the new sequence is stored, because the combo selections come from
            ' its audio tests' data.
            SelectAudioDevices()
        End Set
    End Property

    Public ReadOnly Property IsAlternate As Boolean
        Get
            ' False when no sequence is set, as well as for the primary one.
            Return _BootSequence IsNot Nothing AndAlso Not _BootSequence.IsPrimary
        End Get
    End Property

    Private _AudioInDevices As List(Of BSAudioDeviceInfo)
    Public Property AudioInDevices As List(Of BSAudioDeviceInfo)
        Get
            Return _AudioInDevices
        End Get
        Set(value As List(Of BSAudioDeviceInfo))
            _AudioInDevices = value
            NotifyPropertyChanged(NameOf(AudioInDevices))
            ' The device lists can arrive before or after the sequence. Both setters re-run the
            ' selection, which does nothing until a sequence exists.
            SelectAudioDevices()
        End Set
    End Property

    Private _AudioOutDevices As List(Of BSAudioDeviceInfo)
    Public Property AudioOutDevices As List(Of BSAudioDeviceInfo)
        Get
            Return _AudioOutDevices
        End Get
        Set(value As List(Of BSAudioDeviceInfo))
            _AudioOutDevices = value
            NotifyPropertyChanged(NameOf(AudioOutDevices))
            SelectAudioDevices()
        End Set
    End Property

    ''' <summary>
    ''' Read once, when the control is built; later drive changes do not appear.
    ''' </summary>
    Public ReadOnly Property Drives As List(Of BSDriveInfo) = IO.DriveInfo.GetDrives().Select(Function(d) New BSDriveInfo(d)).ToList()

    Public ReadOnly Property AuthenticationModes As Array = [Enum].GetValues(GetType(SqlConnectionSettings.AuthenticationModeEnum))

    ''' <summary>
    ''' An auto property with no notification of its own; the BootSequence setter raises it.
    ''' </summary>
    Public Property SqlSettings As SqlConnectionSettings

    Public ReadOnly Property CanAddAction As Boolean
        Get
            ' False without a sequence, or once the actions reach BS_MAX_ACTIONS.
            Return _BootSequence IsNot Nothing AndAlso _BootSequence.Actions.Count < BootStuffShared.BS_MAX_ACTIONS
        End Get
    End Property

    ''' <summary>Shows the devices that the audio tests' data name, as the audio tests match them.</summary>
    Private Sub SelectAudioDevices()
        If _BootSequence Is Nothing Then Return
        _loading = True
        AudioInCombo.SelectedItem = FindDevice(_AudioInDevices, _BootSequence.AudioInTest.Data)
        AudioOutCombo.SelectedItem = FindDevice(_AudioOutDevices, _BootSequence.AudioOutTest.Data)
        _loading = False
    End Sub

    Private Shared Function FindDevice(devices As List(Of BSAudioDeviceInfo), data As String) As BSAudioDeviceInfo
        ' No device list or blank data gives Nothing, which leaves the combo without a selection.
        If devices Is Nothing OrElse String.IsNullOrWhiteSpace(data) Then Return Nothing
        Dim wanted As BSAudioDeviceInfo = Nothing
        Try
            wanted = JsonConvert.DeserializeObject(Of BSAudioDeviceInfo)(data)
        Catch ex As Exception
        End Try
        ' Data that is not JSON, or parses to Nothing, is taken as a bare device name with no id.
        ' For example, "speakers" then matches a listed "Speakers (USB Audio)" by name prefix.
        If wanted Is Nothing Then wanted = New BSAudioDeviceInfo(data, Nothing)
        ' CObj forces the Object.Equals overload, the one the ComboBox uses, so the same rule
        ' picks the item. The first match wins.
        Return devices.FirstOrDefault(Function(d) d.Equals(CObj(wanted)))
    End Function

    Private Sub AudioDeviceChanged(sender As Object, e As SelectionChangedEventArgs)
        If _loading OrElse _BootSequence Is Nothing Then Return
        Dim device = TryCast(DirectCast(sender, ComboBox).SelectedItem, BSAudioDeviceInfo)
        If device Is Nothing Then Return
        ' Both combos share this handler; the sender decides which test's data changes.
        Dim test = If(sender Is AudioInCombo, _BootSequence.AudioInTest, _BootSequence.AudioOutTest)
        ' Stored as JSON, the form FindDevice reads first.
        test.Data = JsonConvert.SerializeObject(device)
    End Sub

    Private Sub SqlSettingsChanged(sender As Object, e As DataTransferEventArgs)
        ' Raised when a binding writes to SqlSettings. The whole settings object is serialised
        ' again.
        SaveSqlSettings()
    End Sub

    Private Sub SqlPasswordChanged(sender As Object, e As RoutedEventArgs)
        If _loading OrElse SqlSettings Is Nothing Then Return
        SqlSettings.Password = SqlPasswordBox.Password
        SaveSqlSettings()
    End Sub

    Private Sub SaveSqlSettings()
        If _BootSequence Is Nothing OrElse SqlSettings Is Nothing Then Return
        ' Json.NET writes ConnectionString only when one was set explicitly
        ' (ShouldSerializeConnectionString). Otherwise the parts alone are kept.
        _BootSequence.SQLServerTest.Data = JsonConvert.SerializeObject(SqlSettings)
    End Sub

    Private Sub AddActionClick(sender As Object, e As RoutedEventArgs)
        If Not CanAddAction Then Return
        ' A new action takes the sequence's Primary flag and starts as OtherApplication.
        Dim action As New BSAction With {.Primary = _BootSequence.IsPrimary, .ActionType = BSAction.ActionTypeEnum.OtherApplication}
        _BootSequence.Actions.Add(action)
        ActionsGrid.SelectedItem = action
        ' The count just changed, so whether another action fits must be re-evaluated.
        NotifyPropertyChanged(NameOf(CanAddAction))
    End Sub

    Private Sub RemoveActionClick(sender As Object, e As RoutedEventArgs)
        Dim action = TryCast(ActionsGrid.SelectedItem, BSAction)
        If action Is Nothing Then Return
        ' Commits any row edit in progress before the item leaves the collection.
        ActionsGrid.CommitEdit(DataGridEditingUnit.Row, True)
        _BootSequence.Actions.Remove(action)
        NotifyPropertyChanged(NameOf(CanAddAction))
    End Sub

    Private Sub BrowseActionClick(sender As Object, e As RoutedEventArgs)
        Dim action = TryCast(ActionsGrid.SelectedItem, BSAction)
        If action Is Nothing Then Return
        Dim dialog As New Microsoft.Win32.OpenFileDialog With {
            .Title = "Select the program to start",
            .Filter = "Programs|*.exe;*.bat;*.cmd;*.com;*.vbs|All files|*.*",
            .FileName = If(action.Path, "")}
        ' ShowDialog returns a nullable Boolean. Only True, meaning a file was chosen, changes the
        ' path.
        If dialog.ShowDialog(Window.GetWindow(Me)) = True Then
            ActionsGrid.CommitEdit(DataGridEditingUnit.Row, True)
            action.Path = dialog.FileName
        End If
    End Sub
End Class

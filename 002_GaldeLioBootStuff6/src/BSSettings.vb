' Loads and saves the BootStuff configuration: general options kept as change-notifying
' properties, plus the tests and actions of the context's primary and alternate sequences. When no
' XML settings file exists but the legacy INI file does, ReadSettings migrates from the INI file
' and from legacy SQL settings in the registry, then saves the result at once through
' WriteSettings. Otherwise it reads the XML file. WriteSettings rebuilds the whole XML document
' from the current properties and both sequences and overwrites the file, using the same element
' names ReadSettings looks for, so a rename on one side must be mirrored on the other. Both
' methods work on the sequences owned by the BSContext given to the constructor.
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports GaldeLio.Common6
Imports GaldeLio.Smx6

Public Class BSSettings
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Fixed location of the XML settings file under the Profile1 local files directory; computed
    ''' once at construction and used for both reading and writing.
    ''' </summary>
    Private _SettingsFile As String = IO.Path.Combine(GetLocalFilesDirectory("Profile1"), "BootStuff v6", BootStuffShared.BS_XML_FILENAME)
    Private _LegacyIniFile As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "PrinoVik", "BootStuff v1", BootStuffShared.BS_LEGACY_INI_FILENAME) ' Legacy INI file location
    ''' <summary>
    ''' Supplies the primary and alternate sequences that ReadSettings fills and WriteSettings
    ''' serialises, and the log writer used at the end of ReadSettings.
    ''' </summary>
    Private _Context As BSContext

    Public Sub New(ByVal context As BSContext)
        _Context = context
    End Sub

    ''' <summary>
    ''' Actions are appended to each sequence's Actions list rather than replacing it, so a second
    ''' call on the same context would add the same actions again.
    ''' </summary>
    Public Sub ReadSettings()
        Dim dataPath As String = IO.Path.Combine(GetLocalFilesDirectory("Profile1"), "BootStuff v6")
        SharedMethods.CreateDirectory(dataPath, False)
        ' Default log folder, replaced later by the XML value when one is stored.
        LogLocation = IO.Path.Combine(dataPath, "Logs")

        ' Captured once before any migration, so after a legacy import has written the XML file
        ' the XML branch below is still skipped and the freshly migrated in-memory values are
        ' kept.
        Dim SettingsFileExists As Boolean = CheckFileExists(_SettingsFile)
        If CheckFileExists(_LegacyIniFile) AndAlso SettingsFileExists = False Then
            ' Legacy settings exist, but not the new xml file, Need to tranfer the settings
            Dim iniFile As New cINIFile(_LegacyIniFile)
            Dim Section As String
            Dim ActionSection As String
            ' Pass 1 handles the primary sequence and pass 2 the alternate one; only the INI key
            ' prefixes differ between passes, e.g. PrimaryTest… versus AlternateTest….
            For seq As Integer = 1 To 2
                Dim sequence As BSSequence
                If seq = 1 Then
                    sequence = _Context.PrimarySequence
                    Section = "PrimaryTest"
                    ActionSection = "PrimaryAction"
                Else
                    sequence = _Context.AlternateSequence
                    Section = "AlternateTest"
                    ActionSection = "AlternateAction"
                End If
                If seq = 1 Then
                    ' The primary sequence is always enabled; only the alternate one has a stored
                    ' switch.
                    sequence.IsEnabled = True
                Else
                    sequence.IsEnabled = iniFile.ReadBoolean("General", "UseAlternateSequence", False)
                End If
                For Each testEnum In System.Enum.GetValues(GetType(BSTest.TestTypeEnum))
                    ' Legacy keys use the enum's numeric value, not its name, so a test type whose
                    ' value is 3 is read from keys such as 'PrimaryTest3Enabled' and
                    ' 'PrimaryTest3Data'.
                    Dim testEnumInt As Int16 = Convert.ToInt16(testEnum)
                    ' Tests ----------------------------------------------------------------------------
                    Select Case testEnum
                        Case BSTest.TestTypeEnum.Ping
                            sequence.PingTest.IsEnabled = iniFile.ReadBoolean("General", Section & testEnumInt & "Enabled", False)
                            sequence.PingTest.Data = iniFile.ReadString("General", Section & testEnumInt & "Data", "")
                        Case BSTest.TestTypeEnum.Time
                            sequence.WaitTest.IsEnabled = iniFile.ReadBoolean("General", Section & testEnumInt & "Enabled", False)
                            ' The wait time defaults to 5 when the key is absent.
                            sequence.WaitTest.Data = iniFile.ReadInteger("General", Section & testEnumInt & "Data", 5)
                        Case BSTest.TestTypeEnum.SQLServerInstance
                            sequence.SQLServerTest.IsEnabled = iniFile.ReadBoolean("General", Section & testEnumInt & "Enabled", False)
                            ' SQL settings are not read from the INI file but from the registry,
                            ' chosen by whether this is the primary pass.
                            sequence.SQLServerTest.Data = ReadSqlConnectionSettings(seq = 1)
                        Case BSTest.TestTypeEnum.Share
                            sequence.ShareTest.IsEnabled = iniFile.ReadBoolean("General", Section & testEnumInt & "Enabled", False)
                            sequence.ShareTest.Data = iniFile.ReadString("General", Section & testEnumInt & "Data", "")
                        Case BSTest.TestTypeEnum.Drive
                            sequence.DriveTest.IsEnabled = iniFile.ReadBoolean("General", Section & testEnumInt & "Enabled", False)
                            ' Only the first character is kept and turned into a root path:
                            ' 'D:\Data' becomes 'D:\'.
                            sequence.DriveTest.Data = Left(iniFile.ReadString("General", Section & testEnumInt & "Data", ""), 1) & ":\"
                        Case BSTest.TestTypeEnum.WaveInDev
                            ' Initialise the audio device list
                            SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Capture)
                            sequence.AudioInTest.IsEnabled = iniFile.ReadBoolean("General", Section & testEnumInt & "Enabled", False)
                            sequence.AudioInTest.Data = iniFile.ReadString("General", Section & testEnumInt & "Data", "")
                            Try
                                JsonConvert.DeserializeObject(Of BSAudioDeviceInfo)(sequence.AudioInTest.Data)
                            Catch ex As Exception

                            End Try
                            ' The stored legacy text is wrapped in a device-info object whose name
                            ' is then matched against the currently enumerated capture devices.
                            Dim existingDevice As New BSAudioDeviceInfo(sequence.AudioInTest.Data, Nothing)
                            ' Try to confirm that the device still exists (and get the new ID in case it has changed)
                            For Each captureDevice In SmxDeviceEnumerator.CaptureDevices
                                ' A case-insensitive prefix match; the loop does not stop at the
                                ' first hit, so when several devices match, the last one's name
                                ' and id win.
                                If captureDevice.Name.StartsWith(existingDevice.Name, StringComparison.InvariantCultureIgnoreCase) Then
                                    existingDevice.Name = captureDevice.Name
                                    existingDevice.DeviceId = captureDevice.Id
                                End If
                            Next
                            ' Data ends up as JSON whether or not a device matched.
                            sequence.AudioInTest.Data = JsonConvert.SerializeObject(existingDevice)
                        Case BSTest.TestTypeEnum.WaveOutDev
                            ' Initialise the audio device list
                            SmxDeviceEnumerator.EnumerateDevices(Smx.DeviceTypeEnum.Render)
                            sequence.AudioOutTest.IsEnabled = iniFile.ReadBoolean("General", Section & testEnumInt & "Enabled", False)
                            sequence.AudioOutTest.Data = iniFile.ReadString("General", Section & testEnumInt & "Data", "")
                            Try
                                JsonConvert.DeserializeObject(Of BSAudioDeviceInfo)(sequence.AudioOutTest.Data)
                            Catch ex As Exception

                            End Try
                            ' Same matching as the capture case, but against render devices.
                            Dim existingDevice As New BSAudioDeviceInfo(sequence.AudioOutTest.Data, Nothing)
                            ' Try to confirm that the device still exists (and get the new ID in case it has changed)
                            For Each renderDevice In SmxDeviceEnumerator.RenderDevices
                                If renderDevice.Name.StartsWith(existingDevice.Name, StringComparison.InvariantCultureIgnoreCase) Then
                                    existingDevice.Name = renderDevice.Name
                                    existingDevice.DeviceId = renderDevice.Id
                                End If
                            Next
                            sequence.AudioOutTest.Data = JsonConvert.SerializeObject(existingDevice)
                    End Select
                Next
                ' Legacy actions -------------------------------------------------------------------
                Dim count As Integer = Math.Min(iniFile.ReadInteger("General", ActionSection & "Count", 0), BootStuffShared.BS_MAX_ACTIONS)
                ' Keys are 1-based, e.g. action 2 of the primary sequence reads
                ' 'PrimaryAction2Name', 'PrimaryAction2Data' and so on.
                For actionIndex As Integer = 1 To count
                    Dim action As New BSAction
                    action.DisplayName = iniFile.ReadString("General", ActionSection & ModGeneral.ToInvariantString(actionIndex) & "Name", "")
                    action.Path = iniFile.ReadString("General", ActionSection & ModGeneral.ToInvariantString(actionIndex) & "Data", "")
                    action.CommandLine = iniFile.ReadString("General", ActionSection & ModGeneral.ToInvariantString(actionIndex) & "CommandLine", "")
                    action.StartMinimised = iniFile.ReadBoolean("General", ActionSection & ModGeneral.ToInvariantString(actionIndex) & "StartMinimized", False)
                    action.WaitForEnd = iniFile.ReadBoolean("General", ActionSection & ModGeneral.ToInvariantString(actionIndex) & "WaitFor", False)
                    ' Imported actions are typed Legacy, whereas XML-loaded actions default to
                    ' BrApplication when no type is stored.
                    action.ActionType = BSAction.ActionTypeEnum.Legacy
                    sequence.Actions.Add(action)
                Next
            Next
            ' General options are read once, after both sequences.
            AlternateSequenceDelay = iniFile.ReadInteger("General", "AlternateSequenceDelay", 30)
            UsePassword = iniFile.ReadBoolean("General", "UsePassword", False)
            Password = iniFile.ReadString("General", "Password", "")
            ' Keeps the property in step with the alternate sequence's enabled flag read during
            ' pass 2.
            UseAlternateSequence = _Context.AlternateSequence.IsEnabled
            ' Persists the migrated settings, so the next start finds the XML file and skips this
            ' migration.
            WriteSettings()
        End If

        If SettingsFileExists Then

            Dim xml As XDocument
            Try
                xml = XDocument.Load(_SettingsFile)
            Catch ex As Exception
                ' On a load failure the error is reported and the method returns early, leaving
                ' current values in place and skipping the 'Configuration Loaded' log entry.
                ReportError($"reading the BootStuff settings from '{_SettingsFile}'", ex, False)
                Exit Sub
            End Try

            LogLocation = ReadSettingFromXml(xml, "logLocation", Nothing)
            ' A blank or missing value falls back to the same default Logs folder set above.
            If String.IsNullOrWhiteSpace(LogLocation) Then
                LogLocation = IO.Path.Combine(GetLocalFilesDirectory("Profile1"), "BootStuff v6", "Logs")
            End If
            AlternateSequenceDelay = ReadSettingFromXml(Of Integer)(xml, "alternateSequenceDelay", 30)
            UsePassword = ReadSettingFromXml(Of Boolean)(xml, "usePassword", False)
            Password = ReadSettingFromXml(xml, "password", Nothing)
            UseAlternateSequence = ReadSettingFromXml(Of Boolean)(xml, "useAlternateSequence", False)
            CloseOnCompletion = ReadSettingFromXml(Of Boolean)(xml, "closeOnCompletion", False)
            ' The stored flag drives the alternate sequence's enabled state, as in the migration
            ' path.
            _Context.AlternateSequence.IsEnabled = UseAlternateSequence

            For seq As Integer = 1 To 2
                Dim sequence As BSSequence
                If seq = 1 Then
                    sequence = _Context.PrimarySequence
                Else
                    sequence = _Context.AlternateSequence
                End If
                ' Descendants finds the element at any depth; if it is absent, that sequence keeps
                ' its current tests and gets no actions.
                Dim seqElement As XElement = If(seq = 1, xml.Descendants(XName.Get("primarySequence")).FirstOrDefault, xml.Descendants(XName.Get("alternateSequence")).FirstOrDefault)

                If seqElement IsNot Nothing Then

                    ' Tests
                    For Each testType In [Enum].GetValues(GetType(BSTest.TestTypeEnum))
                        Dim aTestElement As XElement
                        ' Test elements are named after the enum member, e.g. <Ping>, as
                        ' WriteSettings emits them; a missing element leaves that test untouched.
                        aTestElement = seqElement.Element(testType.ToString)
                        If aTestElement IsNot Nothing Then
                            Dim aTest As BSTest = Nothing
                            Select Case testType
                                Case BSTest.TestTypeEnum.Ping
                                    aTest = sequence.PingTest
                                Case BSTest.TestTypeEnum.Time
                                    aTest = sequence.WaitTest
                                Case BSTest.TestTypeEnum.Share
                                    aTest = sequence.ShareTest
                                Case BSTest.TestTypeEnum.Drive
                                    aTest = sequence.DriveTest
                                Case BSTest.TestTypeEnum.SQLServerInstance
                                    aTest = sequence.SQLServerTest
                                Case BSTest.TestTypeEnum.WaveInDev
                                    aTest = sequence.AudioInTest
                                Case BSTest.TestTypeEnum.WaveOutDev
                                    aTest = sequence.AudioOutTest
                            End Select
                            If aTest IsNot Nothing Then
                                aTest.IsEnabled = ReadSettingFromXml(Of Boolean)(aTestElement, "isEnabled", False)
                                ' Test data is kept as text; for the SQL and audio tests the
                                ' migration stores JSON in it.
                                aTest.Data = ReadSettingFromXml(aTestElement, "data", Nothing)
                            End If
                        End If
                    Next

                    ' Actions
                    Dim actionsElement As IEnumerable(Of XElement) = seqElement.Descendants(XName.Get("actions")).Descendants(XName.Get("action"))
                    ' Descendants returns an empty sequence rather than Nothing, so the loop
                    ' simply runs zero times when there are no <action> elements.
                    If actionsElement IsNot Nothing Then
                        For Each actionElement In actionsElement
                            Dim anAction As New BSAction
                            anAction.IsEnabled = ReadSettingFromXml(Of Boolean)(actionElement, "isEnabled", False)
                            anAction.DisplayName = ReadSettingFromXml(actionElement, "displayName", Nothing)
                            anAction.Path = ReadSettingFromXml(actionElement, "path", Nothing)
                            anAction.CommandLine = ReadSettingFromXml(actionElement, "commandLine", Nothing)
                            anAction.StartMinimised = ReadSettingFromXml(Of Boolean)(actionElement, "startMinimised", False)
                            anAction.WaitForEnd = ReadSettingFromXml(Of Boolean)(actionElement, "waitForEnd", False)
                            ' A missing actionType defaults to BrApplication; a missing
                            ' autoRestartDelay defaults to 8.
                            anAction.ActionType = ReadSettingFromXml(Of BSAction.ActionTypeEnum)(actionElement, "actionType", BSAction.ActionTypeEnum.BrApplication)
                            anAction.AutoRestart = ReadSettingFromXml(Of Boolean)(actionElement, "autoRestart", False)
                            anAction.AutoRestartDelay = ReadSettingFromXml(Of Integer)(actionElement, "autoRestartDelay", 8)
                            ' Primary comes from which sequence element the action was found in,
                            ' not from the file.
                            anAction.Primary = (seq = 1)
                            sequence.Actions.Add(anAction)
                        Next
                    End If

                End If
            Next

            Dim updatesJson As String = ReadSettingFromXml(xml, "updatesSettings", Nothing)
            ' VB string comparison treats Nothing as empty, so both a missing and an empty value
            ' skip deserialisation.
            If updatesJson > "" Then
                Try
                    ' On failure UpdatesSettings keeps whatever value it already had.
                    UpdatesSettings = JsonConvert.DeserializeObject(Of GaldeLio.Common6.Updates.UpdatesSettings)(updatesJson)
                Catch ex As Exception
                    ' Failed to deserialize, maybe changes to the data structure?
                End Try
            End If

        End If

        ' Logged after either path, and also when neither settings file exists.
        _Context.WriteToLogFile("Configuration Loaded " & StrDup(20, "-"))

    End Sub

    ''' <summary>
    ''' The document is built completely in memory before the file is touched.
    ''' </summary>
    Public Sub WriteSettings()

        Dim RootElement As XElement = New XElement(XName.Get("bootStuff6"))
        ' Adding an empty string keeps the element from being written as a self-closing tag when
        ' nothing else is added; the sequence, actions and action elements use the same pattern.
        RootElement.Add("")

        With RootElement
            ' Free-text values go into CDATA, so paths, passwords and command lines need no
            ' escaping.
            .Add(ToXElementCData(LogLocation, "logLocation"))
            .Add(ToXElement(AlternateSequenceDelay, "alternateSequenceDelay"))
            .Add(ToXElement(UsePassword, "usePassword"))
            .Add(ToXElementCData(Password, "password"))
            .Add(ToXElement(UseAlternateSequence, "useAlternateSequence"))
            .Add(ToXElement(CloseOnCompletion, "closeOnCompletion"))

            ' Both sequence elements are attached up front; the loop below fills them through
            ' seqElement.
            Dim PrimaryElement As New XElement(XName.Get("primarySequence"))
            PrimaryElement.Add("")
            .Add(PrimaryElement)

            Dim AlternateElement As New XElement(XName.Get("alternateSequence"))
            AlternateElement.Add("")
            .Add(AlternateElement)

            For seq As Integer = 1 To 2

                Dim sequence As BSSequence
                If seq = 1 Then
                    sequence = _Context.PrimarySequence
                Else
                    sequence = _Context.AlternateSequence
                End If

                ' Create a block for each sequence
                Dim seqElement As XElement
                If seq = 1 Then seqElement = PrimaryElement Else seqElement = AlternateElement

                ' Do the tests

                For Each testType In [Enum].GetValues(GetType(BSTest.TestTypeEnum))

                    ' The element name is the enum member name, which ReadSettings uses to find it
                    ' again.
                    Dim aTestElement As XElement = XElement.Parse($"<{testType}></{testType}>")

                    Dim aTest As BSTest = Nothing
                    Select Case testType
                        Case BSTest.TestTypeEnum.Ping
                            aTest = sequence.PingTest
                        Case BSTest.TestTypeEnum.SQLServerInstance
                            aTest = sequence.SQLServerTest
                        Case BSTest.TestTypeEnum.Time
                            aTest = sequence.WaitTest
                        Case BSTest.TestTypeEnum.Share
                            aTest = sequence.ShareTest
                        Case BSTest.TestTypeEnum.Drive
                            aTest = sequence.DriveTest
                        Case BSTest.TestTypeEnum.WaveInDev
                            aTest = sequence.AudioInTest
                        Case BSTest.TestTypeEnum.WaveOutDev
                            aTest = sequence.AudioOutTest
                    End Select

                    ' A test type without a matching sequence property is left out of the file.
                    If aTest IsNot Nothing Then
                        aTestElement.Add(ToXElement(aTest.IsEnabled, "isEnabled"))
                        aTestElement.Add(ToXElementCData(aTest.Data, "data"))
                        seqElement.Add(aTestElement)
                    End If

                Next

                Dim ActionsElement As New XElement(XName.Get("actions"))
                ActionsElement.Add("")
                seqElement.Add(ActionsElement)

                ' Actions are written in list order, which ReadSettings reproduces by appending
                ' them back; the Primary flag is not written because it is derived from the
                ' enclosing sequence element.
                For Each item As BSAction In sequence.Actions
                    Dim ActionElement As New XElement(XName.Get("action"))
                    ActionElement.Add("")
                    ActionsElement.Add(ActionElement)
                    With ActionElement
                        .Add(ToXElement(item.IsEnabled, "isEnabled"))
                        .Add(ToXElementCData(item.DisplayName, "displayName"))
                        .Add(ToXElementCData(item.Path, "path"))
                        .Add(ToXElementCData(item.CommandLine, "commandLine"))
                        .Add(ToXElement(item.StartMinimised, "startMinimised"))
                        .Add(ToXElement(item.WaitForEnd, "waitForEnd"))
                        .Add(ToXElement(item.ActionType, "actionType"))
                        .Add(ToXElement(item.AutoRestart, "autoRestart"))
                        .Add(ToXElement(item.AutoRestartDelay, "autoRestartDelay"))
                    End With
                Next

            Next

            ' Omitted when Nothing; ReadSettings then leaves UpdatesSettings unchanged.
            If UpdatesSettings IsNot Nothing Then
                ' IgnoreAndPopulate drops members that hold their default values, so on reading
                ' they take whatever the type itself initialises.
                .Add(ToXElementCData(JsonConvert.SerializeObject(UpdatesSettings,
                    New JsonSerializerSettings With {.DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate}), "updatesSettings"))
            End If

        End With

        Try
            Dim directory As String = IO.Path.GetDirectoryName(_SettingsFile)
            ' Creates the folder first, so saving works even if ReadSettings has not created it.
            If Not IO.Directory.Exists(directory) Then IO.Directory.CreateDirectory(directory)
            ' The XML declaration is written by hand because XElement.ToString omits it;
            ' WriteAllText encodes as UTF-8, matching the declaration.
            IO.File.WriteAllText(_SettingsFile, $"<?xml version=""1.0"" encoding=""utf-8""?>" & vbLf & RootElement.ToString)
        Catch ex As Exception
            ' Save failures are reported, not thrown, so callers continue with the in-memory
            ' settings.
            ReportError($"saving the BootStuff settings to '{_SettingsFile}'", ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the legacy SQL connection settings for one sequence as JSON, or Nothing when they
    ''' cannot be read; the alternate sequence maps to the 'Secondary' registry key.
    ''' </summary>
    Private Function ReadSqlConnectionSettings(ByVal primarySequence As Boolean) As String
        Dim value As SqlConnectionSettings = Nothing
        Dim sequence As String
        If primarySequence Then
            sequence = "Primary"
        Else
            sequence = "Secondary"
        End If
        Try
            ' Opened read-only, with the 32-bit registry path spelled out explicitly.
            Using key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(String.Format("SOFTWARE\WOW6432Node\PrinoVik\BootStuff v1\{0}\SQLConnection", sequence), False)
                value = New SqlConnectionSettings
                value.ConnectionString = key.GetValue("AdvancedSettingsString", Nothing)
                value.ServerNameInstance = key.GetValue("ServerNameInstance", Nothing)
                value.LoginName = key.GetValue("LoginName", Nothing)
                value.Password = key.GetValue("Password", Nothing)
                ' Val turns the stored value into a number; a missing value falls back to
                ' AuthenticationModeEnum.Default.
                value.AuthenticationMode = Val(key.GetValue("AuthenticationMode", SqlConnectionSettings.AuthenticationModeEnum.Default))
                value.AdditionalParameters = key.GetValue("AdditionalParameters", Nothing)
            End Using
        Catch ex As Exception
            ' A missing key (or any failure to read it) gives no settings, not empty ones.
            value = Nothing
        End Try
        If value IsNot Nothing Then
            Return JsonConvert.SerializeObject(value)
        Else
            Return Nothing
        End If
    End Function

#Region "PropertyChanged"

    ''' <summary>
    ''' Each property setter calls this only after deciding the value has changed.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

    Public Property LogLocation As String
        Get
            Return _LogLocation
        End Get
        Set(value As String)
            ' For string properties, a Nothing current value always counts as a change, so setting
            ' Nothing over Nothing still raises PropertyChanged; otherwise String.Equals decides,
            ' case-sensitively.
            If _LogLocation Is Nothing OrElse Not _LogLocation.Equals(value) Then
                _LogLocation = value
                NotifyPropertyChanged("LogLocation")
            End If
        End Set
    End Property
    Private _LogLocation As String

    Public Property UseAlternateSequence As Boolean
        Get
            Return _UseAlternateSequence
        End Get
        Set(value As Boolean)
            ' Value-type setters compare with Equals and notify only on a real change.
            If Not _UseAlternateSequence.Equals(value) Then
                _UseAlternateSequence = value
                NotifyPropertyChanged("UseAlternateSequence")
            End If
        End Set
    End Property
    Private _UseAlternateSequence As Boolean

    Public Property UsePassword As Boolean
        Get
            Return _UsePassword
        End Get
        Set(value As Boolean)
            If Not _UsePassword.Equals(value) Then
                _UsePassword = value
                NotifyPropertyChanged("UsePassword")
            End If
        End Set
    End Property
    Private _UsePassword As Boolean

    Public Property Password As String
        Get
            Return _Password
        End Get
        Set(value As String)
            If _Password Is Nothing OrElse Not _Password.Equals(value) Then
                _Password = value
                NotifyPropertyChanged("Password")
            End If
        End Set
    End Property
    Private _Password As String

    Public Property AlternateSequenceDelay As Integer
        Get
            Return _AlternateSequenceDelay
        End Get
        Set(value As Integer)
            If Not _AlternateSequenceDelay.Equals(value) Then
                _AlternateSequenceDelay = value
                NotifyPropertyChanged("AlternateSequenceDelay")
            End If
        End Set
    End Property
    ''' <summary>
    ''' The default of 30 matches the fallback used when reading both the INI and XML files.
    ''' </summary>
    Private _AlternateSequenceDelay As Integer = 30

    Public Property CloseOnCompletion As Boolean
        Get
            Return _CloseOnCompletion
        End Get
        Set(value As Boolean)
            If Not _CloseOnCompletion.Equals(value) Then
                _CloseOnCompletion = value
                NotifyPropertyChanged("CloseOnCompletion")
            End If
        End Set
    End Property
    Private _CloseOnCompletion As Boolean = False

    Public Property UpdatesSettings As Common6.Updates.UpdatesSettings
        Get
            Return _UpdatesSettings
        End Get
        Set(value As Common6.Updates.UpdatesSettings)
            ' A change is judged by the UpdatesSettings type's own Equals; a Nothing current value
            ' always counts as a change.
            If _UpdatesSettings Is Nothing OrElse Not _UpdatesSettings.Equals(value) Then
                _UpdatesSettings = value
                NotifyPropertyChanged("UpdatesSettings")
            End If
        End Set
    End Property

    Private _UpdatesSettings As Common6.Updates.UpdatesSettings

End Class

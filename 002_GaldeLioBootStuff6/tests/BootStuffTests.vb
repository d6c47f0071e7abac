Imports System.Net
Imports NetSparkleUpdater
Imports NetSparkleUpdater.AssemblyAccessors
Imports NetSparkleUpdater.Configurations
Imports NetSparkleUpdater.Enums
Imports NetSparkleUpdater.SignatureVerifiers

''' <summary>
''' BootStuff 6's own classes that run under Mono without WPF, through the built exe: the first-run
''' update track, the audio device match of Tests and Actions, and Options' lookup of where AutoLogon 2
''' is installed.
''' </summary>
Public Class BootStuffTests

    ''' <summary>Serves the feed on 127.0.0.1 for as many requests as the call makes, and returns its address.</summary>
    Private Shared Function ServeFeed(feed As String, requests As Integer) As String
        ' Binding to port 0 lets the system pick a free port. The probe is stopped so HttpListener
        ' can take that number.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim listener As New HttpListener
        ' HttpListener prefixes must end with "/". Any path below the prefix, appcast.xml
        ' included, reaches this listener.
        Dim address = $"http://127.0.0.1:{port}/updates/"
        listener.Prefixes.Add(address)
        listener.Start()
        ' Answers exactly as many requests as asked, each with the same feed, then closes.
        ' GetContext blocks, so the listener stays open until that many requests arrive.
        Task.Run(Sub()
                     For i = 1 To requests
                         Dim context = listener.GetContext()
                         Dim body = Text.Encoding.UTF8.GetBytes(feed)
                         context.Response.ContentType = "application/xml"
                         context.Response.OutputStream.Write(body, 0, body.Length)
                         context.Response.Close()
                     Next
                     listener.Close()
                 End Sub)
        Return address & "appcast.xml"
    End Function

    ''' <summary>Keeps the updater's state where the program's own configuration keeps it.</summary>
    Private Class UpdatesRegistryConfiguration
        Inherits RegistryConfiguration

        Public Sub New()
            MyBase.New(New AssemblyReflectionAccessor(Nothing))
        End Sub

        Public Overrides Function BuildRegistryPath() As String
            ' Puts the updater's state under the program's shared HKCU key, in its AutoUpdate
            ' subkey.
            Return BootStuffShared.SharedHkcuRegistryKey & "\AutoUpdate"
        End Function
    End Class

    <Fact>
    Public Async Function FirstRunFindsTheTrackOfTheRunningVersionInTheFeed() As Task
        Dim running As New Version(6, 0, 0, 0)
        Dim feed = "<appcast>" &
                   "<item version=""6.1.0.0"" beta=""false"" url=""http://127.0.0.1/setup.exe""/>" &
                   "<item version=""6.0.0.0"" beta=""true"" url=""http://127.0.0.1/setup-beta.exe""/>" &
                   "</appcast>"
        Using updater As New SparkleUpdater(ServeFeed(feed, 1), New DSAChecker(SecurityMode.Strict, Nothing, "NetSparkle_DSA.pub")) With {.Configuration = New UpdatesRegistryConfiguration}
            Assert.Equal(NetSparkleHelper.CheckTrackResultEnum.Beta, Await NetSparkleHelper.CheckForCurrentVersionTrackInAppCast(running, updater))
        End Using

        ' Each updater gets its own one-request server, since the previous one closed after
        ' answering.
        Using updater As New SparkleUpdater(ServeFeed(feed, 1), New DSAChecker(SecurityMode.Strict, Nothing, "NetSparkle_DSA.pub")) With {.Configuration = New UpdatesRegistryConfiguration}
            Assert.Equal(NetSparkleHelper.CheckTrackResultEnum.NotFound, Await NetSparkleHelper.CheckForCurrentVersionTrackInAppCast(New Version(5, 9, 0, 0), updater))
        End Using
    End Function

    <Fact>
    Public Sub AudioDeviceMatchesByNamePrefixOrIdWhereItIsComparedAsAnObject()
        ' As a bound ComboBox compares its items: through Object.Equals.
        Dim listed As Object = New BSAudioDeviceInfo("Speakers (USB Audio)", "{0.0.0.1}")
        ' A name prefix matches regardless of case when the wanted device has no id.
        Assert.True(listed.Equals(New BSAudioDeviceInfo("speakers", Nothing)))
        ' The same id matches even though the names differ.
        Assert.True(listed.Equals(New BSAudioDeviceInfo("Headphones", "{0.0.0.1}")))
        ' A different id and a name that is not a prefix do not match.
        Assert.False(listed.Equals(New BSAudioDeviceInfo("Headphones", "{0.0.0.2}")))
        ' Any object that is not a device is never equal.
        Assert.False(listed.Equals("Speakers"))
    End Sub

    <Fact>
    Public Sub AutoLogonLocationIsReadFromTheRegistryElseTheDefault()
        Const key As String = "SOFTWARE\PrinoVik\Utils\AutoLogon v2"
        ' The key must be absent at first, so ReadString returns the given default "".
        Assert.Equal("", BRRegistry.ReadString(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, key, "AppLocation", ""))
        Try
            Using k = Registry.LocalMachine.CreateSubKey(key)
                k.SetValue("AppLocation", "/opt/AutoLogon2/GaldeLioAutoLogon2.exe")
            End Using
            Assert.Equal("/opt/AutoLogon2/GaldeLioAutoLogon2.exe", BRRegistry.ReadString(BRRegistry.HiveConstants.HKEY_LOCAL_MACHINE, key, "AppLocation", ""))
        Finally
            ' Removes the top-level key created above the AutoLogon key. With False, no error is
            ' raised if it is already gone.
            Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\PrinoVik", False)
        End Try
    End Sub
End Class

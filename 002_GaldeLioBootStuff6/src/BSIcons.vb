Imports BootStuffShared
Imports System.IO
Imports System.Windows
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

''' <summary>
''' Holds the application's image resources in shared fields, loading them all once, together with a
''' lookup from file path to icon that caches icons pulled from executable files.
''' </summary>
Public Class BSIcons
    ''' <summary>
    ''' Keys are lowercase extensions with their leading dot, the "NotFound" fallback, and full
    ''' paths of files whose icons were extracted; values are frozen images.
    ''' </summary>
    Private Shared _extIcons As Dictionary(Of String, ImageSource)

    ''' <summary>
    ''' Runs once, before the first use of any shared member; each image comes from an application
    ''' pack resource, so a missing resource makes the type fail to initialise. Freeze makes every
    ''' image read-only, so it can be shared across windows and threads.
    ''' </summary>
    Shared Sub New()

        _pingIcon = New BitmapImage(New Uri("pack://application:,,,/Resources/Images/TestIcons/Ping.png"))
        _pingIcon.Freeze()

        _shareIcon = New BitmapImage(New Uri("pack://application:,,,/Resources/Images/TestIcons/Share.png"))
        _shareIcon.Freeze()

        _driveIcon = New BitmapImage(New Uri("pack://application:,,,/Resources/Images/TestIcons/Drive.png"))
        _driveIcon.Freeze()

        _sqlServerIcon = New BitmapImage(New Uri("pack://application:,,,/Resources/Images/TestIcons/SQLServer.png"))
        _sqlServerIcon.Freeze()

        _timeIcon = New BitmapImage(New Uri("pack://application:,,,/Resources/Images/TestIcons/Time.png"))
        _timeIcon.Freeze()

        _audioInIcon = New BitmapImage(New Uri("pack://application:,,,/Resources/Images/TestIcons/AudioIn.png"))
        _audioInIcon.Freeze()

        _audioOutIcon = New BitmapImage(New Uri("pack://application:,,,/Resources/Images/TestIcons/AudioOut.png"))
        _audioOutIcon.Freeze()

        ' Must be created before the extension icons below are added to it.
        _extIcons = New Dictionary(Of String, ImageSource)

        Dim batIcon As New BitmapImage(New Uri("pack://application:,,,/Resources/Images/ActionIcons/bat.png"))
        batIcon.Freeze()
        _extIcons.Add(".bat", batIcon)

        Dim cmdIcon As New BitmapImage(New Uri("pack://application:,,,/Resources/Images/ActionIcons/cmd.png"))
        cmdIcon.Freeze()
        _extIcons.Add(".cmd", cmdIcon)

        Dim comIcon As New BitmapImage(New Uri("pack://application:,,,/Resources/Images/ActionIcons/com.png"))
        comIcon.Freeze()
        _extIcons.Add(".com", comIcon)

        Dim scpIcon As New BitmapImage(New Uri("pack://application:,,,/Resources/Images/ActionIcons/scp.png"))
        scpIcon.Freeze()
        _extIcons.Add(".scp", scpIcon)

        Dim vbsIcon As New BitmapImage(New Uri("pack://application:,,,/Resources/Images/ActionIcons/vbs.png"))
        vbsIcon.Freeze()
        _extIcons.Add(".vbs", vbsIcon)

        Dim notFoundIcon As New BitmapImage(New Uri("pack://application:,,,/Resources/Images/ActionIcons/exclamation.png"))
        notFoundIcon.Freeze()
        ' The key has no leading dot, so it can never match a value returned by Path.GetExtension.
        _extIcons.Add("NotFound", notFoundIcon)
    End Sub

    ''' <summary>
    ''' Checks are ordered from cheap to costly: known script extension, then a path cached earlier,
    ''' then extraction from the file on disk, else the not-found icon. For example, "D:\x\Run.BAT"
    ''' lowers to ".bat" and returns the bat icon without touching the disk. A first call for an
    ''' existing "D:\x\app.exe" extracts and caches the icon under that exact path string, so a
    ''' differently cased path extracts again.
    ''' </summary>
    Public Shared Function GetIconForAppPath(path As String) As ImageSource
        ' extract extension from path
        Dim ext As String = IO.Path.GetExtension(path).ToLower()

        ' look for the image
        If _extIcons.ContainsKey(ext) Then
            ' A known script extension wins even when the file does not exist, so a missing .bat
            ' still shows the bat icon rather than NotFound.
            Return _extIcons(ext)

        ElseIf _extIcons.ContainsKey(path) Then
            Return _extIcons(path)

        ElseIf File.Exists(path) Then
            ' extract the EXE or DLL icon
            Dim large As IntPtr
            Dim small As IntPtr
            ' Icon index 0 is requested with a count of 1; either handle may stay IntPtr.Zero,
            ' which the lines below allow for.
            NativeMethods.ExtractIcon(path, 0, large, small, 1)

            ' Falls back to the small icon when no large one came back, so large and small can now
            ' hold the same handle.
            large = If(large <> IntPtr.Zero, large, small)

            If large <> IntPtr.Zero Then
                ' extraction succeeded
                Dim appIcon As ImageSource = System.Windows.Interop.Imaging.CreateBitmapSourceFromHIcon(large, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions)
                appIcon.Freeze()
                ' The bitmap holds its own copy, so both extracted handles are freed.
                NativeMethods.DestroyIcon(large)
                If small <> large Then NativeMethods.DestroyIcon(small)

                ' Only successful extractions are cached, so a path reaching this point was not
                ' yet a key and Add cannot find a duplicate.
                _extIcons.Add(path, appIcon)

                Return appIcon

            Else
                ' couldn't extract icon
                ' use generic .com icon
                Return _extIcons(".com")

            End If

        Else
            ' file not found
            ' use the "Not found" icon
            Return _extIcons("NotFound")

        End If
    End Function

    ''' <summary>
    ''' The shared constructor fills this field and the six fields below it; each property only
    ''' hands out the frozen image.
    ''' </summary>
    Private Shared _pingIcon As ImageSource
    Public Shared ReadOnly Property PingIcon As ImageSource
        Get
            Return _pingIcon
        End Get
    End Property

    Private Shared _sqlServerIcon As ImageSource
    Public Shared ReadOnly Property SQLServerIcon As ImageSource
        Get
            Return _sqlServerIcon
        End Get
    End Property

    Private Shared _timeIcon As ImageSource
    Public Shared ReadOnly Property TimeIcon As ImageSource
        Get
            Return _timeIcon
        End Get
    End Property

    Private Shared _shareIcon As ImageSource
    Public Shared ReadOnly Property ShareIcon As ImageSource
        Get
            Return _shareIcon
        End Get
    End Property

    Private Shared _driveIcon As ImageSource
    Public Shared ReadOnly Property DriveIcon As ImageSource
        Get
            Return _driveIcon
        End Get
    End Property

    Private Shared _audioInIcon As ImageSource
    Public Shared ReadOnly Property AudioInIcon As ImageSource
        Get
            Return _audioInIcon
        End Get
    End Property

    Private Shared _audioOutIcon As ImageSource
    Public Shared ReadOnly Property AudioOutIcon As ImageSource
        Get
            Return _audioOutIcon
        End Get
    End Property
End Class

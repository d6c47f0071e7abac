' Stand-in for the part of Hardcodet.NotifyIcon.Wpf that H.NotifyIcon.Wpf lacks: the BalloonIcon
' enum and ShowBalloonTip on the tray icon, handed on to H.NotifyIcon's own notification.
Imports System.Runtime.CompilerServices
Imports H.NotifyIcon
Imports H.NotifyIcon.Core

''' <summary>The symbol shown in a balloon tip.</summary>
Public Enum BalloonIcon
    None
    Info
    Warning
    [Error]
End Enum

Public Module TaskbarIconExtensions

    ''' <summary>Shows a balloon tip (a Windows notification) from the tray icon.</summary>
    <Extension>
    Public Sub ShowBalloonTip(trayIcon As TaskbarIcon, title As String, message As String, symbol As BalloonIcon)
        Dim icon As NotificationIcon
        Select Case symbol
            Case BalloonIcon.Info : icon = NotificationIcon.Info
            Case BalloonIcon.Warning : icon = NotificationIcon.Warning
            Case BalloonIcon.Error : icon = NotificationIcon.Error
            Case Else : icon = NotificationIcon.None
        End Select
        trayIcon.ShowNotification(title, message, icon)
    End Sub
End Module

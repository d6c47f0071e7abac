' Part of the stand-in for the maker's shared library GaldeLio.Common6 (not served by any
' registry): the application's dispatcher, and the theme setting of Windows.
Imports System.Windows

''' <summary>Runs code on the WPF application's UI thread (directly when already there or when there is no application).</summary>
Public Class DispatchService

    Public Shared Sub Invoke(action As Action)
        Dim dispatcher = Application.Current?.Dispatcher
        If dispatcher Is Nothing OrElse dispatcher.CheckAccess() Then
            action()
        Else
            dispatcher.Invoke(action)
        End If
    End Sub

    Public Shared Function InvokeAsync(action As Action) As Task
        Dim dispatcher = Application.Current?.Dispatcher
        If dispatcher Is Nothing Then
            action()
            Return Task.CompletedTask
        End If
        Return dispatcher.InvokeAsync(action).Task
    End Function
End Class

''' <summary>The theme that the controls follow: Windows' own app theme setting.</summary>
Public Class TelerikMethods
    Public Shared ReadOnly Property Current As New TelerikMethods

    ''' <summary>True when Windows is set to the dark app theme (AppsUseLightTheme = 0).</summary>
    Public ReadOnly Property IsDarkTheme As Boolean
        Get
            Try
                Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Themes\Personalize")
                    Return key IsNot Nothing AndAlso Equals(key.GetValue("AppsUseLightTheme"), 0)
                End Using
            Catch ex As Exception
                Return False
            End Try
        End Get
    End Property
End Class

' Part of the stand-in for the maker's shared library GaldeLio.Common6.UI (not served by any
' registry): small WPF helpers and dialogs, written from BootStuff 6's callers.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Namespace UI

    ''' <summary>Shows the wait cursor over the application until disposed.</summary>
    Public Class WaitCursor
        Implements IDisposable

        Private ReadOnly _previous As Cursor = Mouse.OverrideCursor

        Public Sub New()
            Mouse.OverrideCursor = Cursors.Wait
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Mouse.OverrideCursor = _previous
        End Sub
    End Class

    Public Class GoodInputBoxParams
        ''' <summary>Masks what is typed.</summary>
        Public Property IsPassword As Boolean
    End Class

    ''' <summary>A small modal dialog that asks for one line of text.</summary>
    Public Class GoodInputbox

        ''' <summary>True on OK, with what was typed in value; False on Cancel, value unchanged.</summary>
        Public Shared Function Show(owner As Window, prompt As String, ByRef value As String, [default] As String, title As String, params As GoodInputBoxParams) As Boolean
            Dim isPassword = params IsNot Nothing AndAlso params.IsPassword
            Dim textBox As New TextBox With {.Text = If([default], ""), .Margin = New Thickness(0, 6, 0, 6)}
            Dim passwordBox As New PasswordBox With {.Password = If([default], ""), .Margin = textBox.Margin}
            Dim ok As New Button With {.Content = "OK", .IsDefault = True, .MinWidth = 75, .Margin = New Thickness(0, 0, 6, 0)}
            Dim cancel As New Button With {.Content = "Cancel", .IsCancel = True, .MinWidth = 75}
            Dim buttons As New StackPanel With {.Orientation = Orientation.Horizontal, .HorizontalAlignment = HorizontalAlignment.Right}
            buttons.Children.Add(ok)
            buttons.Children.Add(cancel)
            Dim panel As New StackPanel With {.Margin = New Thickness(10)}
            panel.Children.Add(New TextBlock With {.Text = prompt, .TextWrapping = TextWrapping.Wrap})
            panel.Children.Add(If(isPassword, CType(passwordBox, UIElement), textBox))
            panel.Children.Add(buttons)
            Dim dialog As New Window With {
                .Title = title, .Content = panel, .Owner = owner, .Width = 340, .SizeToContent = SizeToContent.Height,
                .ResizeMode = ResizeMode.NoResize, .ShowInTaskbar = False,
                .WindowStartupLocation = If(owner Is Nothing, WindowStartupLocation.CenterScreen, WindowStartupLocation.CenterOwner)}
            AddHandler ok.Click, Sub() dialog.DialogResult = True
            AddHandler dialog.Loaded, Sub() If isPassword Then passwordBox.Focus() Else textBox.Focus()
            If dialog.ShowDialog() <> True Then Return False
            value = If(isPassword, passwordBox.Password, textBox.Text)
            Return True
        End Function
    End Class

    ''' <summary>The folder picker of Windows.</summary>
    Public Class BrowseForFolder

        ''' <summary>The chosen folder, or "" when cancelled.</summary>
        Public Shared Function ShowDialog(owner As Window, title As String, startFolder As String) As String
            Using dialog As New Forms.FolderBrowserDialog With {.Description = title, .SelectedPath = If(startFolder, "")}
                Dim handle = If(owner Is Nothing, IntPtr.Zero, New WindowInteropHelper(owner).Handle)
                If dialog.ShowDialog(New OwnerWindow(handle)) = Forms.DialogResult.OK Then Return dialog.SelectedPath
                Return ""
            End Using
        End Function

        Private Class OwnerWindow
            Implements Forms.IWin32Window

            Public ReadOnly Property Handle As IntPtr Implements Forms.IWin32Window.Handle

            Public Sub New(handle As IntPtr)
                Me.Handle = handle
            End Sub
        End Class
    End Class

    Public Module HelperWpf

        ''' <summary>Takes the control box (and with it the minimise, maximise and close buttons) off the window's title bar.</summary>
        Public Sub RemoveWindowControlBoxes(window As Window)
            Const GWL_STYLE As Integer = -16
            Const WS_SYSMENU As Integer = &H80000
            Dim handle = New WindowInteropHelper(window).Handle
            If handle = IntPtr.Zero Then Return
            User32.SetWindowLong(handle, GWL_STYLE, User32.GetWindowLong(handle, GWL_STYLE) And Not WS_SYSMENU)
        End Sub

        ''' <summary>The element itself when it is a T, else the nearest T above it; Nothing when there is none.</summary>
        Public Function FindParent(Of T As DependencyObject)(element As DependencyObject) As T
            Dim current = element
            While current IsNot Nothing
                Dim found = TryCast(current, T)
                If found IsNot Nothing Then Return found
                current = If(If(TypeOf current Is Visual, VisualTreeHelper.GetParent(current), Nothing), LogicalTreeHelper.GetParent(current))
            End While
            Return Nothing
        End Function
    End Module

    Friend Class User32
        <DllImport("user32.dll")> Public Shared Function GetWindowLong(hWnd As IntPtr, index As Integer) As Integer
        End Function
        <DllImport("user32.dll")> Public Shared Function SetWindowLong(hWnd As IntPtr, index As Integer, value As Integer) As Integer
        End Function
    End Class

    Public Class IconUtilities

        Public Shared Function ToImageSource(icon As System.Drawing.Icon) As ImageSource
            Dim source = Imaging.CreateBitmapSourceFromHIcon(icon.Handle, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions())
            source.Freeze()
            Return source
        End Function
    End Class
End Namespace

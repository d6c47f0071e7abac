''' <summary>
''' Shows a message in a window that places itself at the right edge of the screen, near the top or
''' the bottom depending on Alignment. Message and Alignment raise PropertyChanged only when their
''' value changes, so bound views refresh. The position is worked out once, when the window's source
''' is initialized, so Alignment must be set before the window is shown.
''' </summary>
Public Class MessageWindow : Implements ComponentModel.INotifyPropertyChanged


    Public Enum AlignmentEnum
        Top
        Bottom
    End Enum

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged

    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    Public Property Message As String
        Get
            Return _Message
        End Get
        Set(value As String)
            ' When the stored text is Nothing, the check stops early, so Equals is never called on
            ' Nothing; setting the same text again raises no event.
            If _Message Is Nothing OrElse Not _Message.Equals(value) Then
                _Message = value
                NotifyPropertyChanged("Message")
            End If
        End Set
    End Property
    Private _Message As String

    Public Property Alignment As AlignmentEnum
        Get
            Return _Alignment
        End Get
        Set(value As AlignmentEnum)
            If Not _Alignment.Equals(value) Then
                _Alignment = value
                NotifyPropertyChanged("Alignment")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Starts as Top, the enum's zero value.
    ''' </summary>
    Private _Alignment As AlignmentEnum

    Private Sub MessageWindow_SourceInitialized(sender As Object, e As EventArgs) Handles Me.SourceInitialized
        ' With a working area 1920 wide and a window 300 wide, Top gives Left = 1520, while Bottom
        ' gives Left = 1620.
        If Alignment = AlignmentEnum.Top Then
            Top = 0
            Left = My.Computer.Screen.WorkingArea.Width - Width - 100
        Else
            Top = My.Computer.Screen.WorkingArea.Bottom - Height - 5
            Left = My.Computer.Screen.WorkingArea.Width - Width
        End If
    End Sub

    ''' <summary>The Close button's command (ApplicationCommands.Close has no handler of its own).</summary>
    Private Sub CloseCommandExecuted(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Close()
    End Sub

End Class

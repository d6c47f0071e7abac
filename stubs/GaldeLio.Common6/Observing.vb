' Part of the stand-in for the maker's shared library GaldeLio.Common6 (not served by any
' registry): an observable collection, and a repeating timer.
Imports System.Collections.ObjectModel

''' <summary>An ObservableCollection, under the name that the program uses.</summary>
Public Class TrulyObservableCollection(Of T)
    Inherits ObservableCollection(Of T)

    Public Sub New()
    End Sub

    Public Sub New(items As IEnumerable(Of T))
        MyBase.New(items)
    End Sub
End Class

''' <summary>Raises Timer every TimerInterval while TimerEnabled, for the object that owns it.</summary>
Public Class ObjectWatcher

    Public Class TimerElapsedEventArgs
        Inherits EventArgs
    End Class

    Public Event Timer(sender As ObjectWatcher, e As TimerElapsedEventArgs)

    Private ReadOnly _timer As Threading.Timer

    Public Sub New(owner As Object)
        _timer = New Threading.Timer(Sub(state) RaiseEvent Timer(Me, New TimerElapsedEventArgs))
    End Sub

    Private _TimerInterval As TimeSpan = TimeSpan.FromMinutes(1)
    Private _TimerEnabled As Boolean

    Public Property TimerInterval As TimeSpan
        Get
            Return _TimerInterval
        End Get
        Set(value As TimeSpan)
            _TimerInterval = value
            Restart()
        End Set
    End Property

    Public Property TimerEnabled As Boolean
        Get
            Return _TimerEnabled
        End Get
        Set(value As Boolean)
            _TimerEnabled = value
            Restart()
        End Set
    End Property

    Private Sub Restart()
        If _timer Is Nothing Then Return
        If _TimerEnabled AndAlso _TimerInterval > TimeSpan.Zero Then
            _timer.Change(_TimerInterval, _TimerInterval)
        Else
            _timer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        End If
    End Sub
End Class

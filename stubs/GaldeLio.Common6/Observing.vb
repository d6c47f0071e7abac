' Part of the stand-in for the maker's shared library GaldeLio.Common6 (not served by any
' registry): a collection that reports its items' changes, and a repeating timer.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel

''' <summary>
''' An ObservableCollection that also raises ItemPropertyChanged when a property of one of its items
''' changes (for items that implement INotifyPropertyChanged).
''' </summary>
Public Class TrulyObservableCollection(Of T)
    Inherits ObservableCollection(Of T)

    Public Event ItemPropertyChanged As PropertyChangedEventHandler

    Public Sub New()
    End Sub

    Public Sub New(items As IEnumerable(Of T))
        MyBase.New(items)
        For Each entry In Me
            Watch(entry, True)
        Next
    End Sub

    Protected Overrides Sub OnCollectionChanged(e As NotifyCollectionChangedEventArgs)
        If e.OldItems IsNot Nothing Then
            For Each entry In e.OldItems
                Watch(entry, False)
            Next
        End If
        If e.NewItems IsNot Nothing Then
            For Each entry In e.NewItems
                Watch(entry, True)
            Next
        End If
        MyBase.OnCollectionChanged(e)
    End Sub

    Protected Overrides Sub ClearItems()
        For Each entry In Me
            Watch(entry, False)
        Next
        MyBase.ClearItems()
    End Sub

    Private Sub Watch(entry As Object, start As Boolean)
        Dim notifier = TryCast(entry, INotifyPropertyChanged)
        If notifier Is Nothing Then Return
        RemoveHandler notifier.PropertyChanged, AddressOf OnItemPropertyChanged
        If start Then AddHandler notifier.PropertyChanged, AddressOf OnItemPropertyChanged
    End Sub

    Private Sub OnItemPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        RaiseEvent ItemPropertyChanged(sender, e)
    End Sub
End Class

''' <summary>Raises Timer every TimerInterval while TimerEnabled, for the object that owns it.</summary>
Public Class ObjectWatcher

    Public Class TimerElapsedEventArgs
        Inherits EventArgs

        Public ReadOnly Property SignalTime As Date

        Public Sub New(signalTime As Date)
            Me.SignalTime = signalTime
        End Sub
    End Class

    Public Event Timer(sender As ObjectWatcher, e As TimerElapsedEventArgs)

    Private ReadOnly _timer As Threading.Timer

    Public ReadOnly Property Owner As Object

    Public Sub New(owner As Object)
        Me.Owner = owner
        _timer = New Threading.Timer(Sub(state) RaiseEvent Timer(Me, New TimerElapsedEventArgs(Date.Now)))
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

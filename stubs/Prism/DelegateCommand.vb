' Stand-in for Prism.Core's DelegateCommand, which no registry here serves: a small real ICommand
' written from BootStuff 6's callers.
Imports System.Threading
Imports System.Windows.Input

Namespace Commands

    ''' <summary>
    ''' Runs an action when executed; CanExecute asks the optional predicate. CanExecuteChanged is
    ''' raised on the thread that created the command, as WPF's command sources need.
    ''' </summary>
    Public Class DelegateCommand
        Implements ICommand

        Private ReadOnly _execute As Action
        Private ReadOnly _canExecute As Func(Of Boolean)
        Private ReadOnly _context As SynchronizationContext = SynchronizationContext.Current

        Public Sub New(execute As Action)
            Me.New(execute, Function() True)
        End Sub

        Public Sub New(execute As Action, canExecute As Func(Of Boolean))
            If execute Is Nothing Then Throw New ArgumentNullException(NameOf(execute))
            If canExecute Is Nothing Then Throw New ArgumentNullException(NameOf(canExecute))
            _execute = execute
            _canExecute = canExecute
        End Sub

        Public Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        Public Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
            Return _canExecute()
        End Function

        Public Sub Execute(parameter As Object) Implements ICommand.Execute
            _execute()
        End Sub

        Public Sub RaiseCanExecuteChanged()
            If _context Is Nothing OrElse _context Is SynchronizationContext.Current Then
                RaiseEvent CanExecuteChanged(Me, EventArgs.Empty)
            Else
                _context.Post(Sub(state) RaiseEvent CanExecuteChanged(Me, EventArgs.Empty), Nothing)
            End If
        End Sub
    End Class
End Namespace

Imports System.Windows.Input

''' <summary>
''' ICommand that forwards Execute to a delegate. Without a canExecute delegate the command is always
''' enabled; CanExecuteChanged follows WPF's CommandManager.RequerySuggested.
''' </summary>
Public Class RelayCommand
    Implements ICommand

    Private ReadOnly _objExecute As Action(Of Object)
    ''' <summary>
    ''' Nothing here makes CanExecute return True for every parameter.
    ''' </summary>
    Private ReadOnly _objCanExecute As Predicate(Of Object)

    Public Sub New(ByVal execute As Action(Of Object), Optional ByVal canExecute As Predicate(Of Object) = Nothing)
        ' The delegate is checked once here, so Execute can call it without a null check.
        If execute Is Nothing Then Throw New ArgumentNullException("execute")
        _objExecute = execute
        _objCanExecute = canExecute
    End Sub

    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(ByVal value As EventHandler)
            ' Handlers are attached to the shared RequerySuggested event, not stored in this
            ' instance, so a WPF requery makes bound controls call CanExecute again.
            AddHandler CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(ByVal value As EventHandler)
            RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As EventArgs)
        End RaiseEvent
    End Event

    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        ' OrElse short-circuits, so without a predicate the parameter is never inspected.
        Return _objCanExecute Is Nothing OrElse _objCanExecute(parameter)
    End Function

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        ' Runs the delegate without calling CanExecute first; that check is left to the caller.
        _objExecute(parameter)
    End Sub
End Class

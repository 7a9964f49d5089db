' Implements ICommand by forwarding Execute and CanExecute to delegates supplied at construction.
' A null canExecute means the command is always enabled. CanExecuteChanged subscribers are
' attached to CommandManager.RequerySuggested, so WPF re-queries enabled state on its own input
' and focus events.
Imports System
Imports System.Diagnostics
Imports System.Windows.Input


Namespace Helpers
Public Class RelayCommand
    Implements ICommand

#Region " Fields "
    Private ReadOnly _execute As Action(Of Object)

    Private ReadOnly _canExecute As Predicate(Of Object)

#End Region ' Fields

#Region " Constructors "

    Public Sub New(ByVal execute As Action(Of Object))
        ' Chains to the two-argument constructor with no predicate.
        Me.New(execute, Nothing)
    End Sub

    Public Sub New(ByVal execute As Action(Of Object), ByVal canExecute As Predicate(Of Object))
        If (execute Is Nothing) Then
            ' Execute is required, so a missing delegate fails at construction rather than when
            ' the command is first invoked.
            Throw New ArgumentNullException("execute")
        End If

        _execute = execute
        _canExecute = canExecute
    End Sub
#End Region ' Constructors

#Region " ICommand Members "

    <DebuggerStepThrough()>
    Public Function CanExecute(ByVal parameter As Object) As Boolean Implements ICommand.CanExecute
        ' Without a predicate, for example for ImportOptCommand's callers, every parameter,
        ' including Nothing, is accepted.
        Return If((_canExecute Is Nothing), True, _canExecute(parameter))
    End Function

    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(ByVal value As EventHandler)
            AddHandler CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(ByVal value As EventHandler)
            RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As EventArgs)
        End RaiseEvent
    End Event

    Public Sub Execute(ByVal parameter As Object) Implements ICommand.Execute
        _execute(parameter)
    End Sub

#End Region ' ICommand Members

End Class
End Namespace

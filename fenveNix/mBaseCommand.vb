' Abstract base for WPF commands: subclasses supply CanExecute and Execute, while
' CanExecuteChanged is routed through CommandManager so that bound controls re-query on their own.
Imports System.Windows.Input

Public MustInherit Class mBaseCommand
    Implements ICommand

    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged
        AddHandler(value As EventHandler)
            ' Handlers attach to the shared RequerySuggested event, so no handler list is kept per
            ' command.
            AddHandler CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(value As EventHandler)
            RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler
        RaiseEvent(sender As Object, e As EventArgs)
            ' Raising never calls the handlers directly; it asks CommandManager to re-query every
            ' command.
            CommandManager.InvalidateRequerySuggested()
        End RaiseEvent
    End Event

    Protected Sub New()

    End Sub


    Public MustOverride Overloads Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute
    Public MustOverride Overloads Sub Execute(parameter As Object) Implements ICommand.Execute

End Class

' Abstract base for WPF commands. Subclasses supply CanExecute and Execute. CanExecuteChanged is
' routed to CommandManager.RequerySuggested, so WPF re-queries CanExecute whenever the command
' manager suggests it, instead of each command keeping its own handler list.
Imports System.Windows.Input

Namespace Common
Public MustInherit Class mBaseCommand : Implements ICommand

    Public MustOverride Function CanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute

    Public MustOverride Sub Execute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute

    ''' <summary>
    ''' Raising this event calls no handler directly. It asks CommandManager to raise
    ''' RequerySuggested, which re-checks every command wired this way.
    ''' </summary>
    Public Custom Event CanExecuteChanged As EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged
        AddHandler(ByVal value As EventHandler)
            AddHandler CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(ByVal value As EventHandler)
            RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As System.EventArgs)
            CommandManager.InvalidateRequerySuggested()
        End RaiseEvent
    End Event

End Class
End Namespace

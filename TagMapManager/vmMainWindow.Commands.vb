' Defines the commands that the main window's view model exposes for binding, along with the
' editing modes. Each nested command keeps the vmMainWindow given to its constructor and forwards
' Execute to the matching method there, so the command does no work of its own and only decides
' whether it is available. The shared base class ties CanExecuteChanged to WPF's CommandManager,
' so availability is checked again as the user interacts. Six commands are always enabled, while
' save, connect, delete-one and save-as first check view-model state.
Imports System.Windows
Imports System.Windows.Ink
Imports System.Windows.Input
Imports SplitTimeLib
Imports SplitTimeLib.ConverterLib
Imports Microsoft.Win32
Imports System.Threading.Timer

''' <summary>
''' Editing states the window can be in; ModeNone is the first value, so it is the default for an
''' unset field of this type.
''' </summary>
Public Enum EditTagMapMode
    ModeNone
    ModeEdit
    ModeSearch
    ModeAppend
End Enum

''' <summary>
''' Base for every command below: subclasses supply only CanExecute and Execute, and availability
''' notices come from WPF's CommandManager.
''' </summary>
Public MustInherit Class mBaseCommand
    Implements System.Windows.Input.ICommand


    ''' <summary>
    ''' Handlers are attached to CommandManager.RequerySuggested instead of being stored here, so
    ''' WPF re-queries CanExecute after input and focus changes without any code raising the event.
    ''' </summary>
    Public Custom Event CanExecuteChanged As EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged
        AddHandler(value As EventHandler)
            AddHandler CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(value As EventHandler)
            RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler
        RaiseEvent(sender As System.Object, e As System.EventArgs)
            ' Raising the event asks WPF to re-query every command at once, not just this one.
            CommandManager.InvalidateRequerySuggested()
        End RaiseEvent
    End Event
    Public MustOverride Function CanExecute(parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
    Public MustOverride Sub Execute(parameter As Object) Implements System.Windows.Input.ICommand.Execute
End Class

Partial Public Class vmMainWindow
    Inherits mBase

    Public Class DoOpenCommand
        Inherits mBaseCommand

        ''' <summary>
        ''' Each command keeps the view model it was built with, and Execute uses it, so it must be
        ''' set before the command is invoked.
        ''' </summary>
        Public Property MyData() As vmMainWindow

        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function


        Public Overrides Sub Execute(parameter As Object)
            MyData.DoOpenExecute()
        End Sub
    End Class

    ''' <summary>
    ''' Search, change and append modes are switched by three separate commands that are always
    ''' enabled, each calling its own view-model method.
    ''' </summary>
    Public Class ModeSearchCommand
        Inherits mBaseCommand

        Public Property MyData() As vmMainWindow

        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function


        Public Overrides Sub Execute(parameter As Object)
            MyData.ModeSearchExecute()
        End Sub
    End Class

    Public Class ModeChangeCommand
        Inherits mBaseCommand

        Public Property MyData() As vmMainWindow

        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function


        Public Overrides Sub Execute(parameter As Object)
            MyData.ModeChangeExecute()
        End Sub
    End Class

    Public Class ModeAppendCommand
        Inherits mBaseCommand

        Public Property MyData() As vmMainWindow

        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function


        Public Overrides Sub Execute(parameter As Object)
            MyData.ModeAppendExecute()
        End Sub
    End Class

    Public Class DoSaveCommand
        Inherits mBaseCommand

        Public Property MyData() As vmMainWindow

        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub


        ''' <summary>
        ''' Save is offered only when there are unsaved changes and no load is running; for example,
        ''' HasChanged True with isLoading True gives False. And evaluates both properties every
        ''' time.
        ''' </summary>
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Dim result As Boolean = False
            If MyData.HasChanged And Not MyData.isLoading Then
                result = True
            End If
            Return result
        End Function


        Public Overrides Sub Execute(parameter As Object)
            MyData.DoSaveExecute()
        End Sub
    End Class

    Public Class DoConnectCommand
        Inherits mBaseCommand

        Public Property MyData() As vmMainWindow

        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub


        ''' <summary>
        ''' Connecting needs a chosen port name, so Nothing or an empty string disables it, and
        ''' AndAlso skips the comparison when the value is Nothing.
        ''' </summary>
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Dim result As Boolean = False
            If MyData.SelectedComport IsNot Nothing AndAlso MyData.SelectedComport <> "" Then
                result = True
            End If
            Return result
        End Function


        Public Overrides Sub Execute(parameter As Object)
            MyData.DoConnectExecute()
        End Sub
    End Class

    Public Class DoActionCommand
        Inherits mBaseCommand

        Public Property MyData() As vmMainWindow

        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(parameter As Object)
            MyData.DoActionExecute()
        End Sub
    End Class

    Public Class DoDeleteOneCommand
        Inherits mBaseCommand

        Public Property MyData() As vmMainWindow

        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub

        ''' <summary>
        ''' Deleting acts on the current selection, so the command stays disabled until a tag is
        ''' selected.
        ''' </summary>
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Dim result As Boolean = False
			If MyData.SelectedTag IsNot Nothing Then
				result = True
			End If
			Return result
        End Function

        Public Overrides Sub Execute(parameter As Object)
            MyData.DoDeleteOneExecute()
        End Sub
    End Class

    Public Class DoClearCommand
        Inherits mBaseCommand

        Public Property MyData() As vmMainWindow

        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub

        ''' <summary>
        ''' Clearing is always available, even when the map is already empty.
        ''' </summary>
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(parameter As Object)
            MyData.DoClearExecute()
        End Sub
    End Class

    Public Class DoSaveAsCommand
        Inherits mBaseCommand

        Public Property MyData() As vmMainWindow

        Public Sub New(sVM As vmMainWindow)
            MyData = sVM
        End Sub

        ''' <summary>
        ''' Save As is offered once the map holds any entries: a count of 0 disables it, and 1 or
        ''' more enables it.
        ''' </summary>
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Dim result As Boolean = False
            If MyData.TheTagMap.Count > 0 Then
                result = True
            End If
            Return result
        End Function

        Public Overrides Sub Execute(parameter As Object)
            MyData.DoSaveAsExecute()
        End Sub
    End Class

End Class

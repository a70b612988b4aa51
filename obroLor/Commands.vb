' Defines the WPF ICommand objects that let bound controls call into the reader view models.
' mBaseCommand passes CanExecuteChanged subscriptions to CommandManager.RequerySuggested, so WPF
' re-asks each command's CanExecute by itself after input events, with no explicit notification
' from the command. Each nested command keeps, in MyData, the view model passed to its constructor
' and forwards Execute to one member of that model. CanExecute is either always True or depends on
' that model's ConnectionState, its bgwControl.IsBusy flag or its isServerUp value.
Imports System.Windows.Input


''' <summary>
''' Base for every command here; subclasses supply only CanExecute and Execute, and all of them
''' share the same requery behaviour.
''' </summary>
Public MustInherit Class mBaseCommand
    Implements ICommand

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Handlers are stored by CommandManager, not by this class; RequerySuggested keeps only weak
    ''' references, so a subscriber must hold its own delegate reference or it stops being called.
    ''' </summary>
    Public Custom Event CanExecuteChanged As EventHandler Implements ICommand.CanExecuteChanged

        AddHandler(ByVal value As EventHandler)
            AddHandler CommandManager.RequerySuggested, value
        End AddHandler

        RemoveHandler(ByVal value As EventHandler)
            RemoveHandler CommandManager.RequerySuggested, value
        End RemoveHandler

        RaiseEvent(ByVal sender As Object, ByVal e As EventArgs)
            ' Raising does not call any handler directly; it asks CommandManager to raise
            ' RequerySuggested later, which makes every command in the application re-run
            ' CanExecute, not only this one.
            System.Windows.Input.CommandManager.InvalidateRequerySuggested()
        End RaiseEvent

    End Event

    ''' <summary>
    ''' WPF calls this on each requery, and its result decides whether the bound controls are
    ''' enabled.
    ''' </summary>
    Public MustOverride Function CanExecute(parameter As Object) As Boolean Implements ICommand.CanExecute

    Public MustOverride Sub Execute(parameter As Object) Implements ICommand.Execute

End Class


Partial Public Class mNewiPicoBase
    Inherits mBase

    ''' <summary>
    ''' Opens the reader connection of the owning view model.
    ''' </summary>
    Public Class DoConnectCommand
        Inherits mBaseCommand

        Public Property MyData As mNewiPicoBase

        Sub New(sVM As mNewiPicoBase)
            Me.MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' True only in Disconnected or ConnectionError, so a failed attempt can be retried; in
            ' Connecting the Case Else returns False, so a second Connect cannot start while the
            ' first is still running.
            Select Case MyData.ConnectionState
                Case ReaderConnectionStates.Disconnected
                    Return True
                Case ReaderConnectionStates.ConnectionError
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Public Overrides Sub Execute(parameter As Object)
            ' The state is not checked again here; the gate holds only for callers that ask
            ' CanExecute first, as bound controls do.
            MyData.Connect()
        End Sub

    End Class

    Public Class DoDisconnectCommand
        Inherits mBaseCommand

        Public Property MyData As mNewiPicoBase

        Sub New(sVM As mNewiPicoBase)
            Me.MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' True only in Connected and Connecting. For ConnectionError the answer is the reverse
            ' of DoConnectCommand's: connect is enabled and disconnect is disabled.
            Select Case MyData.ConnectionState
                Case ReaderConnectionStates.Connected
                    Return True
                Case ReaderConnectionStates.Connecting
                    Return True
                Case Else
                    Return False
            End Select
        End Function

        Public Overrides Sub Execute(parameter As Object)
            MyData.Disconnect()
        End Sub

    End Class

    Public Class DoShowLogCommand
        Inherits mBaseCommand

        Public Property MyData As mNewiPicoBase

        Sub New(sVM As mNewiPicoBase)
            Me.MyData = sVM
        End Sub

        ''' <summary>
        ''' Always enabled, whatever the connection state.
        ''' </summary>
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(parameter As Object)
            MyData.PopLog()
        End Sub

    End Class


    Public Class DoDeleteCommand
        Inherits mBaseCommand

        Public Property MyData As mNewiPicoBase

        Sub New(sVM As mNewiPicoBase)
            Me.MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(parameter As Object)
            MyData.DeleteMe()
        End Sub

    End Class

    Public Class DoResetTagCountCommand
        Inherits mBaseCommand

        Public Property MyData As mNewiPicoBase

        Sub New(sVM As mNewiPicoBase)
            Me.MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(parameter As Object)
            ' Zeroes only the view model's TagCount; other counters are left as they are.
            MyData.TagCount = 0
        End Sub

    End Class

    Public Class DoEditCommand
        Inherits mBaseCommand

        Public Property MyData As mNewiPicoBase

        Sub New(sVM As mNewiPicoBase)
            Me.MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(parameter As Object)
            MyData.DoEditMe()
        End Sub

    End Class

    Public Class DoClearLogCommand
        Inherits mBaseCommand

        Public Property MyData As mNewiPicoBase

        Sub New(sVM As mNewiPicoBase)
            Me.MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(parameter As Object)
            MyData.Clearlog()
        End Sub

    End Class


    ''' <summary>
    ''' Has the same effect as DoResetTagCountCommand: it zeroes only TagCount.
    ''' </summary>
    Public Class DoResetTagCounterCommand
        Inherits mBaseCommand

        Public Property MyData As mNewiPicoBase

        Sub New(sVM As mNewiPicoBase)
            Me.MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(parameter As Object)
            MyData.TagCount = 0
        End Sub

    End Class

End Class

Partial Public Class mNewiPicoElite
    Inherits mNewiPicoBase

    ''' <summary>
    ''' Reader operations for the Elite model, each disabled while that model's bgwControl is busy.
    ''' </summary>
    Public Class DoDownloadFSLSCommand
        Inherits mBaseCommand

        Public Property MyData As mNewiPicoElite

        Sub New(sVM As mNewiPicoElite)
            Me.MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Blocks a second operation while one is running. The button enables again only at the
            ' next WPF requery, not at the moment the work finishes.
            Return Not MyData.bgwControl.IsBusy
        End Function

        Public Overrides Sub Execute(parameter As Object)
            MyData.DownloadFSLS()
        End Sub

    End Class

    Public Class DoDownloadTTYCommand
        Inherits mBaseCommand

        Public Property MyData As mNewiPicoElite

        Sub New(sVM As mNewiPicoElite)
            Me.MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return Not MyData.bgwControl.IsBusy
        End Function

        Public Overrides Sub Execute(parameter As Object)
            MyData.DownLoadTTY()
        End Sub

    End Class


    Public Class DoClearReaderCommand
        Inherits mBaseCommand

        Public Property MyData As mNewiPicoElite

        Sub New(sVM As mNewiPicoElite)
            Me.MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return Not MyData.bgwControl.IsBusy
        End Function

        Public Overrides Sub Execute(parameter As Object)
            MyData.ClearReader()
        End Sub

    End Class

    Public Class DoSyncTimeCommand
        Inherits mBaseCommand

        Public Property MyData As mNewiPicoElite

        Sub New(sVM As mNewiPicoElite)
            Me.MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return Not MyData.bgwControl.IsBusy
        End Function

        Public Overrides Sub Execute(parameter As Object)
            MyData.SyncTime()
        End Sub

    End Class

End Class

Partial Public Class mNewiPicoOctal
    Inherits mNewiPicoBase

    ''' <summary>
    ''' Same four commands as the Elite set, bound to an mNewiPicoOctal instance and its own
    ''' bgwControl.
    ''' </summary>
    Public Class DoDownloadFSLSCommand
        Inherits mBaseCommand

        Public Property MyData As mNewiPicoOctal

        Sub New(sVM As mNewiPicoOctal)
            Me.MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return Not MyData.bgwControl.IsBusy
        End Function

        Public Overrides Sub Execute(parameter As Object)
            MyData.DownloadFSLS()
        End Sub

    End Class


    Public Class DoDownloadTTYCommand
        Inherits mBaseCommand

        Public Property MyData As mNewiPicoOctal

        Sub New(sVM As mNewiPicoOctal)
            Me.MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return Not MyData.bgwControl.IsBusy
        End Function

        Public Overrides Sub Execute(parameter As Object)
            MyData.DownLoadTTY()
        End Sub

    End Class

    Public Class DoClearReaderCommand
        Inherits mBaseCommand

        Public Property MyData As mNewiPicoOctal

        Sub New(sVM As mNewiPicoOctal)
            Me.MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return Not MyData.bgwControl.IsBusy
        End Function

        Public Overrides Sub Execute(parameter As Object)
            MyData.ClearReader()
        End Sub

    End Class

    Public Class DoSyncTimeCommand
        Inherits mBaseCommand

        Public Property MyData As mNewiPicoOctal

        Sub New(sVM As mNewiPicoOctal)
            Me.MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return Not MyData.bgwControl.IsBusy
        End Function

        Public Overrides Sub Execute(parameter As Object)
            MyData.SyncTime()
        End Sub

    End Class

End Class


Partial Public Class mNewiPicoRemoteCloud
    Inherits mNewiPicoBase

    Public Class DoSendMessageCommand
        Inherits mBaseCommand

        Public Property MyData As mNewiPicoRemoteCloud

        Sub New(sVM As mNewiPicoRemoteCloud)
            Me.MyData = sVM
        End Sub

        ''' <summary>
        ''' Enabled only while the owning model reports its server is up.
        ''' </summary>
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return MyData.isServerUp
        End Function

        Public Overrides Sub Execute(parameter As Object)
        End Sub

    End Class


    ''' <summary>
    ''' Clears every counter the remote model keeps, per tag, in total and per checkpoint.
    ''' </summary>
    Public Class DoResetNewTagCountCommand
        Inherits mBaseCommand

        Public Property MyData As mNewiPicoRemoteCloud

        Sub New(sVM As mNewiPicoRemoteCloud)
            Me.MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Like the other remote commands, unavailable while isServerUp is False.
            Return MyData.isServerUp
        End Function

        Public Overrides Sub Execute(parameter As Object)
            ' TagCounters is locked while its entries are zeroed, so that other code locking the
            ' same collection cannot change or enumerate it halfway through.
            SyncLock MyData.TagCounters
                For Each oe In MyData.TagCounters
                    oe.KeyValue = 0
                Next
            End SyncLock
            MyData.TagCount = 0
            MyData.TotalTags = 0
            ' Checkpoint counts sit under each station and are cleared one at a time, for example
            ' two stations with three checkpoints each gives six assignments.
            For Each sO In MyData.Stations
                For Each cpO In sO.Checkpoints
                    cpO.TagCount = 0
                Next
            Next

            ' Raised last, after every count is zero, so anything that reads ToolTip when notified
            ' sees the reset values.
            MyData.OnPropertyChanged("ToolTip")
        End Sub

    End Class

    Public Class DoShowStationsCommand
        Inherits mBaseCommand

        Public Property MyData As mNewiPicoRemoteCloud

        Sub New(sVM As mNewiPicoRemoteCloud)
            Me.MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return MyData.isServerUp
        End Function

        Public Overrides Sub Execute(parameter As Object)
            ' Each Execute opens a new, separate window; a window that is already open is not
            ' reused.
            Dim frm As New frmRemoteStations
            frm.DataContext = MyData
            ' Owning the window to the parent form keeps it above that form and closes it together
            ' with the form.
            frm.Owner = MyData.MyParent.MyForm
            ' Show returns at once (non-modal), so the command finishes while the window stays
            ' open.
            frm.Show()
        End Sub

    End Class

End Class

Option Explicit On
Option Infer On

Imports System.Windows
Imports DalleNix.commands_data
Imports DalleNix.Connector
Imports DalleNix.Events

Partial Public Class vmiPico
    Inherits DalleNix.Connector.vmConnectoriPico

#Region "override commands"

    ''' <summary>
    ''' Like every command in this region, it is always enabled; the reader's connection state is
    ''' not checked here.
    ''' </summary>
    Public Class DoDownloadTTYCommand
        Inherits mBaseCommand
        ''' <summary>
        ''' Reference to the view model, set once in the constructor; every command in this region
        ''' follows the same pattern and calls into it without a null check.
        ''' </summary>
        Public Property MyData() As vmiPico
        Public Sub New(sVM As vmiPico)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            ' Delegates to the view model's DowloadTTY with no arguments; the command parameter is
            ' ignored.
            MyData.DowloadTTY()
        End Sub
    End Class

    Public Class DoResetCountCommand
        Inherits mBaseCommand
        Public Property MyData() As vmiPico
        Public Sub New(sVM As vmiPico)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            ' Resets the tag count on the view model; nothing in the command checks whether a
            ' reader is connected first.
            MyData.ResetTagCount()
        End Sub
    End Class

    Public Class DoTimeSyncCommand
        Inherits mBaseCommand
        Public Property MyData() As vmiPico
        Public Sub New(sVM As vmiPico)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            ' Time synchronization is delegated to SyncTime, again with no connection check before
            ' the call.
            MyData.SyncTime()
        End Sub
    End Class

    Public Class DoClearReaderCommand
        Inherits mBaseCommand
        Public Property MyData() As vmiPico
        Public Sub New(sVM As vmiPico)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            ' No confirmation is asked here before the reader is cleared.
            MyData.ClearReader()
        End Sub
    End Class

    ''' <summary>
    ''' Connect and Disconnect are separate commands, both always enabled, so either can be invoked
    ''' whatever the current connection state; how a repeated connect or disconnect behaves is
    ''' decided by the view model.
    ''' </summary>
    Public Class DoConnectCommand
        Inherits mBaseCommand
        Public Property MyData() As vmiPico
        Public Sub New(sVM As vmiPico)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.Connect()
        End Sub
    End Class

    Public Class DoDisconnectCommand
        Inherits mBaseCommand
        Public Property MyData() As vmiPico
        Public Sub New(sVM As vmiPico)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.Disconnect()
        End Sub
    End Class

    ''' <summary>
    ''' Collapse and expand form a pair: each writes CollapseButtonState and EliteReaderVisibility
    ''' together, so the two properties reflect whichever of the two commands ran last.
    ''' </summary>
    Public Class DoCollapseCommand
        Inherits mBaseCommand
        Public Property MyData() As vmiPico
        Public Sub New(sVM As vmiPico)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            ' Collapsing hides the Elite panel for every reader type.
            MyData.CollapseButtonState = CollpaseState.Collapsed
            ' Visibility.Collapsed removes the panel from layout rather than just hiding it, so it
            ' takes no space while collapsed.
            MyData.EliteReaderVisibility = Visibility.Collapsed
        End Sub
    End Class

    Public Class DoExpandCommand
        Inherits mBaseCommand
        Public Property MyData() As vmiPico
        Public Sub New(sVM As vmiPico)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            ' Expanding shows the Elite panel only for an Elite reader; for any other reader it
            ' stays collapsed.
            MyData.CollapseButtonState = CollpaseState.Visibile
            ' For example, with a non-Elite reader Expand sets CollapseButtonState to Visibile
            ' while EliteReaderVisibility stays Collapsed, so the button state alone does not tell
            ' whether the panel is shown.
            If MyData.isEliteReader Then
                MyData.EliteReaderVisibility = Visibility.Visible
            Else
                MyData.EliteReaderVisibility = Visibility.Collapsed
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Removes this reader entry through RemoveMeExecute on the view model; the command parameter
    ''' is not passed along.
    ''' </summary>
    Public Class DoDeleteCommand
        Inherits mBaseCommand
        Public Property MyData() As vmiPico
        Public Sub New(sVM As vmiPico)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            ' Removal runs directly, with no confirmation in this command.
            MyData.RemoveMeExecute()
        End Sub
    End Class

#End Region

End Class

' Provides the export view model's two commands. Each command is given the vmExport instance and
' keeps it in MyData. One hides the export panel on the parent view model; the other starts an
' export and stays disabled while ExportIsRunning is set.
Imports System.Windows
Imports Valvorix.DispBoard.Manager
Imports DalleNix
Imports DalleNix.commands_data
Imports DalleNix.Exports

Partial Public Class vmExport
    Inherits mBase


#Region "commands"

    Public Class DoRollupCommand
        Inherits mBaseCommand
        Public Property MyData() As vmExport
        Public Sub New(sVM As vmExport)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(parameter As Object)
            ' Only hides the panel by collapsing it on the parent. An export that is running is
            ' not cancelled.
            MyData.MyParent.ExportVisibility = Visibility.Collapsed
        End Sub
    End Class

    Public Class DoExportCommand
        Inherits mBaseCommand
        Public Property MyData() As vmExport
        Public Sub New(sVM As vmExport)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Disabled while ExportIsRunning is set, so a second export cannot be started from the
            ' UI until that flag is cleared.
            Return Not MyData.ExportIsRunning
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.DoExportExecute()
        End Sub
    End Class

#End Region

End Class

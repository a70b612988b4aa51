' Provides the new-event view model's commands for choosing a tag map and creating the event. Each
' is given the vmNewEvent instance and forwards to it. Both are enabled only when the event name
' is non-empty and has no NameError. Creating the event also depends on the state of the tag map.
Imports Valvorix.DispBoard.Manager
Imports DalleNix
Imports DalleNix.commands_data
Imports DalleNix.Download

Partial Public Class vmNewEvent
    Inherits mBase

#Region "commands"

    Public Class DoSelectTagMapCommand
        Inherits mBaseCommand
        Public Property MyData() As vmNewEvent
        Public Sub New(sVM As vmNewEvent)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If Not MyData.NameError And MyData.EventName <> "" Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.DoSelectTagMapExecute()
        End Sub
    End Class

    Public Class DoCreateEventCommand
        Inherits mBaseCommand
        Public Property MyData() As vmNewEvent
        Public Sub New(sVM As vmNewEvent)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' The tag map must either be valid or be left empty. For example, with EventName
            ' "Race" and TagMap "", the command is enabled whatever TagMapOk holds.
            If Not MyData.NameError And MyData.EventName <> "" And (MyData.TagMapOk Or MyData.TagMap = "") Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.DoCreateEventCommandExecute()
        End Sub
    End Class

#End Region


End Class

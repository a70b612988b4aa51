' Two commands for mPanelRemoteNew, each forwarding Execute to the panel it was constructed with.
' Selecting an existing event is enabled only while SelectedExistingEvent is set. Adding events is
' enabled only while NewEventName is not empty.
Partial Public Class mPanelRemoteNew
    Inherits mBase
    Public Class DoSelectExistingCommand
        Inherits mBaseCommand

        Public Property MyData As mPanelRemoteNew
        Public Sub New(ByVal sVM As mPanelRemoteNew)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Dim res As Boolean = True
            If MyData.SelectedExistingEvent Is Nothing Then
                res = False
            End If
            Return res
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.SelectExistingEvent()
        End Sub
    End Class
    Public Class DoAddEventCommand
        Inherits mBaseCommand

        Public Property MyData As mPanelRemoteNew
        Public Sub New(ByVal sVM As mPanelRemoteNew)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Dim res As Boolean = True
            ' In VB, comparing a Nothing string with "" gives True, so Nothing also disables the
            ' command. A name made only of spaces still passes.
            If MyData.NewEventName = "" Then
                res = False
            End If
            Return res
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.AddNewEvents()
        End Sub
    End Class
End Class

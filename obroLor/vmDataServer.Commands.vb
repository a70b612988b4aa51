' Two always-enabled commands, each holding the vmDataServer passed to its constructor.
' DoSendMessageCommand calls SendMessage and DOSendClearCommand calls PingClearData. Neither
' CanExecute checks any state, so both commands can run whenever they are bound.
Partial Public Class vmDataServer
    Inherits mBase

    Public Class DoSendMessageCommand
        Inherits mBaseCommand
        Public Property MyData As vmDataServer
        Public Sub New(ByVal sVM As vmDataServer)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean

            Return True

        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.SendMessage()
        End Sub
    End Class
    Public Class DOSendClearCommand
        Inherits mBaseCommand
        Public Property MyData As vmDataServer
        Public Sub New(ByVal sVM As vmDataServer)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean

            Return True

        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.PingClearData()
        End Sub
    End Class
End Class

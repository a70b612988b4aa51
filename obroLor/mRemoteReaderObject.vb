' A single always-enabled command whose Execute calls RemoveMe on the reader object given to its
' constructor.
Partial Public Class mRemoteReaderObject
    Inherits mBase
    Public Class DoRemoveMeCommand
        Inherits mBaseCommand

        Public Property MyData As mRemoteReaderObject
        Public Sub New(ByVal sVM As mRemoteReaderObject)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(parameter As Object)
            MyData.RemoveMe()
        End Sub
    End Class
End Class

' Nested command that is always enabled and, when run, calls SelectMe on the mCloudRunObject given
' to its constructor.
Partial Public Class mCloudRunObject
    Inherits mBase

    Public Class DoSelectCommand : Inherits mBaseCommand
        Public Property MyData As mCloudRunObject

        Public Sub New(ByVal sVM As mCloudRunObject)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(ByVal parameter As Object)
            MyData.SelectMe()
        End Sub
    End Class
End Class

' Commands owned by one checkpoint object. DoRemoveMeCommand is always enabled and calls RemoveMe.
' DoAddReaderCommand is enabled only while SelectedReader is set and then calls AddReader. Both
' re-read the object's state on each CanExecute call.
Partial Public Class mRemoteCheckpointObject
    Inherits mBase
    Public Class DoRemoveMeCommand
        Inherits mBaseCommand

        Public Property MyData As mRemoteCheckpointObject
        Public Sub New(ByVal sVM As mRemoteCheckpointObject)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(parameter As Object)
            MyData.RemoveMe()
        End Sub
    End Class
    Public Class DoAddReaderCommand
        Inherits mBaseCommand

        Public Property MyData As mRemoteCheckpointObject
        Public Sub New(ByVal sVM As mRemoteCheckpointObject)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If MyData.SelectedReader Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Function

        Public Overrides Sub Execute(parameter As Object)
            MyData.AddReader()
        End Sub
    End Class
End Class

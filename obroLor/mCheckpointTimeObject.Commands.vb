' Two commands that switch a checkpoint time's forced state through SaveForcedState. Their
' CanExecute checks are exact opposites on State = LapTooFast, so only one of them is enabled at
' any moment. The clear command is enabled when the time is marked LapTooFast, and the set command
' in every other state.
Imports SplittimeWisG4.LinkEnums


Partial Public Class mCheckpointTimeObject
    Inherits mBase
    Public Class DoClearForcedStateFastCommand : Inherits mBaseCommand

        Public Property MyData As mCheckpointTimeObject
        Public Sub New(ByVal sVM As mCheckpointTimeObject)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            If MyData.State = ResultState.LapTooFast Then
                Return True
            End If

            Return False
        End Function
        Public Overrides Sub Execute(ByVal parameter As Object)
            ' False clears the forced state; the Set command below passes True.
            MyData.SaveForcedState(False)
        End Sub
    End Class
    Public Class DoSetForcedStateFastCommand : Inherits mBaseCommand

        Public Property MyData As mCheckpointTimeObject
        Public Sub New(ByVal sVM As mCheckpointTimeObject)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            If MyData.State = ResultState.LapTooFast Then
                Return False
            End If

            Return True
        End Function
        Public Overrides Sub Execute(ByVal parameter As Object)
            MyData.SaveForcedState(True)
        End Sub
    End Class
End Class

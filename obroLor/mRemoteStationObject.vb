Partial Public Class mRemoteStationObject
    Inherits mBase
    ''' <summary>
    ''' Always enabled; the station removes itself through RemoveMe.
    ''' </summary>
    Public Class DoRemoveMeCommand
        Inherits mBaseCommand

        ''' <summary>
        ''' Station this command acts on, set by the constructor and read on each CanExecute and
        ''' Execute call.
        ''' </summary>
        Public Property MyData As mRemoteStationObject
        Public Sub New(ByVal sVM As mRemoteStationObject)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return True
        End Function

        Public Overrides Sub Execute(parameter As Object)
            MyData.RemoveMe()
        End Sub
    End Class
    ''' <summary>
    ''' Command that runs AddCheck on the same station, so its availability follows that station's
    ''' checkpoint selection.
    ''' </summary>
    Public Class DoAddCheckCommand
        Inherits mBaseCommand

        Public Property MyData As mRemoteStationObject
        Public Sub New(ByVal sVM As mRemoteStationObject)
            MyData = sVM
        End Sub

        ''' <summary>
        ''' AddCheck needs a checkpoint picked in SelectedCheckpointsListItem first.
        ''' </summary>
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Only a null selection disables the command, and any picked item enables it.
            If MyData.SelectedCheckpointsListItem Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Function

        Public Overrides Sub Execute(parameter As Object)
            ' Execute does not re-check the selection, so a direct call with nothing selected
            ' still reaches AddCheck.
            MyData.AddCheck()
        End Sub
    End Class
End Class

' Defines the command that starts the app through the view model, and keeps it disabled while the
' view model reports that it is updating.
Partial Public Class vmMain
    Inherits mBase

    Public Class DoLaunchCommand
        Inherits mBaseCommand

        Public Property MyData As vmMain

        Public Sub New(sVM As vmMain)
            MyData = sVM
        End Sub

        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Needs a non-null view model, and is checked again on each CommandManager re-query.
            If MyData.isUpdating Then
                Return False
            Else
                Return True
            End If
        End Function

        Public Overrides Sub Execute(parameter As Object)
            MyData.StartApp()
        End Sub

    End Class

End Class

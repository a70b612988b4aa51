' Provides the command that starts post-processing on vmPostProcessing. It is enabled only while
' no post-processing is running and the shared data object is not loading.
Imports Valvorix.DispBoard.Manager
Imports DalleNix
Imports DalleNix.commands_data

Partial Public Class vmPostProcessing
    Inherits mBase
#Region "commands"

    Public Class DoStartProcCommand
        Inherits mBaseCommand
        Public Property MyData() As vmPostProcessing
        Public Sub New(sVM As vmPostProcessing)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' Both flags must be clear, so post-processing cannot start twice or overlap with a
            ' load.
            If Not MyData.PostProcIsRunning And Not MyData.MyData.FLAG_ISLOADING Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.DoPostProcess()
        End Sub
    End Class

#End Region

End Class

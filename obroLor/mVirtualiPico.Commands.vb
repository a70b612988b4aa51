Partial Class mVirtualiPico

    ''' <summary>
    ''' Starts the virtual reader: it offers the event's checkpoints and is enabled.
    ''' </summary>
    Public Class DoStartCommand : Inherits mBaseCommand
        Public Property MyData As mVirtualiPico
        Public Sub New(ByVal sVM As mVirtualiPico)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return Not MyData.IsEnabled
        End Function
        Public Overrides Sub Execute(ByVal parameter As Object)
            MyData.ReLoadCheckPoints(MyData.MyData.Distances.AllCheckpoints.ToList)
            MyData.IsEnabled = True
        End Sub
    End Class

End Class

Partial Class mEventsOnDisk

    ''' <summary>
    ''' Makes this folder the event and loads it; vmLoadEvent.LoadData also closes the list.
    ''' </summary>
    Public Class DoLoadCommand : Inherits mBaseCommand
        Public Property MyData As mEventsOnDisk
        Public Sub New(ByVal sVM As mEventsOnDisk)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(ByVal parameter As Object) As Boolean
            Return True
        End Function
        Public Overrides Sub Execute(ByVal parameter As Object)
            MyData.MyData.MyData.Distances.SaveStatData()
            MyData.MyData.MyData.Settings.EventFolder = MyData.EventFolder
            MyData.MyData.LoadData()
        End Sub
    End Class

End Class

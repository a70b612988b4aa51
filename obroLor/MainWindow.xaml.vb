Class MainWindow

    ''' <summary>
    ''' The main view model reads the settings, loads the event and starts the readers, clocks and
    ''' services; it uses this window's Dispatcher, resources and the window as Owner.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Me.DataContext = New vmMainWindow(Me)
    End Sub

    ''' <summary>
    ''' The chart statistics since the last reload are saved when the program closes.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        CType(Me.DataContext, vmMainWindow).Distances.SaveStatData()
    End Sub

End Class

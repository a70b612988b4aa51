Class MainWindow

    ''' <summary>
    ''' The main view model reads the settings, loads the event and starts the readers, clocks and
    ''' services; it uses this window's Dispatcher, resources and the window as Owner.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Me.DataContext = New vmMainWindow(Me)
    End Sub

End Class

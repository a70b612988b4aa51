''' <summary>
''' Remote management window. The layout lives in the XAML; the DataContext is the vmRemoteManagement
''' that vmMainWindow.DoOpenRemoteMan creates.
''' </summary>
Public Class vwRemoteManagement

End Class

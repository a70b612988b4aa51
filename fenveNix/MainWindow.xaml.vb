' Window_Loaded creates the view model, passing it this window, and sets it as the DataContext.
Imports System.Windows

Public Class MainWindow

    Private Property MyData As vmMain

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        MyData = New vmMain(Me)
        Me.DataContext = MyData
    End Sub

End Class

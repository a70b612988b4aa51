' Builds the main window's view model once the window has loaded, and scrolls the grid to any item
' the view model asks to show.
Imports System.Windows

Public Class MainWindow

    Dim MyData As vmMainWindow


    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        MyData = New vmMainWindow(Me)
        AddHandler MyData.ScrollIntoView, AddressOf evtScrollIntoView
        DataContext = MyData
    End Sub

    Public Sub evtScrollIntoView(ItemToShow As mEditTagMapObject)
        ' If the grid cannot scroll, the exception is caught and ignored, and the view stays where
        ' it was.
        Try
            dgMain.ScrollIntoView(ItemToShow)
        Catch ex As Exception

        End Try

    End Sub

End Class

' Code-behind for a draggable window whose view model is built only when a caller runs InitData
' with the main view model and a selected reader. Until then, MyData and the data context stay
' unset.
Imports System.Windows
Public Class frmNewiPicoForm

    Public MyData As vmNewiPicoForm

    Public Sub InitData(ByVal DF As vmMainWindow, ByVal SelectedReader As mNewiPicoBase)

        MyData = New vmNewiPicoForm(DF, SelectedReader, Me)
        Me.DataContext = MyData

    End Sub

    Private Sub frmNewiPicoForm_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles MyBase.MouseDown
        If e.LeftButton = Input.MouseButtonState.Pressed Then MyBase.DragMove()
    End Sub
    Public Sub CloseMe()
        Me.Close()
    End Sub
    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        CloseMe()
    End Sub

End Class

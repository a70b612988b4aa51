' Code-behind for a draggable window that builds its own view model on Loaded, handing the window
' itself to it, and binds that model as data context. The close button and CloseMe both just close
' the window.
Imports System.Windows
Imports System.Windows.Forms
Imports DalleNix
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Controls

Public Class frmNewEvent

    Public MyData As vmNewEvent
    Public Property BaseFolder As String


    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded


        ' Because this runs on Loaded rather than in the constructor, MyData stays Nothing until
        ' the window has loaded.
        MyData = New vmNewEvent(Me)

        ' Configure data context
        Me.DataContext = MyData

    End Sub

    Private Sub frmNewEvent_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles MyBase.MouseDown
        If e.LeftButton = MouseButtonState.Pressed Then Me.DragMove()
    End Sub
    Public Sub CloseMe()
        Me.Close()
    End Sub
    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        CloseMe()
    End Sub

End Class

' Code-behind for a draggable window that notifies its owner through the UnloadMe event when it
' starts closing.
Imports System.Windows.Threading
Imports System.Windows.Input
Public Class frmiPicoUndocked

    Public Event UnloadMe()


    ''' <summary>
    ''' Raised from Closing, so subscribers hear about it before the window is actually gone.
    ''' </summary>
    Private Sub frmiPicoUndocked_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        RaiseEvent UnloadMe()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded

    End Sub

    ''' <summary>
    ''' Dragging starts on MouseMove while the left button is held, whereas the other windows start
    ''' it on MouseDown.
    ''' </summary>
    Private Sub frmiPicoUndocked_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        If e.LeftButton = MouseButtonState.Pressed Then Me.DragMove()

    End Sub

End Class

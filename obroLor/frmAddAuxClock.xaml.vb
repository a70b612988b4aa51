' Window code-behind for adding an auxiliary clock. DoInit creates the vmAddAuxClock view model
' and binds it as the data context, so call it before the window is shown. Dragging with the left
' button moves the window. Each of the four text boxes selects its whole content on focus, so
' typing replaces the old value.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Class frmAddAuxClock

    'Data that needs to be exposed to other classes
    Public MyParent As vmMainWindow
    Public MyData As vmAddAuxClock

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub

    ''' <summary>
    ''' Keeps the parent view model and builds a vmAddAuxClock from this window and the lap-counter
    ''' flag. Until this runs, MyData and DataContext stay Nothing and the bindings show nothing.
    ''' </summary>
    Public Sub DoInit(DF As vmMainWindow, ShowLapCounter As Boolean)
        MyParent = DF
        MyData = New vmAddAuxClock(Me, ShowLapCounter)
        Me.DataContext = MyData
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' DragMove is only called while the left button is pressed, because it needs a held button to
    ''' work.
    ''' </summary>
    Private Sub frmAddAuxClock_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        If e.LeftButton = MouseButtonState.Pressed Then
            Me.DragMove()
        End If
    End Sub

    Private Sub txtDisName_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtDisName.GotFocus
        txtDisName.SelectAll()
    End Sub

    Private Sub txtIP_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtIP.GotFocus
        txtIP.SelectAll()
    End Sub

    Private Sub txtPort_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtPort.GotFocus
        txtPort.SelectAll()
    End Sub

    Private Sub txtNoLines_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtNoLines.GotFocus
        txtNoLines.SelectAll()
    End Sub
End Class

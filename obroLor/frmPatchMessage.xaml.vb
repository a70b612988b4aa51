' Code-behind for a draggable message window bound straight to the main window's view model.
' SetData must run first, so that MyParent and the data context both point at that same shared
' object.
Imports System.Windows
Imports System.Windows.Forms
Imports DalleNix
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Controls

Public Class frmPatchMessage

    Public Property MyParent As vmMainWindow

    Public Sub SetData(ByVal DF As vmMainWindow)

        ' Store values  
        Me.MyParent = DF

        ' Configure data context
        Me.DataContext = DF

    End Sub

    ''' <summary>
    ''' A left-button press anywhere on this window starts a drag move.
    ''' </summary>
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

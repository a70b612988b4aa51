Imports System.Windows

Partial Public Class frmPostProcess

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Handles Me.MouseDown, so any press that reaches the window starts a drag that moves the
    ''' whole window.
    ''' </summary>
    Private Sub frmNewEvent_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseDown
        ' Guard needed because DragMove throws without the left button down.
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            Me.DragMove()
        End If
    End Sub

    ''' <summary>
    ''' The Close button and outside callers share this single close path.
    ''' </summary>
    Public Sub CloseMe()
        Me.Close()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        CloseMe()
    End Sub
End Class

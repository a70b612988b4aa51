Imports System.Windows

Partial Public Class frmLogs

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Without a Handles clause, this runs only when it is attached elsewhere; it then lets the
    ''' window be dragged by any press it receives.
    ''' </summary>
    Private Sub Window_MouseDown(sender As Object, e As Input.MouseButtonEventArgs)
        ' DragMove throws unless the left button is down, hence this check.
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            Me.DragMove()
        End If
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' The Close button and outside callers both close the window through here.
    ''' </summary>
    Public Sub CloseMe()
        Me.Close()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        CloseMe()
    End Sub
End Class

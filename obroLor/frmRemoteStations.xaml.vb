' Window for remote stations. Its code-behind only builds its content, closes through CloseMe from
' the close button and moves when dragged with the left button. InitStuff and the Loaded handler
' do nothing.
Imports System.Windows

Partial Public Class frmRemoteStations

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    End Sub

    Public Sub InitStuff()
    End Sub

    Private Sub frmNewEvent_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseDown
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            Me.DragMove()
        End If
    End Sub

    Public Sub CloseMe()
        Me.Close()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        CloseMe()
    End Sub
End Class

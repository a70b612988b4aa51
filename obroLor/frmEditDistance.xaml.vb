' Window for editing a distance object. The caller must set MyData before the window loads,
' because the Loaded handler binds it then.
Imports System.Windows

Partial Public Class frmEditDistance

    Public Property MyData As mDistanceObject

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub frmEditDistance_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.DataContext = MyData
    End Sub

    ''' <summary>
    ''' If the data object's warning is visible, its checkpoint-changed warning routine runs before
    ''' the window closes. MyData must be set first.
    ''' </summary>
    Public Sub CloseMe()
        If MyData.WarningVisibility = Visibility.Visible Then
            MyData.DisplayCheckPointChangedWarning()
        End If
        Me.Close()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        CloseMe()
    End Sub

    Private Sub frmEditDistance_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseDown
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            Me.DragMove()
        End If
    End Sub
End Class

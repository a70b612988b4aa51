' Window with no logic beyond building its designer-defined content.
Imports System.Windows

Partial Public Class frmDebug

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    End Sub
End Class

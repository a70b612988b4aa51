Imports System.Windows

''' <summary>
''' Settings window; its DataContext is the program's mSettings (vmMainWindow.Settings). Every
''' setter of mSettings writes Settings.txt itself, so closing needs no save.
''' </summary>
Partial Public Class vSettings2

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub SetData(ByVal DF As vmMainWindow)
        Me.DataContext = DF.Settings
    End Sub

    Public Sub CloseMe()
        Me.Close()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        CloseMe()
    End Sub
End Class

' Code-behind for a window that binds a reader object passed to DoInit directly as its data
' context. Button1 closes it.
Imports System.Windows
Imports System.Windows.Forms
Imports DalleNix
Imports System.Windows.Markup
Imports System.Windows.Controls

Public Class frmNewiPicoLog
    Property MyData As mNewiPicoBase

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

    End Sub

    ''' <summary>
    ''' Call this before showing the window; otherwise its bindings have no source.
    ''' </summary>
    Public Sub DoInit(ByVal DF As mNewiPicoBase)
        MyData = DF
        Me.DataContext = MyData
    End Sub

    Private Sub Button1_Click(sender As Object, e As RoutedEventArgs) Handles Button1.Click
        Me.Close()
    End Sub

End Class

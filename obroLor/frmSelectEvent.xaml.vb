Imports System.Windows
Imports System.Windows.Input

''' <summary>
''' Lists the events under the base folder (vmLoadEvent) and closes when one has been loaded.
''' </summary>
Public Class frmSelectEvent

    Public MyData As vmLoadEvent

    ''' <summary>
    ''' Call before showing the window: builds the event list from the main view model's base folder.
    ''' </summary>
    Public Sub SetDataContext(ByVal DF As vmMainWindow)
        MyData = New vmLoadEvent(DF)
        AddHandler MyData.CloseMe, AddressOf CloseMe
        Me.DataContext = MyData
    End Sub

    Private Sub frmSelectEvent_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles MyBase.MouseDown
        If e.LeftButton = MouseButtonState.Pressed Then Me.DragMove()
    End Sub

    Public Sub CloseMe()
        Me.Close()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        CloseMe()
    End Sub

End Class

Imports System.Windows

''' <summary>
''' Import window; LoadData gives it its own vmImport on the main view model.
''' </summary>
Partial Public Class vImport

    Public WithEvents MyData As vmImport

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub LoadData(ByVal DF As vmMainWindow)
        MyData = New vmImport(DF)
        Me.DataContext = MyData
    End Sub

    Private Sub MyData_CloseMe() Handles MyData.CloseMe
        CloseMe()
    End Sub

    Public Sub CloseMe()
        Me.Close()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        CloseMe()
    End Sub
End Class

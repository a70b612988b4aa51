' Window that charts the distance object passed to InitData, which also becomes the data context.
' The save button asks that object to export its graph.
Imports System.Windows
Partial Public Class frmChartLine
    Public MyData As mDistanceObject

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Public Sub InitData(DF As mDistanceObject)
        MyData = DF
        Me.DataContext = MyData
    End Sub

    Public Sub CloseMe()
    Me.Close()
  End Sub

  Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
    CloseMe()
  End Sub

  ''' <summary>
  ''' InitData must run before this, or MyData is Nothing here.
  ''' </summary>
  Private Sub btnSavePng_Click(sender As Object, e As RoutedEventArgs)
    MyData.ExportGraph()
  End Sub

  Private Sub frmEditDistance_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseDown
    If e.LeftButton = Input.MouseButtonState.Pressed Then
      Me.DragMove()
    End If
  End Sub
End Class

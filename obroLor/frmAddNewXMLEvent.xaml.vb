' Window code-behind for adding an XML event. InitStuff builds a vmAddNewXMLEvent from the main
' view model and gives it a reference back to this window, so it can close the window through
' CloseMe. It then binds the view model as the data context.
Imports System.Windows

Partial Public Class frmAddNewXMLEvent

    Private _MyData As vmAddNewXMLEvent

    Public Property MyData As vmAddNewXMLEvent
        Get
            Return _MyData
        End Get
        Set(ByVal value As vmAddNewXMLEvent)
            _MyData = value
        End Set
    End Property

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
    End Sub

    Private Sub frmNewEvent_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseDown
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            Me.DragMove()
        End If
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub InitStuff(DF As vmMainWindow)
        MyData = New vmAddNewXMLEvent(DF)
        ' MyForm is set only after construction, so the vmAddNewXMLEvent constructor runs while
        ' MyForm is still unset.
        MyData.MyForm = Me
        Me.DataContext = MyData
    End Sub

    Public Sub CloseMe()
        Me.Close()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        CloseMe()
    End Sub
End Class

' Code-behind for a draggable window showing unknown tags from the main view model. SetData
' supplies that shared model, and the add button delegates to it so a bib can be assigned to the
' selected tag.
Imports System.Windows
Imports System.Windows.Forms
Imports DalleNix
Imports System.Windows.Input
Imports System.Windows.Markup
Imports System.Windows.Controls

Public Class frmUnknownTags

    Dim MyData As vmMainWindow

    Private Sub frmNewEvent_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles MyBase.MouseDown
        If e.LeftButton = MouseButtonState.Pressed Then Me.DragMove()
    End Sub
    Public Sub CloseMe()
        Me.Close()
    End Sub
    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        CloseMe()
    End Sub

    ''' <summary>
    ''' Asks for the bib of the selected unknown tag and adds it to the tag map.
    ''' </summary>
    Private Sub btnAddToTagMap_Click(sender As Object, e As RoutedEventArgs)
        ' Ignores the click if SetData has not run yet or if no unknown tag is selected.
        If MyData IsNot Nothing AndAlso MyData.TagHandler.SelectedUnknownTag IsNot Nothing Then
            MyData.DoAddBiBToUnKnownTag()
        End If
    End Sub

    Public Sub SetData(ByVal DF As vmMainWindow)
        MyData = DF
        Me.DataContext = MyData
    End Sub
End Class

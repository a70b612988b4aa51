' Code-behind for a window where the user picks a base folder, either through a folder browser or
' by typing. The choice is exposed through BaseFolder after saving.
Imports System.IO
Imports System.Windows
Imports System.Windows.Forms
Imports DalleNix
Imports System.Windows.Markup
Imports System.Windows.Controls

Public Class frmSelectBaseFolder
    Public Property BaseFolder As String

    ''' <summary>
    ''' End terminates the whole application, not just this window.
    ''' </summary>
    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        End
    End Sub

    Private Sub btnSavaAndClose_Click(sender As Object, e As RoutedEventArgs) Handles btnSavaAndClose.Click
        ' BaseFolder is set only here, so closing the window any other way leaves it unchanged.
        BaseFolder = txtFolder.Text
        Me.Close()
    End Sub

    Private Sub btnSelectFolder_Click(sender As Object, e As RoutedEventArgs) Handles btnSelectFolder.Click

        Dim FBD As New FolderBrowserDialog
        FBD.RootFolder = System.Environment.SpecialFolder.MyComputer
        FBD.Description = "Please select a folder as base folder."
        FBD.SelectedPath = "C:\"

        ' And does not short-circuit, so Directory.Exists runs even after Cancel. The text box
        ' changes only when the dialog returned OK and the path exists.
        If FBD.ShowDialog = Forms.DialogResult.OK And Directory.Exists(FBD.SelectedPath) Then txtFolder.Text = FBD.SelectedPath()

    End Sub


End Class

' Window that stores the typed text in Licence only when save is pressed. Closing through btnClose
' keeps the earlier value, which starts as "DEMO".
Partial Public Class frmEnterLicence

    Public Property Licence As String = "DEMO"

    Public Sub CloseMe()
        Me.Close()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        CloseMe()
    End Sub

    Private Sub btnSavaAndClose_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnSavaAndClose.Click
        Licence = txtLicence.Text
        CloseMe()
    End Sub
End Class

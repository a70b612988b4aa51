Partial Public Class vmMainWindow

    ''' <summary>
    ''' Opens a window of its own for one remote reader's state (frmXMLStationPopOut), owned by
    ''' the main window; the reader object stays its DataContext, so it keeps updating.
    ''' </summary>
    Public Sub PopUpReadersToolTips(ByVal ReaderState As mXMLReaderStateObject)
        Dim PopOut As New frmXMLStationPopOut
        PopOut.Owner = MyForm
        PopOut.DoInit(ReaderState)
        PopOut.Show()
    End Sub

End Class

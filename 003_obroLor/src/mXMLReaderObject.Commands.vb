Partial Class mXMLReaderObject

    ''' <summary>
    ''' Takes this reader out of the checkpoint that holds it; the server learns it on the next
    ''' save of the remote config.
    ''' </summary>
    Public Class DoDeleteReaderCommand
        Inherits mBaseCommand
        Public Property MyData() As mXMLReaderObject
        Public Sub New(sVM As mXMLReaderObject)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            Return MyData.MyParent IsNot Nothing
        End Function
        Public Overrides Sub Execute(parameter As Object)
            For Each st As mXMLStationObject In MyData.MyParent.XMLConfig.Concat(MyData.MyParent.XMLStations)
                For Each cp As mXMLCheckpointObject In st.Checkpoints
                    If cp.Readers.Remove(MyData) Then Exit Sub
                Next
            Next
        End Sub
    End Class

End Class

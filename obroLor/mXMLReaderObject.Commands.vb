Partial Class mXMLReaderObject

    ''' <summary>
    ''' Removes this reader from the cloud server's reader list (RemoteServices_RemoveReader, the
    ''' counterpart of DoXMLCreateReader's save), then from the local list, and reloads the config.
    ''' </summary>
    Public Class DoDeleteReaderCommand
        Inherits mBaseCommand
        ''' <summary>
        ''' MyData is the reader this command acts on, and the reader removed from its parent's
        ''' XMLReaders list.
        ''' </summary>
        Public Property MyData() As mXMLReaderObject
        Public Sub New(sVM As mXMLReaderObject)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            ' A parent is needed, XMLEnable must be on and XMLKeyToken must not be empty. AndAlso
            ' stops before the parent's fields are read when MyParent is Nothing, while the inner
            ' And evaluates both fields.
            Return MyData.MyParent IsNot Nothing AndAlso (MyData.MyParent.XMLEnable And MyData.MyParent.XMLKeyToken <> "")
        End Function
        Public Overrides Sub Execute(parameter As Object)
            Dim _client As wsDPS.MyDPSWebserviceClient = Nothing
            Try
                _client = New wsDPS.MyDPSWebserviceClient
                ' The server call comes first. XMLReaders is changed and LoadXMLConfig rerun only
                ' when the service returns True, so a refusal leaves the local list as it was.
                If _client.RemoteServices_RemoveReader(MyData.MyParent.XMLKeyToken, MyData.ToDPSObject2) Then
                    MyData.MyParent.XMLReaders.Remove(MyData)
                    MyData.MyParent.LoadXMLConfig()
                Else
                    MsgBox("Unable to remove reader.")
                End If
                Try
                    ' Close is only valid on an opened channel and Abort is used otherwise. Errors
                    ' from closing are swallowed.
                    If _client.State = ServiceModel.CommunicationState.Opened Then _client.Close() Else _client.Abort()
                Catch ex As Exception
                End Try
            Catch ex As Exception
                ' On any exception, including one from the remove call, the client is aborted and
                ' the local list is not touched.
                If _client IsNot Nothing Then _client.Abort()
                MsgBox(ex.Message)
            End Try
        End Sub
    End Class

End Class

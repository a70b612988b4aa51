' Enabled only when NoWebLicences is above 0, EventName is non-empty and the parent reports
' WebserviceUp. Execute calls CreateEvent.
Partial Public Class vmAddNewXMLEvent
    Inherits mBase

    Public Class DoMakeNewEventCommand
        Inherits mBaseCommand
        Public Property MyData As vmAddNewXMLEvent
        Public Sub New(ByVal sVM As vmAddNewXMLEvent)
            MyData = sVM
        End Sub
        Public Overrides Function CanExecute(parameter As Object) As Boolean
            If MyData.NoWebLicences > 0 And MyData.EventName <> "" And MyData.MyParent.WebserviceUp Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Overrides Sub Execute(parameter As Object)
            MyData.CreateEvent()
        End Sub
    End Class
End Class

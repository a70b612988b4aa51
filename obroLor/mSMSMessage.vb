''' <summary>
''' Carries a message text and a GSM number together. It does not inherit mBase and raises no change
''' notifications, and the parameterless constructor sets both values to empty strings rather than
''' Nothing.
''' </summary>
Public Class mSMSMessage
    Private _Message As String
    Public Property Message() As String
        Get
            Return _Message
        End Get
        Set(ByVal value As String)
            _Message = value
        End Set
    End Property

    Private _GSMNumber As String

    Public Property GSMNumber() As String
        Get
            Return _GSMNumber
        End Get
        Set(ByVal value As String)
            _GSMNumber = value
        End Set
    End Property
    Public Sub New(ByVal sM As String, ByVal sGSM As String)
        Message = sM
        GSMNumber = sGSM
    End Sub
    Public Sub New()
        Message = ""
        GSMNumber = ""
    End Sub
End Class

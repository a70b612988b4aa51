''' <summary>
''' Holds one message and its severity for display. Assigning State through its property picks a
''' matching orb image path, which a bound view can read through Image.
''' </summary>
Public Class mInfoMessage
    Inherits mBase

    Private _Message As String
    Private _State As MessageState
    Private _Image As String = "/obroLor;component/Images/OrbGreen.png"

    Public Property Message As String
        Get
            Return _Message
        End Get
        Set(value As String)
            _Message = value
            OnPropertyChanged("Message")
        End Set
    End Property

    Public Property State As MessageState
        Get
            Return _State
        End Get
        Set(value As MessageState)
            _State = value
            OnPropertyChanged("State")
            ' Debug and Info get green, Warning gets yellow, and every other state gets red.
            Select Case _State
                Case MessageState.Debug, MessageState.Info
                    Image = "/obroLor;component/Images/OrbGreen.png"
                Case MessageState.Warning
                    Image = "/obroLor;component/Images/OrbYellow.png"

                Case Else
                    Image = "/obroLor;component/Images/OrbRed.png"
            End Select
        End Set
    End Property

    Public Property Image As String
        Get
            Return _Image
        End Get
        Set(value As String)
            _Image = value
            OnPropertyChanged("Image")
        End Set
    End Property

    ''' <summary>
    ''' The fields are set directly, so no change is raised and Image is not derived from cState
    ''' here. It stays at the green default until State is assigned through its property.
    ''' </summary>
    Public Sub New(sMessage As String, cState As MessageState)
        _State = cState
        _Message = sMessage

    End Sub

End Class

' Holds one IP address with its check state and connection state, defaulting to the loopback
' address, not checked and disconnected. Each property setter raises a change notification through
' the base class.
Namespace Common
Public Class mIPAdresObject : Inherits mBase

    Private _IPAddress As String = "127.0.0.1"
    Private _IPState As enumIpState = enumIpState.NotChecked
    Private _ConnectionState As enumConnState = enumConnState.Disconnected

    Public Property IPAddress() As String

        Get

            Return Me._IPAddress

        End Get

        Set(ByVal value As String)

            Me._IPAddress = value

            OnPropertyChanged("IPAddress")

        End Set

    End Property

    Public Property IPState() As enumIpState

        Get

            Return Me._IPState

        End Get

        Set(ByVal value As enumIpState)

            Me._IPState = value
            OnPropertyChanged("IPState")
        End Set
    End Property
    Public Property ConnectionState() As enumConnState
        Get

            Return Me._ConnectionState

        End Get

        Set(ByVal value As enumConnState)

            Me._ConnectionState = value
            OnPropertyChanged("ConnectionState")
        End Set
    End Property

    Public Sub New(ByVal sIP As String, ByVal enState As enumIpState)

        ' Assigns the fields directly, so construction raises no change notifications.
        Me._IPAddress = sIP
        Me._IPState = enState

    End Sub

    Public Overrides Function ToString() As String

        ' Shows the check state as its integer value after the address, separated by " - ".
        Return Me.IPAddress & " - " & CInt(Me.IPState)

    End Function

End Class
End Namespace

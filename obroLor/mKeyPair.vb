''' <summary>
''' Holds a name and a text value, and raises a change notification through mBase whenever either
''' property is set. The two-argument constructor writes the fields directly, so it raises none.
''' ToString joins the two with a colon, e.g. "Port" and "80" give "Port:80".
''' </summary>
Public Class mKeyPair
    Inherits mBase
    Private _KeyName As String
    Public Property KeyName() As String
        Get
            Return _KeyName
        End Get
        Set(ByVal value As String)
            _KeyName = value
            OnPropertyChanged("KeyName")
        End Set
    End Property
    Private _KeyValue As String
    Public Property KeyValue() As String
        Get
            Return _KeyValue
        End Get
        Set(ByVal value As String)
            _KeyValue = value
            OnPropertyChanged("KeyValue")
        End Set
    End Property
    Public Sub New()

    End Sub
    Public Sub New(ByVal Name As String, ByVal Value As String)
        _KeyName = Name
        _KeyValue = Value
    End Sub

    Public Overrides Function ToString() As String
        Return KeyName & ":" & KeyValue
    End Function
End Class

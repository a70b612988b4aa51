''' <summary>
''' Bundles a tag with a receiver, a kind and a target index into one object so they can be passed
''' together. It raises no change notifications, and the constructor stores the tag it is given
''' without calling Clone.
''' </summary>
Public Class mTagMessage
    Private _Tag As mBaseTag
    Public Property Tag() As mBaseTag
        Get
            Return _Tag
        End Get
        Set(ByVal value As mBaseTag)
            _Tag = value
        End Set
    End Property

    Private _Receiver As NewTagReceiver

    Public Property Receiver() As NewTagReceiver
        Get
            Return _Receiver
        End Get
        Set(ByVal value As NewTagReceiver)
            _Receiver = value
        End Set
    End Property

    Private _Type As NewTagType

    Public Property Type() As NewTagType
        Get
            Return _Type
        End Get
        Set(ByVal value As NewTagType)
            _Type = value
        End Set
    End Property

    Private _TargetIndex As Integer
    Public Property TargetIndex() As Integer
        Get
            Return _TargetIndex
        End Get
        Set(ByVal value As Integer)
            _TargetIndex = value
        End Set
    End Property

    ''' <summary>
    ''' The arguments map one to one onto Tag, Receiver, Type and TargetIndex.
    ''' </summary>
    Public Sub New(ByVal NewTag As mBaseTag, ByVal csReceiver As NewTagReceiver, ByVal csType As NewTagType, ByVal csTargetIndex As Integer)
        _Tag = NewTag
        _Receiver = csReceiver
        _Type = csType
        _TargetIndex = csTargetIndex
    End Sub
End Class

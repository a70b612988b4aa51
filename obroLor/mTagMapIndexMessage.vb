''' <summary>
''' Plain carrier that pairs a bib number with an index. It does not inherit mBase, so changing
''' either property raises no notification, and the constructor writes the fields directly.
''' </summary>
Public Class mTagMapIndexMessage
    Private _BibNo As Integer
    Public Property BibNo() As Integer
        Get
            Return _BibNo
        End Get
        Set(ByVal value As Integer)
            _BibNo = value
        End Set
    End Property

    Private _Index As Integer

    Public Property Index() As Integer
        Get
            Return _Index
        End Get
        Set(ByVal value As Integer)
            _Index = value
        End Set
    End Property
    Public Sub New(ByVal iBib As Integer, ByVal iIndex As Integer)
        _BibNo = iBib
        _Index = iIndex
    End Sub
End Class

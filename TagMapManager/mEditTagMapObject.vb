''' <summary>
''' One line of the tag map as the tool edits it: start number, tag and a note on what was done
''' to it in this session. Only StartNo and TAG are written to TagMap.txt.
''' </summary>
Public Class mEditTagMapObject
    Inherits mBase

    Private _TAG As String = ""
    Public Property TAG() As String
        Get
            Return _TAG
        End Get
        Set(value As String)
            _TAG = value
            OnPropertyChanged("TAG")
        End Set
    End Property

    Private _StartNo As Integer
    Public Property StartNo() As Integer
        Get
            Return _StartNo
        End Get
        Set(value As Integer)
            _StartNo = value
            OnPropertyChanged("StartNo")
        End Set
    End Property

    Private _Note As String = ""
    Public Property Note() As String
        Get
            Return _Note
        End Get
        Set(value As String)
            _Note = value
            OnPropertyChanged("Note")
        End Set
    End Property

    Public Sub New(ByVal sTag As String, ByVal iStartNo As Integer)
        TAG = sTag
        StartNo = iStartNo
    End Sub

    Public Sub New(ByVal sTag As String, ByVal iStartNo As Integer, ByVal sNote As String)
        Me.New(sTag, iStartNo)
        Note = sNote
    End Sub

End Class

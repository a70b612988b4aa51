''' <summary>
''' A data-contract message that carries a batch of ContestantObject updates for one event, with
''' fixed UpdateType and Line markers set by both constructors. All five properties are serialized,
''' so renaming one changes the wire format.
''' </summary>
<System.Runtime.Serialization.DataContractAttribute()>
Public Class StreamUpdateContestantObject
    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property UpdateType() As String
    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property ContestantUpdates() As List(Of ContestantObject)
    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property EventID() As Integer
    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property EventGUID() As String
    <System.Runtime.Serialization.DataMemberAttribute()>
    Public Property Line() As String

    ''' <summary>
    ''' Defaults give an empty list and EventID -1, so callers must fill both before sending.
    ''' </summary>
    Sub New()
        UpdateType = "ContestantUpdate"
        ContestantUpdates = New List(Of ContestantObject)
        EventID = -1
        EventGUID = ""
        Line = "EOF"
    End Sub

    ''' <summary>
    ''' The list is stored by reference, so later changes by the caller show in this message, and
    ''' passing Nothing leaves ContestantUpdates Nothing.
    ''' </summary>
    Sub New(ByVal UpdateList As List(Of ContestantObject), ByVal iEventID As Integer)
        UpdateType = "ContestantUpdate"
        ContestantUpdates = UpdateList
        EventID = iEventID
        EventGUID = ""
        Line = "EOF"
    End Sub
End Class

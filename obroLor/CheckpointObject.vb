' Serializable checkpoint record holding a lap split and a cumulative time, each as a TimeSpan and
' as text, plus one of the two texts chosen as the displayed result. It has three constructors: an
' empty one, one that converts a source checkpoint under a lap type, and one that takes a name and
' result. Clone gives each contestant copy its own checkpoints.
Imports System.Runtime.Serialization
Imports SplitTimeG4

<DataContract>
Public Class CheckpointObject
    Public Sub New()
    End Sub

    <DataMember>
    Public Property CheckpointName As String = ""
    <DataMember>
    Public Property CheckpointResult As String = "-:--"
    <DataMember>
    Public Property LapTimespan As TimeSpan
    <DataMember>
    Public Property CummulativeTimespan As TimeSpan
    <DataMember>
    Public Property LapTimeString As String = "-:--"
    <DataMember>
    Public Property CummulativeString As String = "-:--"

    Public Function Clone() As CheckpointObject
        ' Name and result go through the two-string constructor, and the other four values are
        ' copied after it.
        Dim nCP As New CheckpointObject(CheckpointName, CheckpointResult)
        nCP.LapTimespan = LapTimespan
        nCP.CummulativeTimespan = CummulativeTimespan
        nCP.LapTimeString = LapTimeString
        nCP.CummulativeString = CummulativeString
        Return nCP
    End Function

    Public Sub New(cs As mCheckpointTimeObject, Laptype As SplitTimeG4.LapTypes)
        CheckpointName = cs.CheckpointName
        LapTimespan = cs.LapTimespan
        LapTimeString = cs.LapTimeString
        CummulativeTimespan = cs.CummulativeTimespan
        CummulativeString = cs.CummulativeString
        ' A cumulative lap type shows the running total as the result; any other lap type shows
        ' this lap's own split.
        If Laptype = LapTypes.Cumulative Then
            CheckpointResult = cs.CummulativeString
        Else
            CheckpointResult = cs.LapTimeString
        End If
    End Sub

    Public Sub New(sName As String, sResult As String)
        CheckpointName = sName
        CheckpointResult = sResult
    End Sub
End Class

Imports System.Runtime.Serialization

' The objects the local data service (vmDataServer) keeps for its clients: a contestant per bib
' with its checkpoint times, and the race progression per distance.

''' <summary>
''' One contestant as the data service hands it out; LastUpdate holds DateTime ticks.
''' </summary>
<DataContract>
Public Class wcfContestants
    <DataMember> Public Property BibNumber As Integer
    <DataMember> Public Property FirstName As String = ""
    <DataMember> Public Property MiddelName As String = ""
    <DataMember> Public Property LastName As String = ""
    <DataMember> Public Property FullName As String = ""
    <DataMember> Public Property Affiliation As String = ""
    <DataMember> Public Property Category As String = ""
    <DataMember> Public Property Distance As String = ""
    <DataMember> Public Property ContState As ContestantState
    <DataMember> Public Property GunResult As TimeSpan
    <DataMember> Public Property NetResult As TimeSpan
    <DataMember> Public Property LapCorrection As Integer
    <DataMember> Public Property LapDistance As Integer
    <DataMember> Public Property Checkpoints As New List(Of wcfCheckpoint)
    ''' <summary>
    ''' Extra data as "key;value" strings.
    ''' </summary>
    <DataMember> Public Property ExtraData As New List(Of String)
    <DataMember> Public Property LastUpdate As Long
End Class

''' <summary>
''' One checkpoint time of a contestant.
''' </summary>
<DataContract>
Public Class wcfCheckpoint
    <DataMember> Public Property CheckpointName As String = ""
    <DataMember> Public Property LapTimespan As TimeSpan
    <DataMember> Public Property CummulativeTimespan As TimeSpan
    <DataMember> Public Property LapSpeed As String = ""

    Public Sub New()
    End Sub

    Public Sub New(ByVal Name As String, ByVal Lap As TimeSpan, ByVal Cummulative As TimeSpan, ByVal Speed As String)
        CheckpointName = Name
        LapTimespan = Lap
        CummulativeTimespan = Cummulative
        LapSpeed = Speed
    End Sub
End Class

''' <summary>
''' A distance with, per checkpoint, the number of contestants passed.
''' </summary>
<DataContract>
Public Class wcfRaceProgressionObject
    <DataMember> Public Property DistanceName As String = ""
    <DataMember> Public Property Checkpoints As New List(Of wcfKeyPairInt)
End Class

''' <summary>
''' A name with a count.
''' </summary>
<DataContract>
Public Class wcfKeyPairInt
    <DataMember> Public Property KeyName As String = ""
    <DataMember> Public Property KeyValue As Integer

    Public Sub New()
    End Sub

    Public Sub New(ByVal Name As String, ByVal Value As Integer)
        KeyName = Name
        KeyValue = Value
    End Sub
End Class

' Holds one contestant's serializable race record: identity, category, gun and mat results,
' checkpoint times, state and extra key/value data. The converting constructor fills it from an
' mContestantObject, turning each checkpoint into a CheckpointObject under the chosen lap type and
' finding the last checkpoint that has a time. Merge overwrites this instance from another one,
' and Clone builds a fresh one. Both rebuild the checkpoint and extra-data lists with new items,
' so no list or item is shared. Recalc works the index, last checkpoint timespan and sortable
' result timespans out again from the string fields, so it belongs after those strings change.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports SplitTimeG4
Imports SplitTimeG4.ContestantState

<DataContract>
Public Class ContestantObject
    <DataMember>
    Public Property EventID As Integer
    <DataMember>
    Public Property BibNumber As Integer
    <DataMember>
    Public Property FirstName As String = ""
    <DataMember>
    Public Property LastName As String = ""
    <DataMember>
    Public Property MiddelName As String = ""
    <DataMember>
    Public Property FullName As String
    <DataMember>
    Public Property Affiliation As String = ""
    <DataMember>
    Public Property Category As String = ""
    <DataMember>
    Public Property Distance As String = ""               '  HalfMarathon
    <DataMember>
    Public Property GunResult As String = ""
    <DataMember>
    Public Property GunResultTimespan As TimeSpan
    <DataMember>
    Public Property MatResult As String = ""
    <DataMember>
    Public Property MatResultTimespan As TimeSpan
    ''' <summary>
    ''' Has no DataMember, so it is not serialized; Merge and Clone copy it, and Recalc and the
    ''' converting constructor set it.
    ''' </summary>
    Public Property hasFinished As Boolean

    <DataMember>
    Public Property LapDistance As Integer              ' Lap Distance from Chip
    <DataMember>
    Public Property LapCorrection As Integer             ' Lap Correction from Chip
    <DataMember>
    Public Property Checkpoints As New List(Of CheckpointObject)

    <DataMember>
    Public Property LastCheckpointName As String = ""
    <DataMember>
    Public Property LastCheckpointTime As String = ""
    <DataMember>
    Public Property LastCheckpointTimespan As New TimeSpan()

    ''' <summary>
    ''' The backing field keeps whatever was assigned; the getter below may report -3 instead of it.
    ''' </summary>
    Private _LastCheckpointIndex As Integer = 0
    <DataMember>
    Public Property LastCheckpointIndex As Integer
        Get
            ' Processed states act as the last checkpoint so the index cannot jump back
            Select Case ContestantState.ToUpper
                Case "NORMAL"
                    Return _LastCheckpointIndex
                Case "DNF", "DNS"
                    Return _LastCheckpointIndex
                Case Else
                    ' Any other state, such as the empty default or "DQ", reports -3 whatever
                    ' index is stored.
                    Return -3                                   ' CONTESTANT_INDEX_FINISHED
            End Select
        End Get
        Set(value As Integer)
            _LastCheckpointIndex = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to -1, but the converting constructor sets 0.
    ''' </summary>
    <DataMember>
    Public Property Place As Integer = -1        ' Place in Category
    <DataMember>
    Public Property Email As String = ""
    <DataMember>
    Public Property PhoneNo As String = ""
    <DataMember>
    Public Property ContestantState As String = ""
    <DataMember>
    Public Property TotalDistance As Integer
    <DataMember>
    Public Property TotalDistanceString As String
    <DataMember>
    Public Property ExtraData As New List(Of KeyPairObject) From {}

    ''' <summary>
    ''' Overwrites every field except BibNumber, which stays as it was. FullName is rebuilt from the
    ''' name parts rather than copied.
    ''' </summary>
    Public Sub Merge(cs As ContestantObject)
        EventID = cs.EventID
        FirstName = cs.FirstName
        LastName = cs.LastName
        MiddelName = cs.MiddelName
        ' The inner Trim closes the gap left by an empty middle name: "Ann", "", "Lee" gives "Ann
        ' " trimmed to "Ann", then "Ann Lee".
        FullName = Trim(Trim(cs.FirstName & " " & cs.MiddelName) & " " & cs.LastName)
        Affiliation = cs.Affiliation
        Category = cs.Category
        Distance = cs.Distance
        GunResult = cs.GunResult
        MatResult = cs.MatResult
        LastCheckpointTimespan = cs.LastCheckpointTimespan
        ' Reads the source's getter, so a source whose state is outside NORMAL, DNF and DNS stores
        ' -3 here.
        LastCheckpointIndex = cs.LastCheckpointIndex
        Place = cs.Place
        TotalDistance = cs.TotalDistance
        TotalDistanceString = cs.TotalDistanceString
        LapDistance = cs.LapDistance
        LapCorrection = cs.LapCorrection
        ' The existing list is reused and emptied, not replaced, when it is present.
        If Checkpoints Is Nothing Then
            Checkpoints = New List(Of CheckpointObject)
        Else
            Checkpoints.Clear()
        End If
        For Each CP In cs.Checkpoints
            ' Each checkpoint is cloned, so later edits to either contestant do not reach the
            ' other.
            Checkpoints.Add(CP.Clone())
        Next
        PhoneNo = cs.PhoneNo
        Email = cs.Email
        LastCheckpointName = cs.LastCheckpointName
        LastCheckpointTime = cs.LastCheckpointTime
        ContestantState = cs.ContestantState
        GunResultTimespan = cs.GunResultTimespan
        MatResultTimespan = cs.MatResultTimespan
        hasFinished = cs.hasFinished
        If ExtraData Is Nothing Then
            ExtraData = New List(Of KeyPairObject)
        Else
            ExtraData.Clear()
        End If
        For Each XD In cs.ExtraData
            ' A new pair per entry keeps the source's extra data apart from this one.
            ExtraData.Add(New KeyPairObject(XD.KeyName, XD.KeyValue))
        Next

    End Sub
    ''' <summary>
    ''' Unlike Merge, copies BibNumber and the stored FullName as they are.
    ''' </summary>
    Public Function Clone() As ContestantObject
        Dim cnew As New ContestantObject

        cnew.BibNumber = BibNumber
        cnew.EventID = EventID
        cnew.FirstName = FirstName
        cnew.LastName = LastName
        cnew.MiddelName = MiddelName
        cnew.FullName = FullName
        cnew.Affiliation = Affiliation
        cnew.Category = Category
        cnew.Distance = Distance
        cnew.GunResult = GunResult
        cnew.MatResult = MatResult
        cnew.LastCheckpointTimespan = LastCheckpointTimespan
        ' Copies the getter's result, so the same state rule that yields -3 also writes -3 into
        ' the copy's backing field.
        cnew.LastCheckpointIndex = LastCheckpointIndex
        cnew.Place = Place
        cnew.Checkpoints = New List(Of CheckpointObject)
        For Each cp In Checkpoints
            cnew.Checkpoints.Add(cp.Clone)
        Next
        cnew.LapCorrection = LapCorrection
        cnew.LapDistance = LapDistance
        cnew.Email = Email
        cnew.PhoneNo = PhoneNo
        cnew.LastCheckpointName = LastCheckpointName
        cnew.LastCheckpointTime = LastCheckpointTime
        cnew.ContestantState = ContestantState
        cnew.GunResultTimespan = GunResultTimespan
        cnew.MatResultTimespan = MatResultTimespan
        cnew.hasFinished = hasFinished
        cnew.TotalDistanceString = TotalDistanceString
        cnew.TotalDistance = TotalDistance
        cnew.ExtraData = New List(Of KeyPairObject)
        For Each kp In ExtraData
            cnew.ExtraData.Add(New KeyPairObject(kp.KeyName, kp.KeyValue))
        Next
        Return cnew
    End Function

    ''' <summary>
    ''' Moves the index and timespans back in line with the stored strings. Ranking values come from
    ''' the state or from parsing the result strings.
    ''' </summary>
    Public Sub Recalc()
        ' With no checkpoints the index stays 0. If no checkpoint has a time, the scan ends at -1.
        ' For results "0:12:00", "0:25:00", "-:--:--" it stops at index 1.
        Dim iLast As Integer = 0
        If Checkpoints.Count > 0 Then
            iLast = Checkpoints.Count - 1
            While iLast >= 0
                ' Only these three strings count as "no time"; any other text, including the
                ' constructor default "-:--", stops the scan.
                If Checkpoints(iLast).CheckpointResult <> "-:--:--" And
                 Checkpoints(iLast).CheckpointResult <> "0:00:00" And
                 Checkpoints(iLast).CheckpointResult <> "" Then
                    Exit While
                End If
                iLast -= 1
            End While
        End If
        LastCheckpointIndex = iLast
        ' TryParse reports failure rather than throwing, and on failure the previous
        ' LastCheckpointTimespan is kept.
        Try
            Dim ts As New TimeSpan
            If TimeSpan.TryParse(LastCheckpointTime, ts) Then
                LastCheckpointTimespan = ts
            End If
        Catch ex As Exception
            'Do Nothing
        End Try

        ' Exact, case-sensitive match on the state. Day counts act as sort keys above any real
        ' time: 60 for an unparsable result, 70 for a missing one, 80 for DNF, 90 for DNS and 100
        ' for DQ. Sorting ascending therefore puts finishers first, then these groups in that
        ' order.
        Select Case (ContestantState)
            Case "DQ"
                hasFinished = False
                GunResultTimespan = New TimeSpan(100, 0, 0, 0)
                MatResultTimespan = New TimeSpan(100, 0, 0, 0)
            Case "DNS"
                hasFinished = False
                GunResultTimespan = New TimeSpan(90, 0, 0, 0)
                MatResultTimespan = New TimeSpan(90, 0, 0, 0)
            Case "DNF"
                hasFinished = False
                GunResultTimespan = New TimeSpan(80, 0, 0, 0)
                MatResultTimespan = New TimeSpan(80, 0, 0, 0)
            Case Else
                ' The mat block below sets hasFinished again, so the final flag depends on
                ' MatResult alone. GunResult "1:30:00" with an empty MatResult ends as False.
                If GunResult <> "" Then
                    hasFinished = True
                    Dim ts As New TimeSpan
                    If TimeSpan.TryParse(GunResult, ts) Then
                        GunResultTimespan = ts
                    Else
                        GunResultTimespan = New TimeSpan(60, 0, 0, 0)
                    End If
                Else
                    hasFinished = False
                    GunResultTimespan = New TimeSpan(70, 0, 0, 0)
                End If
                If MatResult <> "" Then
                    hasFinished = True
                    Dim ts As New TimeSpan
                    If TimeSpan.TryParse(MatResult, ts) Then
                        MatResultTimespan = ts
                    Else
                        MatResultTimespan = New TimeSpan(60, 0, 0, 0)
                    End If
                Else
                    hasFinished = False
                    MatResultTimespan = New TimeSpan(70, 0, 0, 0)
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Converts a source contestant under the given lap type. Contact fields start blank and Place
    ''' starts at 0. The result timespans and the finished flag come straight from the source, not
    ''' from parsing as in Recalc.
    ''' </summary>
    Public Sub New(cs As mContestantObject, iEventID As Integer, LapType As LapTypes)
        EventID = iEventID
        BibNumber = cs.BibNumber
        FirstName = cs.FirstName
        LastName = cs.LastName
        MiddelName = cs.MiddelName
        FullName = Trim(Trim(cs.FirstName & " " & cs.MiddelName) & " " & cs.LastName)
        Affiliation = cs.Affiliation
        Category = cs.Categorie
        Distance = cs.Distance
        GunResult = cs.GunResult
        ' The mat result is taken from the source's Result, not from a separate mat field.
        MatResult = cs.Result
        ContestantState = cs.State.ToString
        PhoneNo = ""
        Email = ""
        Place = 0

        TotalDistance = cs.TotalDistanceInt
        TotalDistanceString = cs.TotalDistance
        LapDistance = cs.LapDistance
        LapCorrection = cs.LapCorrection

        ' Each source checkpoint picks its displayed result by LapType, cumulative or lap split.
        For Each cp As mCheckpointTimeObject In cs.CheckPoints
            Checkpoints.Add(New CheckpointObject(cp, LapType))
        Next
        LastCheckpointName = cs.LastLapName
        LastCheckpointTime = cs.LastTimeString
        Try
            Dim ts As New TimeSpan
            If TimeSpan.TryParse(LastCheckpointTime, ts) Then
                LastCheckpointTimespan = ts
            End If
        Catch ex As Exception
            'Do Nothing
        End Try
        ' The same backwards scan as in Recalc: 0 for no checkpoints, -1 when none has a time.
        Dim iLast As Integer = 0
        If Checkpoints.Count > 0 Then
            iLast = Checkpoints.Count - 1
            While iLast >= 0
                If Checkpoints(iLast).CheckpointResult <> "-:--:--" And
                    Checkpoints(iLast).CheckpointResult <> "0:00:00" And
                    Checkpoints(iLast).CheckpointResult <> "" Then
                    Exit While
                End If
                iLast -= 1
            End While
        End If
        LastCheckpointIndex = iLast

        GunResultTimespan = cs.GunResultTimespan
        MatResultTimespan = cs.ResultTimespan
        hasFinished = cs.HasFinished

        ' The list's initializer already made it, so this normally just makes sure it is empty
        ' before filling.
        If ExtraData Is Nothing Then
            ExtraData = New List(Of KeyPairObject)
        Else
            ExtraData.Clear()
        End If
        For Each XD In cs.ExtraData
            ExtraData.Add(New KeyPairObject(XD.KeyName, XD.KeyValue))
        Next
    End Sub
    ''' <summary>
    ''' Parameterless constructor; all fields keep their initializer defaults.
    ''' </summary>
    Public Sub New()
    End Sub
End Class

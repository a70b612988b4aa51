' Holds one contestant's timing at one checkpoint and keeps the derived values in step with the
' recorded times. Setting StartTime or EndTime runs Recalc. Recalc derives the lap span (end minus
' start) and the cumulative span (end minus the parent's gun start), then calls SetState to
' classify the lap against the distance's minimum and maximum lap times. The State setter keeps
' the parent's too-slow and too-fast counters in step and raises change notifications for bound
' views. Most members read the parent contestant and its distance settings, so MyParent must be
' set before they are used, and the serialisation constructor leaves it unset.
Imports System.Xml.Serialization
Partial Public Class mCheckpointTimeObject
    Inherits mBase
    ''' <summary>
    ''' Excluded from XML serialisation; only the constructors that take a contestant set it.
    ''' </summary>
    <XmlIgnore> Private MyParent As mContestantObject

    ''' <summary>
    ''' When True, State reports LapTooFast whatever the stored state is; it is set through
    ''' SaveForcedState.
    ''' </summary>
    Private _SetForcedStateTooFast As Boolean = False

    Private _CheckpointName As String
    Private _StartTime As Date
    Private _EndTime As Date
    Private _LapTimespan As TimeSpan
    Private _CummulativeTimespan As TimeSpan
    Private _State As ResultState = ResultState.NotPassed
    Private _Type As CheckPointType = CheckPointType.Finish
    Private _isManual As Boolean = False
    Private _isExtraCheckppoint As Boolean = False

    Public Property CheckpointName As String
        Get
            Return _CheckpointName
        End Get
        Set(value As String)
            _CheckpointName = value

            OnPropertyChanged("CheckpointName")
        End Set
    End Property

    Public Property State As ResultState
        Get
            ' The forced flag only masks the reported value; _State keeps the computed state, so
            ' clearing the flag shows that state again.
            If SetForcedStateTooFast Then
                Return ResultState.LapTooFast
            End If
            Return _State
        End Get
        Set(value As ResultState)
            ' The parent's counters change only when the state moves into or out of a too-slow or
            ' too-fast state. NotPassed to LapTooSlow adds one to HighLapCount, LapTooSlow to
            ' LapTooSlow changes nothing, and LapTooSlow to Passed takes one off. The check uses
            ' _State, not the forced value, so forcing too-fast leaves LowLapCount alone.
            If Not _State = ResultState.LapTooSlow And value = ResultState.LapTooSlow Then MyParent.HighLapCount += 1
            If Not _State = ResultState.LapTooFast And value = ResultState.LapTooFast Then MyParent.LowLapCount += 1

            If _State = ResultState.LapTooSlow And Not value = ResultState.LapTooSlow Then MyParent.HighLapCount -= 1
            If _State = ResultState.LapTooFast And Not value = ResultState.LapTooFast Then MyParent.LowLapCount -= 1

            _State = value

            OnPropertyChanged("State")
            ' Result depends on State, so it is re-announced too.
            OnPropertyChanged("Result")
        End Set
    End Property

    Public Property Type As CheckPointType
        Get
            Return _Type
        End Get
        Set(value As CheckPointType)
            _Type = value
            OnPropertyChanged("Type")
        End Set
    End Property

    Public Property StartTime As Date
        Get
            Return _StartTime
        End Get
        Set(value As Date)
            _StartTime = value

            OnPropertyChanged("StartTime")
            ' Once a parent is set, any change to the start or end time recomputes the lap and
            ' cumulative spans and the state.
            Recalc()
        End Set
    End Property

    Public Property EndTime As Date
        Get
            Return _EndTime
        End Get
        Set(value As Date)
            _EndTime = value

            OnPropertyChanged("EndTime")
            Recalc()
        End Set
    End Property

    <XmlIgnore> ReadOnly Property ResultTimespan As TimeSpan
        Get
            ' The distance's LapType picks the time that is shown: Laptimes uses the lap span, any
            ' other type uses the cumulative span.
            If MyParent.MyData.Distances.Items(MyParent.DistanceIndex).LapType = LapTypes.Laptimes Then Return LapTimespan
            Return CummulativeTimespan
        End Get
    End Property

    <XmlIgnore> Public Property LapTimespan As TimeSpan
        Get
            Return _LapTimespan
        End Get
        Set(value As TimeSpan)
            _LapTimespan = value

            OnPropertyChanged("LapTimespan")
            OnPropertyChanged("LapTimeString")
            OnPropertyChanged("LapSpeed")

            ' Only the span that the distance's LapType shows as the result re-announces
            ' ResultTimespan and Result.
            If MyParent.MyData.Distances.Items(MyParent.DistanceIndex).LapType = LapTypes.Laptimes Then
                OnPropertyChanged("ResultTimespan")
                OnPropertyChanged("Result")
            End If
        End Set
    End Property

    <XmlIgnore> Public Property CummulativeTimespan As TimeSpan
        Get
            Return _CummulativeTimespan
        End Get
        Set(value As TimeSpan)
            _CummulativeTimespan = value

            OnPropertyChanged("CummulativeTimespan")
            OnPropertyChanged("CummulativeString")

            If MyParent.MyData.Distances.Items(MyParent.DistanceIndex).LapType = LapTypes.Cumulative Then
                OnPropertyChanged("ResultTimespan")
                OnPropertyChanged("Result")
            End If
        End Set
    End Property

    Public ReadOnly Property Result As String
        Get
            Return CStr(FormatResult())
        End Get
    End Property

    Public Property LapTimeString As String
        Get
            Return FormatTime(LapTimespan)
        End Get
        Set(value As String)
        End Set
    End Property

    Public Property CummulativeString As String
        Get
            Return FormatTime(CummulativeTimespan)
        End Get
        Set(value As String)
        End Set
    End Property

    Public Property LapSpeed As String
        Get
            Dim Result As String = ""
            ' Finish checkpoints show no speed.
            If Type = CheckPointType.Finish Then Return Result
            ' Example: a LapDistance of 400 over a 60 second lap gives 400 / 60 * 3.6 = 24.0
            ' km/hr, since the 3.6 factor turns metres per second into kilometres per hour.
            Dim Dist As Integer = MyParent.MyData.Distances.Items(MyParent.DistanceIndex).LapDistance
            ' A zero span returns empty, so the division below never divides by zero.
            If LapTimespan.Ticks = 0 Then Return ""
            Result = (Format(CDec(Dist / LapTimespan.TotalSeconds * 3.6), "#,##0.0")) & " km/hr"
            Return Result
        End Get
        Set(value As String)
        End Set
    End Property

    Public Property isExtraCheckppoint As Boolean
        Get
            Return _isExtraCheckppoint
        End Get
        Set(value As Boolean)
            _isExtraCheckppoint = value
            OnPropertyChanged("isExtraCheckppoint")
        End Set
    End Property

    ''' <summary>
    ''' Not serialised, so it starts False after loading.
    ''' </summary>
    <XmlIgnore> Public Property isManual As Boolean
        Get
            Return _isManual
        End Get
        Set(value As Boolean)
            _isManual = value
            OnPropertyChanged("isManual")
        End Set
    End Property

    Public Property SetForcedStateTooFast As Boolean
        Get
            Return _SetForcedStateTooFast
        End Get
        Set(value As Boolean)
            ' The setter raises no notification; SaveForcedState follows it with SetState, whose
            ' State setter does.
            _SetForcedStateTooFast = value
        End Set
    End Property

    ''' <summary>
    ''' Applies the forced flag, re-derives the state and the parent's fastest lap, then appends a
    ''' line such as 12;Lap2;True to ManualContestantStates.txt in the event folder.
    ''' </summary>
    Public Sub SaveForcedState(NewState As Boolean)
        SetForcedStateTooFast = NewState
        SetState()
        MyParent.RecalcFastestLap()

        Dim sLogText As String = MyParent.BibNumber & ";" & CheckpointName & ";" & NewState.ToString & vbCrLf
        Dim sPath As String = MyParent.MyData.Settings.EventFolder & "\ManualContestantStates.txt"
        ' A failure to write the log is caught and dropped, so the new state stays in effect
        ' either way.
        Try
            Using writer As New System.IO.StreamWriter(sPath, True)
                writer.Write(sLogText)
                writer.Flush()
                writer.Close()
            End Using
        Catch ex As Exception

        End Try
    End Sub
    Public Function Clone() As mCheckpointTimeObject
        ' The constructor recomputes both spans and the state from the copied times. Apart from
        ' the constructor arguments only isExtraCheckppoint is carried over, so the forced flag
        ' and isManual start at their defaults.
        Return New mCheckpointTimeObject(Me.MyParent, Me.CheckpointName, Me.Type, Me.StartTime, Me.EndTime) With {.isExtraCheckppoint = Me.isExtraCheckppoint}
    End Function

#Region "Calculations"
    Private Sub Recalc()
        ' An instance built by the parameterless constructor has no parent yet, so nothing is
        ' recomputed.
        If MyParent Is Nothing Then Exit Sub
        ' Order matters: SetState reads _LapTimespan, so both spans are set first. Each setter
        ' raises its own notifications.
        LapTimespan = EndTime - StartTime
        CummulativeTimespan = EndTime - MyParent.GunStartTime
        SetState()
    End Sub

    Private Function FormatResult()
        Dim Result As String = "--:--"
        ' Only a finish checkpoint shows DNF, DNS or DQ as text; other checkpoints in those states
        ' still show a formatted time.
        If State = ResultState.DNF And Type = CheckPointType.Finish Then Return "DNF"
        If State = ResultState.DNS And Type = CheckPointType.Finish Then Return "DNS"
        If State = ResultState.DQ And Type = CheckPointType.Finish Then Return "DQ"
        If MyParent.MyData.Distances.Items(MyParent.DistanceIndex).LapType = LapTypes.Laptimes Then
            Result = MyParent.MyData.FormatResult(LapTimespan)
        Else
            Result = MyParent.MyData.FormatResult(CummulativeTimespan)
        End If
        Return Result
    End Function

    Private Function FormatTime(ts As TimeSpan) As String
        Dim Result As String = ""
        ' Zero or negative spans, such as an unpassed checkpoint, show as an empty string.
        If ts.Ticks > 0 Then
            Result = MyParent.MyData.FormatResult(ts)
        End If
        Return Result
    End Function

    Private Sub SetState()
        ' The checks run in order and the first match wins. With MinLapTime 1:00 and MaxLapTime
        ' 3:00, a 0:45 lap is LapTooFast, 3:30 is LapTooSlow and 2:00 is Passed, while at the
        ' finish checkpoint 0:45 is Passed. A limit of zero ticks turns that check off. Any
        ' earlier state, including DNF, DNS or DQ, is replaced.
        If _LapTimespan.Ticks <= 0 Then
            State = ResultState.NotPassed
            Exit Sub
        End If
        If _LapTimespan < MyParent.MyData.Distances.Items(MyParent.DistanceIndex).MinLapTime _
            And Not Type = CheckPointType.Finish _
            And MyParent.MyData.Distances.Items(MyParent.DistanceIndex).MinLapTime.Ticks > 0 Then
            State = ResultState.LapTooFast
            Exit Sub
        End If
        If _LapTimespan > MyParent.MyData.Distances.Items(MyParent.DistanceIndex).MaxLapTime _
            And Not Type = CheckPointType.Finish _
            And MyParent.MyData.Distances.Items(MyParent.DistanceIndex).MaxLapTime.Ticks > 0 Then
            State = ResultState.LapTooSlow
            Exit Sub
        End If

        State = ResultState.Passed

    End Sub

#End Region

#Region "TeCommandG4.EngineExtension"
    Public Property DoSetForcedStateFast As DoSetForcedStateFastCommand
    Public Property DoClearForcedStateFast As DoClearForcedStateFastCommand
    ''' <summary>
    ''' Every constructor calls this, so both commands exist whether or not a parent is set.
    ''' </summary>
    Private Sub WireupCommands()
        DoClearForcedStateFast = New DoClearForcedStateFastCommand(Me)
        DoSetForcedStateFast = New DoSetForcedStateFastCommand(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Leaves MyParent unset, so setting StartTime or EndTime stores the value without
    ''' recalculating.
    ''' </summary>
    Public Sub New()   'Needed for serialisation
        WireupCommands()
    End Sub

    Public Sub New(DF As mContestantObject, sName As String, sType As CheckPointType, dtStarTime As Date, dtEndTime As Date)
        ' The parent is set first because the cumulative span and SetState read it. Backing fields
        ' are written directly, so no notifications or Recalc run while the object is built.
        ' SetState at the end still goes through the State setter and updates the parent's
        ' counters.
        MyParent = DF
        WireupCommands()

        _CheckpointName = sName
        _Type = sType

        _StartTime = dtStarTime
        _EndTime = dtEndTime

        _LapTimespan = _EndTime - _StartTime
        _CummulativeTimespan = _EndTime - MyParent.GunStartTime

        SetState()

    End Sub

    ''' <summary>
    ''' Starts unpassed: both spans are zero and State keeps its NotPassed default without SetState,
    ''' so the parent's counters are not touched.
    ''' </summary>
    Public Sub New(DF As mContestantObject, sName As String, sType As CheckPointType)
        MyParent = DF
        WireupCommands()
        _CheckpointName = sName
        _Type = sType

        _LapTimespan = New TimeSpan(0)
        _CummulativeTimespan = New TimeSpan(0)

    End Sub

    ''' <summary>
    ''' Same as the name-and-type constructor, with the name and type taken from a checkpoint
    ''' definition.
    ''' </summary>
    Public Sub New(DF As mContestantObject, cs As mCheckpointObject)
        MyParent = DF
        WireupCommands()
        _CheckpointName = cs.CheckpointName
        _Type = cs.Type

        _LapTimespan = New TimeSpan(0)
        _CummulativeTimespan = New TimeSpan(0)
    End Sub

    ''' <summary>
    ''' Joins the checkpoint name and the displayed result, for example a name followed by a
    ''' formatted time or DNF.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return CheckpointName & " " & Result.ToString
    End Function

End Class

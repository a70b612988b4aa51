' Represents one race contestant: personal details, the chosen distance, and the tag reads that
' become checkpoint, lap and finish results. Every read is kept in AllTimes. AddTagTime1 routes a
' read to the start slot, a named checkpoint or the next lap slot. SetTagToCheckpoint then fills
' that slot, updates the distance counters held by MyData, and calls CalResult on a finish.
' SortTimesAndRecalc replays the stored reads in time order after the distance, gun time or lap
' correction changes; while FLAG_RECALC is set, UpdateDCC sends nothing to the server. Most
' members read MyData, so it must be set before a contestant built with the parameterless
' constructor is used.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Threading
Imports System.Windows
Imports obroLor.WsDPS
Imports DalleNix
Imports System.IO
Imports System.Xml.Serialization

Partial Public Class mContestantObject
    Inherits mBase

    ''' <summary>
    ''' Resource paths for the expand/collapse button image; EditContestandExpanded swaps Icon
    ''' between these two.
    ''' </summary>
    <XmlIgnore> Public Const IconCollapsed = "/obroLor;component/Images/IconCollapse.png"
    <XmlIgnore> Public Const IconExpand = "/obroLor;component/Images/IconExpand.png"
    ''' <summary>
    ''' GridIcon shows progress with these four images. It starts idle, shows the start gun after
    ''' AddGunTime when the first slot is a Start slot, shows running once started, and shows
    ''' finished after a Finish slot is filled.
    ''' </summary>
    <XmlIgnore> Private Const IconIdle = "/obroLor;component/Images/IconRunnerIdle.png"
    <XmlIgnore> Private Const IconStartGun = "/obroLor;component/Images/Gun3.png"
    <XmlIgnore> Private Const IconRunning = "/obroLor;component/Images/Runner.png"
    <XmlIgnore> Private Const IconFinished = "/obroLor;component/Images/OrbFinished.png"

    ''' <summary>
    ''' True only while SortTimesAndRecalc replays stored reads. UpdateDCC returns at once while it
    ''' is set. LapCorrection skips its autosave, and CheckExtraCheckpoint skips its own replay, so
    ''' a replay cannot start another.
    ''' </summary>
    <XmlIgnore> Private FLAG_RECALC As Boolean = False
    ''' <summary>
    ''' Distance checkpoint indexes already added to the distance counters. A replay therefore never
    ''' counts the same passage twice. OnDistanceChanged clears it when the checkpoint list is
    ''' rebuilt.
    ''' </summary>
    <XmlIgnore> Private CountedSlots As New HashSet(Of Integer)
    ''' <summary>
    ''' Owning view model, used for settings, distances, formatting, logging and server updates; the
    ''' parameterless constructor leaves it Nothing.
    ''' </summary>
    Private _MyData As vmMainWindow
    ''' <summary>
    ''' Set by the Distance setter and reset by the full constructor, so a clone starts with it
    ''' False.
    ''' </summary>
    <XmlIgnore> Public HasDistanceChanged As Boolean = False
    ''' <summary>
    ''' HasGunTime and HasFinished gate AddTagTime1: reads are placed only after a gun time exists
    ''' and before the finish slot is filled; neither raises change notification.
    ''' </summary>
    Private _HasGunTime As Boolean = False
    Private _HasFinished As Boolean = False
    ''' <summary>
    ''' These two flags are set only on the clone that UpdateDCC sends, telling the receiver whether
    ''' lap data or the final result changed.
    ''' </summary>
    Private _DataServerUpdateFinalResult As Boolean = False
    Private _DataServerUpdateLapResult As Boolean = False


    Private _BibNumber As Integer = -1
    Private _FirstName As String = ""
    Private _LastName As String = ""
    Private _MiddelName As String = ""
    Private _Affiliation As String = ""
    Private _Categorie As String = ""
    ''' <summary>
    ''' Distance holds the distance name, and DistanceIndex holds its position in
    ''' MyData.Distances.Items. That index is used to look up lap distance, lap type and the
    ''' started, passed and finished counters.
    ''' </summary>
    Private _Distance As String = ""
    Private _DistanceIndex As Integer = 0
    Private _Phone As String
    Private _Email As String

    ''' <summary>
    ''' Any state other than Normal makes GunResult, Result and FastestLap show the state name
    ''' instead of a time, and moves the contestant to the end of both sort keys.
    ''' </summary>
    Private _State As ContestantState = ContestantState.Normal

    Private _HasStarted As Boolean = False
    ''' <summary>
    ''' GunStartTime is the distance's gun time. StartTime is this contestant's own start, taken
    ''' from the start mat read, or from the gun when the distance has no Start slot. CalResult
    ''' measures from both.
    ''' </summary>
    Private _GunStartTime As DateTime
    Private _StartTime As DateTime
    Private _FinishTime As DateTime

    Private _GunResult As String
    Private _Result As String

    Private _CheckPoints As New ObservableCollection(Of mCheckpointTimeObject)
    Private _SelectedCheckPoint As mCheckpointTimeObject

    ''' <summary>
    ''' Clones of every read, whether placed or not; SortTimesAndRecalc rebuilds all checkpoint
    ''' results from this list, so it is the source of truth for timing.
    ''' </summary>
    Private _AllTimes As New ObservableCollection(Of mBaseTag)
    Private _SelectedTag As mBaseTag
    Private _GunResultTimespan As TimeSpan
    Private _ResultTimespan As TimeSpan

    ''' <summary>
    ''' A zero timespan means no fastest lap yet; FastestLap shows "-:--" and HasFastestLap is False
    ''' in that case.
    ''' </summary>
    Private _FastestLapTimespan As New TimeSpan(0)
    Private _FastestLapName As String = ""
    Private _ExtraData As New ObservableCollection(Of mKeyPair)
    ''' <summary>
    ''' Besides notifying, the setter sizes the panel: Visible gives ExpandedWidth 450 and the
    ''' collapse icon, and any other value gives 50 and the expand icon.
    ''' </summary>
    <XmlIgnore> Public Property EditContestandExpanded As Visibility
        Get
            Return _EditContestandExpanded
        End Get
        Set(value As Visibility)
            _EditContestandExpanded = value
            OnPropertyChanged("EditContestandExpanded")
            If _EditContestandExpanded = Visibility.Visible Then
                ExpandedWidth = 450
                Icon = IconCollapsed
            Else
                ExpandedWidth = 50
                Icon = IconExpand
            End If
        End Set
    End Property
    Private _EditContestandExpanded As Visibility = Visibility.Collapsed
    Private _GridIcon As String = IconIdle
    Private _hasManualTags As Boolean = False
    ''' <summary>
    ''' LowLapCount is recounted by RecalcFastestLap as the number of LapTooFast slots; HighLapCount
    ''' is only stored and notified here.
    ''' </summary>
    Private _LowLapCount As Integer = 0
    Private _HighLapCount As Integer = 0
    ''' <summary>
    ''' Signed number of laps added to LapCount-based totals; its absolute value is the number of
    ''' "Corr" slots CheckExtraCheckpoint inserts.
    ''' </summary>
    Private _LapCorrection As Integer = 0

    <XmlIgnore> Public Property MyData As vmMainWindow
        Get
            Return _MyData
        End Get
        Set(value As vmMainWindow)
            _MyData = value
        End Set
    End Property

    Public Property BibNumber As Integer
        Get
            Return _BibNumber
        End Get
        Set(value As Integer)
            _BibNumber = value
            OnPropertyChanged("BibNumber")
        End Set
    End Property

    Public Property FirstName As String
        Get
            Return _FirstName
        End Get
        Set(value As String)
            _FirstName = value
            OnPropertyChanged("FirstName")
        End Set
    End Property

    Public Property LastName As String
        Get
            Return _LastName
        End Get
        Set(value As String)
            _LastName = value
            OnPropertyChanged("LastName")
        End Set
    End Property
    Public Property MiddelName As String
        Get
            Return _MiddelName
        End Get
        Set(value As String)
            _MiddelName = value
            OnPropertyChanged("MiddelName")
        End Set
    End Property

    ''' <summary>
    ''' Joins only the non-empty name parts with single spaces and trims the end, e.g. "Ann", "",
    ''' "Lee" gives "Ann Lee"; exports to the server use MakeFullName instead.
    ''' </summary>
    Public ReadOnly Property FullName As String
        Get
            Dim sOut As String = ""

            If _FirstName <> "" Then sOut = sOut & _FirstName & " "
            If _MiddelName <> "" Then sOut = sOut & _MiddelName & " "
            If _LastName <> "" Then sOut = sOut & _LastName

            Return Trim(sOut)
        End Get
    End Property

    Public Property Affiliation As String
        Get
            Return _Affiliation
        End Get
        Set(value As String)
            _Affiliation = value
            OnPropertyChanged("Affiliation")
        End Set
    End Property

    Public Property Categorie As String
        Get
            Return _Categorie
        End Get
        Set(value As String)
            _Categorie = value
            OnPropertyChanged("Categorie")
        End Set
    End Property

    ''' <summary>
    ''' Setting a new name triggers OnDistanceChanged, which (outside loading) rebuilds the
    ''' checkpoint slots from that distance and replays all reads.
    ''' </summary>
    Public Property Distance As String
        Get
            Return _Distance
        End Get
        Set(value As String)
            _Distance = value
            OnPropertyChanged("Distance")
            HasDistanceChanged = True
            OnDistanceChanged()
        End Set
    End Property
    Public Property DistanceIndex As Integer
        Get
            Return _DistanceIndex
        End Get
        Set(value As Integer)
            _DistanceIndex = value
            OnPropertyChanged("DistanceIndex")
        End Set
    End Property

    Public Property Phone As String
        Get
            Return _Phone
        End Get
        Set(value As String)
            ' Every ';' and '#' in the value becomes '&', e.g. "555;12#3" is stored as "555&12&3";
            ' Email below applies the same replacement.
            _Phone = Replace(Replace(value, ";", "&", , , CompareMethod.Text), "#", "&", , , CompareMethod.Text)
            OnPropertyChanged("Phone")
        End Set
    End Property
    Public Property Email As String
        Get
            Return _Email
        End Get
        Set(value As String)
            _Email = Replace(Replace(value, ";", "&", , , CompareMethod.Text), "#", "&", , , CompareMethod.Text)
            OnPropertyChanged("Email")
        End Set
    End Property

    ''' <summary>
    ''' Acts only on a real change. It also notifies GunResult and Result, because their getters
    ''' depend on State. Outside loading it pushes the final result to the server through UpdateDCC,
    ''' so MyData must be set.
    ''' </summary>
    Public Property State As ContestantState
        Get
            Return _State
        End Get
        Set(value As ContestantState)
            If _State <> value Then
                _State = value
                OnPropertyChanged("State")
                OnPropertyChanged("GunResult")
                OnPropertyChanged("Result")
                If MyData.FLAG_ISLOADING = False Then
                    Me.UpdateDCC(False, True)
                End If
            End If
        End Set
    End Property

    Private _Icon As String = IconExpand
    <XmlIgnore> Public Property Icon As String
        Get
            Return _Icon
        End Get
        Set(value As String)
            _Icon = value
            OnPropertyChanged("Icon")
        End Set
    End Property
    Private _SortHelper As Integer = 0
    Public Property GunStartTime As DateTime
        Get
            Return _GunStartTime
        End Get
        Set(value As DateTime)
            _GunStartTime = value
            OnPropertyChanged("GunStartTime")
            OnPropertyChanged("GunStartTimeString")
        End Set
    End Property

    ''' <summary>
    ''' Empty while GunStartTime is the default DateTime (zero ticks); the setter discards any
    ''' assigned value.
    ''' </summary>
    Public Property GunStartTimeString As String
        Get
            If GunStartTime.Ticks > 0 Then
                Return FormatDates(GunStartTime)
            Else
                Return ""
            End If
        End Get
        Set(value As String)
        End Set
    End Property
    Public Property HasStarted As Boolean
        Get
            Return _HasStarted
        End Get
        Set(value As Boolean)
            _HasStarted = value
            OnPropertyChanged("HasStarted")
        End Set
    End Property
    ''' <summary>
    ''' HasGunTime has no change notification, unlike most properties here.
    ''' </summary>
    Public Property HasGunTime As Boolean
        Get
            Return _HasGunTime
        End Get
        Set(value As Boolean)
            _HasGunTime = value
        End Set
    End Property

    Public Property HasFinished As Boolean
        Get
            Return _HasFinished
        End Get
        Set(value As Boolean)
            _HasFinished = value
        End Set
    End Property
    Public Property StartTime As DateTime
        Get
            Return _StartTime
        End Get
        Set(value As DateTime)
            _StartTime = value
            OnPropertyChanged("StartTime")
            OnPropertyChanged("StartTimeString")
        End Set
    End Property
    ''' <summary>
    ''' Blank for any time more than ten years before now, which covers the default DateTime;
    ''' otherwise formatted by FormatDates.
    ''' </summary>
    Public Property StartTimeString As String
        Get
            If StartTime < Now.AddYears(-10) Then
                Return ""
            Else
                Return FormatDates(StartTime)
            End If
        End Get
        Set(value As String)
        End Set
    End Property
    Public Property FinishTime As DateTime
        Get
            Return _FinishTime
        End Get
        Set(value As DateTime)
            _FinishTime = value
            OnPropertyChanged("FinishTime")
            OnPropertyChanged("FinishTimeString")
        End Set
    End Property

    Public Property FinishTimeString As String
        Get
            If FinishTime < Now.AddYears(-10) Then
                Return ""
            Else
                Return FormatDates(FinishTime)
            End If
        End Get
        Set(value As String)
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the state name for non-Normal states, e.g. "DNF". The setter still stores
    ''' the time text, so that text reappears when the state goes back to Normal.
    ''' </summary>
    Public Property GunResult As String
        Get
            If State = ContestantState.Normal Then
                Return _GunResult
            Else
                Return State.ToString
            End If
        End Get
        Set(value As String)
            _GunResult = value
            OnPropertyChanged("GunResult")
        End Set
    End Property

    Public Property FastestLapTimespan As TimeSpan
        Get
            Return _FastestLapTimespan
        End Get
        Set(value As TimeSpan)
            _FastestLapTimespan = value
            OnPropertyChanged("FastestLapTimespan")
            OnPropertyChanged("HasFastestLap")
            OnPropertyChanged("FastestLap")
        End Set
    End Property
    ''' <summary>
    ''' DNF, DNS and DQ show their code. Every other state, including Normal, shows "-:--" when no
    ''' fastest lap exists and the formatted time otherwise.
    ''' </summary>
    Public ReadOnly Property FastestLap As String
        Get
            Select Case State
                Case ContestantState.DNF
                    Return "DNF"
                Case ContestantState.DNS
                    Return "DNS"
                Case ContestantState.DQ
                    Return "DQ"
                Case Else
                    If FastestLapTimespan = New TimeSpan(0) Then
                        Return "-:--"
                    Else
                        Return MyData.FormatResult(FastestLapTimespan)
                    End If
            End Select
        End Get
    End Property
    ''' <summary>
    ''' True only when a non-zero fastest lap exists and State is Normal; RecalcFastestLap uses a
    ''' False here to seed its minimum.
    ''' </summary>
    Public ReadOnly Property HasFastestLap As Boolean
        Get
            If FastestLapTimespan = New TimeSpan(0) Then
                Return False
            Else
                If State = ContestantState.Normal Then
                    Return True
                Else
                    Return False
                End If
            End If

        End Get
    End Property

    Public Property FastestLapName As String
        Get
            Return _FastestLapName
        End Get
        Set(value As String)
            _FastestLapName = value
            OnPropertyChanged("FastestLapName")
        End Set
    End Property

    <XmlIgnore> Public Property GunResultTimespan As TimeSpan
        Get
            Return _GunResultTimespan
        End Get
        Set(value As TimeSpan)
            _GunResultTimespan = value
            OnPropertyChanged("GunResultTimespan")
        End Set
    End Property

    ''' <summary>
    ''' Same rule as GunResult: non-Normal states show their name, and the stored text is kept for
    ''' when the state returns to Normal.
    ''' </summary>
    Public Property Result As String
        Get
            If State = ContestantState.Normal Then
                Return _Result
            Else
                Return State.ToString
            End If
        End Get
        Set(value As String)
            _Result = value
            OnPropertyChanged("Result")
        End Set
    End Property

    <XmlIgnore> Public Property ResultTimespan As TimeSpan
        Get
            Return _ResultTimespan
        End Get
        Set(value As TimeSpan)
            _ResultTimespan = value
            OnPropertyChanged("ResultTimespan")
        End Set
    End Property

    ''' <summary>
    ''' Created on first read if Nothing, so callers always get a collection.
    ''' </summary>
    Public Property CheckPoints As ObservableCollection(Of mCheckpointTimeObject)
        Get
            If _CheckPoints Is Nothing Then
                _CheckPoints = New ObservableCollection(Of mCheckpointTimeObject)
            End If
            Return _CheckPoints
        End Get
        Set(value As ObservableCollection(Of mCheckpointTimeObject))
            _CheckPoints = value
            OnPropertyChanged("CheckPoints")
        End Set
    End Property
    <XmlIgnore> Public Property SelectedCheckPoint As mCheckpointTimeObject
        Get
            Return _SelectedCheckPoint
        End Get
        Set(value As mCheckpointTimeObject)
            _SelectedCheckPoint = value
            OnPropertyChanged("SelectedCheckPoint")
        End Set
    End Property

    <XmlIgnore> Public Property DataServerUpdateFinalResult As Boolean
        Get
            Return _DataServerUpdateFinalResult
        End Get
        Set(value As Boolean)
            _DataServerUpdateFinalResult = value
        End Set
    End Property
    <XmlIgnore> Public Property DataServerUpdateLapResult As Boolean
        Get
            Return _DataServerUpdateLapResult
        End Get
        Set(value As Boolean)
            _DataServerUpdateLapResult = value
        End Set
    End Property
    <XmlIgnore> Public Property AllTimes As ObservableCollection(Of mBaseTag)
        Get
            Return _AllTimes
        End Get
        Set(value As ObservableCollection(Of mBaseTag))
            _AllTimes = value
            OnPropertyChanged("AllTimes")
        End Set
    End Property

    ''' <summary>
    ''' Lists one entry per slot. A slot in Passed, LapTooSlow or LapTooFast state shows its Result;
    ''' any other slot shows "-:--". For example, passed, not passed, passed gives "0:05:10, -:--,
    ''' 0:10:30". With no slots the text is the "lblNoTimeData" resource.
    ''' </summary>
    <XmlIgnore> Public ReadOnly Property AllTimesString As String
        Get
            Dim sOut As String = ""
            For Each Cp In CheckPoints
                If Cp.State = ResultState.Passed Or Cp.State = ResultState.LapTooSlow Or Cp.State = ResultState.LapTooFast Then
                    If sOut = "" Then
                        sOut = Cp.Result
                    Else
                        sOut = sOut & ", " & Cp.Result
                    End If
                Else
                    If sOut = "" Then
                        sOut = "-:--"
                    Else
                        sOut = sOut & ", -:--"
                    End If
                End If
            Next

            If sOut = "" Then sOut = MyData.GetResource("lblNoTimeData", "")
            Return sOut
        End Get
    End Property
    <XmlIgnore> Public Property SelectedTag As mBaseTag
        Get
            Return _SelectedTag
        End Get
        Set(value As mBaseTag)
            _SelectedTag = value
            OnPropertyChanged("SelectedTag")
        End Set
    End Property

    <XmlIgnore> Public Property hasManualTags As Boolean
        Get
            Return _hasManualTags
        End Get
        Set(value As Boolean)
            _hasManualTags = value
            OnPropertyChanged("hasManualTags")
            OnPropertyChanged("ManualTagsVisibility")
            OnPropertyChanged("ManualTagsViewVisibility")
        End Set
    End Property
    ''' <summary>
    ''' Checked only after a gun result exists: true if any slot still has zero cumulative time,
    ''' meaning the contestant finished with a gap.
    ''' </summary>
    <XmlIgnore> Public ReadOnly Property hasMissingLaps As Boolean
        Get
            Dim bOut As Boolean = False
            If GunResultTimespan.Ticks > 0 Then
                For Each Cp In CheckPoints
                    If Cp.CummulativeTimespan.Ticks = 0 Then
                        bOut = True
                        Exit For
                    End If
                Next
            End If
            Return bOut
        End Get
    End Property
    <XmlIgnore> Public Property LowLapCount As Integer
        Get
            Return _LowLapCount
        End Get
        Set(value As Integer)
            _LowLapCount = value
            OnPropertyChanged("LowLapCount")
        End Set
    End Property
    <XmlIgnore> Public Property HighLapCount As Integer
        Get
            Return _HighLapCount
        End Get
        Set(value As Integer)
            _HighLapCount = value
            OnPropertyChanged("HighLapCount")
        End Set
    End Property
    ''' <summary>
    ''' Counts up to the last slot with a non-zero lap time, not the number of filled slots. For
    ''' example, lap times only at indexes 0 and 3 give 4.
    ''' </summary>
    Public ReadOnly Property LapCount As Integer
        Get
            Dim iOut As Integer = 0

            For i = CheckPoints.Count - 1 To 0 Step -1
                If CheckPoints.Item(i).LapTimespan.Ticks <> 0 Then
                    iOut = i + 1
                    Exit For
                End If
            Next


            Return iOut
        End Get
    End Property
    ''' <summary>
    ''' Any lookup failure, such as a bad DistanceIndex or MyData being Nothing, yields 0 instead of
    ''' throwing.
    ''' </summary>
    Public ReadOnly Property LapDistance As Integer
        Get
            Dim iOut As Integer = 0
            Try
                iOut = MyData.Distances.Items.Item(DistanceIndex).LapDistance
            Catch ex As Exception

            End Try
            Return iOut
        End Get
    End Property
    ''' <summary>
    ''' Sums LapDistance and lap time over every passed Checkpoint or Finish slot, then returns
    ''' metres per second times 3.6. For example, two 400 m laps of 90 s each give 800 / 180 × 3.6 =
    ''' "16.0". With no lap time the text is empty.
    ''' </summary>
    Public ReadOnly Property AvtSpeed As String
        Get
            Dim ts As New TimeSpan
            Dim Dist As Integer = 0
            For Each cp In CheckPoints

                If (cp.Type = CheckPointType.Checkpoint Or cp.Type = CheckPointType.Finish) And (cp.State = ResultState.Passed Or cp.State = ResultState.LapTooFast Or cp.State = ResultState.LapTooSlow) Then
                    Dist = Dist + LapDistance
                    ts = ts + cp.LapTimespan
                End If
            Next

            Dim sOut As String = ""

            If ts.Ticks > 0 Then
                sOut = Format(CDec(Dist / ts.TotalSeconds * 3.6), "#,##0.0")
            End If

            Return sOut

        End Get
    End Property
    ''' <summary>
    ''' Counts passed Checkpoint or Finish slots other than "Start", adds LapCorrection, and
    ''' multiplies by LapDistance. For example, 5 passed laps, a correction of -1 and 400 m give
    ''' "1,600". TotalDistanceInt below returns the same number unformatted.
    ''' </summary>
    Public ReadOnly Property TotalDistance As String
        Get
            Dim iOut As Integer = 0
            Dim iStart As Integer = 1
            For Each Cp In CheckPoints
                If Cp.CheckpointName <> "Start" Then
                    If (Cp.Type = CheckPointType.Checkpoint Or Cp.Type = CheckPointType.Finish) And (Cp.State = ResultState.Passed Or Cp.State = ResultState.LapTooFast Or Cp.State = ResultState.LapTooSlow) Then
                        iOut = iOut + 1
                    Else
                        iStart = iStart + 1
                    End If
                Else
                    iStart = iStart + 1
                End If
            Next

            Return Format((iOut + LapCorrection) * LapDistance, "#,##0")
        End Get
    End Property
    Public ReadOnly Property TotalDistanceInt As Integer
        Get
            Dim iOut As Integer = 0
            Dim iStart As Integer = 1
            For Each Cp In CheckPoints
                If Cp.CheckpointName <> "Start" Then
                    If (Cp.Type = CheckPointType.Checkpoint Or Cp.Type = CheckPointType.Finish) And (Cp.State = ResultState.Passed Or Cp.State = ResultState.LapTooFast Or Cp.State = ResultState.LapTooSlow) Then
                        iOut = iOut + 1
                    Else
                        iStart = iStart + 1
                    End If
                Else
                    iStart = iStart + 1
                End If
            Next

            Return (iOut + LapCorrection) * LapDistance
        End Get
    End Property
    ''' <summary>
    ''' After notifying the derived totals, it autosaves all contestants to Contestants.txt in the
    ''' event folder, unless loading, replaying or AutoSaveCont is off. It then rebuilds the Corr
    ''' slots, which replays the times.
    ''' </summary>
    Public Property LapCorrection As Integer
        Get
            Return _LapCorrection
        End Get
        Set(value As Integer)
            _LapCorrection = value
            OnPropertyChanged("LapCorrection")
            OnPropertyChanged("LapCount")
            OnPropertyChanged("TotalDistance")
            OnPropertyChanged("TotalDistanceInt")
            If MyData.FLAG_ISLOADING = False And FLAG_RECALC = False And MyData.Settings.AutoSaveCont = True Then
                MyData.Contestants.SaveContestants(MyData.Settings.EventFolder & "\Contestants.txt")
            End If
            CheckExtraCheckpoint()
        End Set
    End Property
    ''' <summary>
    ''' A finished contestant returns the gun result. Otherwise it uses the last slot with a
    ''' non-zero lap time: its lap time when the distance uses Laptimes, else its cumulative time.
    ''' It is zero when no slot qualifies.
    ''' </summary>
    <XmlIgnore> Public ReadOnly Property LastTime As TimeSpan
        Get
            If GunResultTimespan.Ticks > 0 Then
                Return GunResultTimespan
            Else
                Dim tOut As New TimeSpan
                For i = CheckPoints.Count - 1 To 0 Step -1
                    If CheckPoints.Item(i).LapTimespan.Ticks <> 0 Then
                        Select Case MyData.Distances.Items.Item(Me.DistanceIndex).LapType
                            Case LapTypes.Laptimes
                                tOut = CheckPoints.Item(i).LapTimespan
                                Exit For
                            Case Else
                                tOut = CheckPoints.Item(i).CummulativeTimespan
                                Exit For
                        End Select

                    End If
                Next

                Return tOut
            End If
        End Get
    End Property
    ''' <summary>
    ''' Unlike LastTime, this ignores finish state and lap type and always returns the lap time of
    ''' the last slot with one, or zero.
    ''' </summary>
    <XmlIgnore> Public ReadOnly Property LastTimeLap As TimeSpan
        Get


            Dim tOut As New TimeSpan
            For i = CheckPoints.Count - 1 To 0 Step -1
                If CheckPoints.Item(i).LapTimespan.Ticks <> 0 Then
                    tOut = CheckPoints.Item(i).LapTimespan
                    Exit For
                End If
            Next

            Return tOut

        End Get
    End Property
    Public Property LastTimeString As String
        Get
            Return MyData.FormatResult(LastTime)
        End Get
        Set(value As String)

        End Set
    End Property

    ''' <summary>
    ''' "Finish" once a gun result exists. Otherwise it is the name of the last slot with a lap
    ''' time, or empty when none has one.
    ''' </summary>
    Public ReadOnly Property LastLapName As String
        Get
            If GunResultTimespan.Ticks > 0 Then
                Return "Finish"
            Else
                Dim sOut As String = ""
                For i = CheckPoints.Count - 1 To 0 Step -1
                    If CheckPoints.Item(i).LapTimespan.Ticks <> 0 Then
                        sOut = CheckPoints.Item(i).CheckpointName
                        Exit For
                    End If
                Next
                Return sOut
            End If
        End Get
    End Property

    ''' <summary>
    ''' Normal contestants sort by laps plus correction. DNF, DNS and other states get -8, -9 and
    ''' -10, so in a descending sort they fall below any non-negative count, in that order.
    ''' </summary>
    Public ReadOnly Property SortLapcount As Integer
        Get
            Select Case State
                Case ContestantState.Normal
                    Return LapCount + LapCorrection
                Case ContestantState.DNF
                    Return -8
                Case ContestantState.DNS
                    Return -9
                Case Else
                    Return -10
            End Select
        End Get

    End Property
    Public Property ExtraData As ObservableCollection(Of mKeyPair)
        Get
            Return _ExtraData
        End Get
        Set(value As ObservableCollection(Of mKeyPair))
            _ExtraData = value
            OnPropertyChanged("ExtraData")
        End Set
    End Property
    ''' <summary>
    ''' Normal contestants return the stored counter, which SetTagToCheckpoint raises once per
    ''' non-start passage. Other states return 999997 to 999999, placing them last in an ascending
    ''' sort. The setter stores values regardless of state.
    ''' </summary>
    <XmlIgnore> Public Property SortHelper As Integer
        Get
            Select Case State
                Case ContestantState.Normal
                    Return _SortHelper
                Case ContestantState.DNF
                    Return 999997
                Case ContestantState.DNS
                    Return 999998
                Case Else
                    Return 999999
            End Select
        End Get
        Set(value As Integer)
            _SortHelper = value
            OnPropertyChanged("SortHelper")
        End Set
    End Property

    Private _StartFlashingOrange As Boolean = False
    <XmlIgnore> Public Property StartFlashingOrange As Boolean
        Get
            Return _StartFlashingOrange
        End Get
        Set(value As Boolean)
            _StartFlashingOrange = value
            OnPropertyChanged("StartFlashingOrange")
        End Set
    End Property

    Private _StartFlashingGreen As Boolean = False
    <XmlIgnore> Public Property StartFlashingGreen As Boolean
        Get
            Return _StartFlashingGreen
        End Get
        Set(value As Boolean)
            _StartFlashingGreen = value
            OnPropertyChanged("StartFlashingGreen")
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the fastest lap from scratch: LapTooFast slots are only counted into LowLapCount.
    ''' Passed, LapTooSlow and DNF slots compete for the minimum lap time, with the first one
    ''' seeding it while HasFastestLap is False.
    ''' </summary>
    Public Sub RecalcFastestLap()
        FastestLapTimespan = New TimeSpan(0)
        LowLapCount = 0

        For Each cp In CheckPoints
            If cp.State = ResultState.LapTooFast Then
                LowLapCount = LowLapCount + 1
            ElseIf cp.State = ResultState.Passed Or cp.State = ResultState.LapTooSlow Or cp.State = ResultState.DNF Then
                If HasFastestLap = False Then
                    FastestLapTimespan = cp.LapTimespan
                Else
                    If FastestLapTimespan > cp.LapTimespan Then
                        FastestLapTimespan = cp.LapTimespan
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Skipped while loading. It finds the distance whose name matches Distance, stores its
    ''' position as DistanceIndex, and rebuilds the slots from that distance's checkpoint template.
    ''' It also clears CountedSlots, copies the gun time and sets HasGunTime for started or finished
    ''' distances. It then replays all reads. An unknown name changes nothing.
    ''' </summary>
    Private Sub OnDistanceChanged()
        If MyData.FLAG_ISLOADING Then Exit Sub
        Dim iPos As Integer
        For Each Dist In MyData.Distances.Items

            If Dist.DistanceName = Me.Distance Then
                DistanceIndex = iPos
                CheckPoints.Clear()
                CountedSlots.Clear()
                For Each ChP In Dist.CheckPoints
                    CheckPoints.Add(New mCheckpointTimeObject(Me, ChP))
                Next

                GunStartTime = Dist.GunTime
                If Dist.Status = DistanceState.Started Then
                    HasGunTime = True

                    HasFinished = False
                ElseIf Dist.Status = DistanceState.Finished Then
                    HasGunTime = True
                    HasFinished = False
                End If
                SortTimesAndRecalc()
                Exit For
            End If
            iPos = iPos + 1
        Next


    End Sub

    ''' <summary>
    ''' Supplies a missed start mat read. This applies only after the gun, before any start, and
    ''' when slot 0 is a Start slot. A read later than gun + StartTimerMinutes + StartTimerSeconds
    ''' adds a manual start at gun + 1 s. For example, gun 10:00:00 with 2 min 30 s: a read at
    ''' 10:03:00 creates a start at 10:00:01.
    ''' </summary>
    Private Sub CheckStartTag(TimeObj As mBaseTag)
        If HasGunTime = True And HasStarted = False And CheckPoints.Item(0).Type = CheckPointType.Start Then
            If TimeObj.TagTime > GunStartTime Then
                Dim dt1 As DateTime

                dt1 = GunStartTime.AddMinutes(MyData.Settings.StartTimerMinutes)

                Dim dt2 As DateTime

                dt2 = dt1.AddSeconds(MyData.Settings.StartTimerSeconds)

                If TimeObj.TagTime > dt2 Then

                    StartTime = GunStartTime.AddSeconds(1)
                    ' The inner AddTagTime1 call stores the manual start in AllTimes and places
                    ' it; inside it this check does not fire again because 10:00:01 is not past
                    ' the start window.
                    AddTagTime1(MakeFakeTag(TimeObj.TagIDString, GunStartTime.AddSeconds(1)), True)
                    hasManualTags = True
                End If


            End If
        End If
    End Sub
    ''' <summary>
    ''' Entry point for each read. The read is stored in AllTimes unless the caller is replaying. It
    ''' is placed only when a gun time exists, the contestant has not finished, and the read is
    ''' later than the gun. Earlier reads stay stored but unplaced.
    ''' </summary>
    Public Sub AddTagTime1(TimeObj As mBaseTag, Optional AddToAllTimes As Boolean = True)
        If AddToAllTimes Then AllTimes.Add(TimeObj.Clone)
        Dim iLastFinished As Integer
        If HasGunTime And HasFinished = False Then
            If TimeObj.TagTime > GunStartTime And GunStartTime.Ticks > 0 Then


                ' May fill the start itself. HasStarted is tested after this call, so the same
                ' read then falls through to lap handling.
                CheckStartTag(TimeObj)
                If HasStarted = False Then
                    ' Before the start, only a read with no checkpoint name or the name "Start"
                    ' can fill an unpassed Start slot. That slot's lap runs from the gun time. Any
                    ' other read is ignored.
                    If CheckPoints(0).State = ResultState.NotPassed And CheckPoints(0).Type = CheckPointType.Start Then
                        If TimeObj.Checkpoint = "" Or TimeObj.Checkpoint = "Start" Then
                            StartTime = TimeObj.TagTime
                            SetTagToCheckpoint(TimeObj, 0, True)
                            Exit Sub
                        End If
                    End If
                Else


                    'laptime or checkpoint time
                    If TimeObj.Checkpoint <> "" Then
                        ' Counts the slots before the first slot with the read's checkpoint name.
                        ' A read for an already passed checkpoint is dropped, so duplicate mat
                        ' reads are ignored.
                        iLastFinished = 0
                        For Each cP In CheckPoints
                            If cP.CheckpointName = TimeObj.Checkpoint Then
                                If cP.State = ResultState.NotPassed Then
                                    SetTagToCheckpoint(TimeObj, iLastFinished)
                                    Exit Sub
                                Else
                                    Exit For
                                End If

                            Else
                                iLastFinished = iLastFinished + 1
                            End If
                        Next
                    Else
                        'lap time.
                        Dim HasFirstFinished As Boolean = False
                        ' Searches backwards for the last passed slot. The read fills the next
                        ' slot only if it is more than TagCooldown seconds after that slot's end
                        ' time; otherwise it is a repeat read and is dropped.
                        For i = CheckPoints.Count - 1 To 0 Step -1
                            If CheckPoints.Item(i).State <> ResultState.NotPassed Then
                                If IsTagOnCooldown(TimeObj, CheckPoints.Item(i).EndTime) = False Then
                                    ' Past the last slot, index i + 1 is out of range and the
                                    ' collection throws; the exception is swallowed, so reads
                                    ' after the final slot are dropped.
                                    Try
                                        SetTagToCheckpoint(TimeObj, i + 1)
                                    Catch ex As Exception

                                    End Try

                                End If
                                HasFirstFinished = True
                                Exit For
                            End If
                        Next

                        ' No slot passed yet, for example on a distance without a Start slot, so
                        ' the read fills slot 0.
                        If HasFirstFinished = False Then
                            SetTagToCheckpoint(TimeObj, 0)
                        End If

                    End If


                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Writes the read into one slot. The slot's start is the gun time when UseGunTimeForStartTime
    ''' is set. Otherwise it is the end of the last leading passed slot. Its end is the read time.
    ''' The slot then drives the distance counters, the icon, the finish result, the fastest lap and
    ''' the server update.
    ''' </summary>
    Private Sub SetTagToCheckpoint(TimeObj As mBaseTag, CheckPointIndex As Integer, Optional UseGunTimeForStartTime As Boolean = False)


        If UseGunTimeForStartTime Then
            CheckPoints.Item(CheckPointIndex).StartTime = GunStartTime
        Else
            CheckPoints.Item(CheckPointIndex).StartTime = GetStartTimeForCheckPoint()
        End If
        CheckPoints.Item(CheckPointIndex).EndTime = TimeObj.TagTime
        CheckPoints.Item(CheckPointIndex).isManual = TimeObj.IsManualTag
        ' Each slot of a contestant counts once: a replay (SortTimesAndRecalc) does not count again,
        ' and a new distance (OnDistanceChanged) counts the slots afresh. A correction slot (Corr)
        ' counts on nothing; any other slot counts on the distance's checkpoint at its index less
        ' the correction slots before it.
        Dim iDistSlot As Integer = CheckPointIndex - CheckPoints.Take(CheckPointIndex).Count(Function(xCp) xCp.isExtraCheckppoint)
        ' AndAlso keeps Corr slots out of CountedSlots entirely; HashSet.Add returns False for an
        ' index already present, so each counter rises once per slot even across replays.
        Dim bCount As Boolean = Not CheckPoints.Item(CheckPointIndex).isExtraCheckppoint AndAlso CountedSlots.Add(iDistSlot)
        If bCount Then MyData.Distances.Items(DistanceIndex).IncreaseNoPassed(iDistSlot)

        If CheckPoints.Item(CheckPointIndex).Type = CheckPointType.Start Then
            GridIcon = IconRunning
            If bCount Then MyData.Distances.Items(DistanceIndex).NoStarted += 1
            HasStarted = True
        Else
            ' Filling a Finish slot sets FinishTime, computes both results and sets HasFinished,
            ' after which AddTagTime1 ignores further reads.
            If CheckPoints.Item(CheckPointIndex).Type = CheckPointType.Finish Then
                FinishTime = TimeObj.TagTime
                GridIcon = IconFinished
                CalResult()
                HasFinished = True
                If bCount Then MyData.Distances.Items(DistanceIndex).NoFinished += 1
            End If
            ' A lap flagged LapTooFast neither competes for the fastest lap nor triggers a server
            ' lap update.
            If CheckPoints.Item(CheckPointIndex).State <> ResultState.LapTooFast Then
                If FastestLapTimespan = New TimeSpan(0) Then
                    FastestLapTimespan = CheckPoints.Item(CheckPointIndex).LapTimespan
                Else
                    If FastestLapTimespan > CheckPoints.Item(CheckPointIndex).LapTimespan Then
                        FastestLapTimespan = CheckPoints.Item(CheckPointIndex).LapTimespan
                    End If
                End If
                Me.UpdateDCC(True, False)
            End If

            OnPropertyChanged("AvtSpeed")
            OnPropertyChanged("LapCount")
            OnPropertyChanged("TotalDistance")
            OnPropertyChanged("TotalDistanceInt")

            ' Raised once per non-start passage and reset to 0 by SortTimesAndRecalc.
            SortHelper = SortHelper + 1
        End If
        OnPropertyChanged("AllTimesString")

    End Sub

    ''' <summary>
    ''' A read is on cooldown unless it comes strictly later than the checkpoint time plus
    ''' TagCooldown seconds. For example, with 30 s and a checkpoint at 10:05:00, a read at 10:05:30
    ''' is still on cooldown and one at 10:05:31 is not.
    ''' </summary>
    Private Function IsTagOnCooldown(TimeObj As mBaseTag, CheckpointTime As DateTime)
        Dim bOut As Boolean = True
        Dim CoolDownSeconds As Integer = MyData.Settings.TagCooldown
        If CheckpointTime.AddSeconds(MyData.Settings.TagCooldown) < TimeObj.TagTime Then bOut = False
        Return bOut
    End Function

    ''' <summary>
    ''' Puts the tag ID at the first '@' of the template and the tag time text at the first '#'. It
    ''' then parses the result as an mBaseTag for checkpoint "Start" and marks it manual.
    ''' </summary>
    Private Function MakeFakeTag(TagID As String, AtTime As DateTime) As mBaseTag
        Dim sIn As String = "aa98@0100#ff"
        sIn = Replace(sIn, "@", TagID, , 1, CompareMethod.Text)
        sIn = Replace(sIn, "#", ConvertDateToTagString(AtTime), , 1, CompareMethod.Text)

        Return New mBaseTag(sIn, "Start") With {.IsManualTag = True}
    End Function
    ''' <summary>
    ''' Walks the slots from the front and stops at the first unpassed one. It returns the end time
    ''' of the last passed slot before it, or the gun time if slot 0 is unpassed. For example,
    ''' passed, passed, not passed, passed gives the second slot's end time.
    ''' </summary>
    Private Function GetStartTimeForCheckPoint() As DateTime
        Dim dtOut As DateTime = GunStartTime
        Dim iCount As Integer = 0
        For Each cP In CheckPoints
            If cP.State <> ResultState.NotPassed Then
                dtOut = cP.EndTime
                iCount = iCount + 1
            Else
                Exit For
            End If
        Next
        If iCount = 0 Then dtOut = GunStartTime
        Return dtOut
    End Function

    ''' <summary>
    ''' Records the gun and enables read placement. Without a Start slot the gun counts as this
    ''' contestant's start. If already started, the reads are replayed against the new gun time;
    ''' otherwise the distance's started count goes up once. With a Start slot the start waits for a
    ''' mat read.
    ''' </summary>
    Public Sub AddGunTime(dtGunTime As DateTime)
        GunStartTime = dtGunTime
        HasGunTime = True
        If CheckPoints.Item(0).Type <> CheckPointType.Start Then
            StartTime = dtGunTime
            GridIcon = IconRunning
            If HasStarted Then
                SortTimesAndRecalc()
            Else
                MyData.Distances.Items(DistanceIndex).NoStarted += 1
            End If

            HasStarted = True

        Else
            GridIcon = IconStartGun
        End If

    End Sub

    ''' <summary>
    ''' Stores the gun read with the other reads, then applies its time.
    ''' </summary>
    Public Sub AddGunTime(TimeObj As mBaseTag)
        AllTimes.Add(TimeObj.Clone)
        AddGunTime(TimeObj.TagTime)
    End Sub
    ''' <summary>
    ''' Rebuilds all results from AllTimes. It clears the finish flag, fastest lap and SortHelper.
    ''' It rewrites AllTimes in time order as fresh clones and resets every slot to NotPassed once
    ''' started. It then feeds each FinishTag read back through AddTagTime1 without adding it again.
    ''' Errors are logged as warnings, and FLAG_RECALC is cleared afterwards in every case.
    ''' </summary>
    Public Sub SortTimesAndRecalc()
        SortHelper = 0
        HasFinished = False
        FastestLapTimespan = New TimeSpan(0)
        Try
            If AllTimes.Count > 0 Then 'sort time
                Dim lSorted As New List(Of mBaseTag)
                lSorted = AllTimes.OrderBy(Function(cs) cs.TagTime).ToList
                SyncLock AllTimes
                    AllTimes.Clear()
                    For Each Tag In lSorted
                        AllTimes.Add(Tag.Clone)
                    Next
                End SyncLock

            End If

            ' Slots are reset only after a start; before it, they are left as they are.
            If HasStarted Then
                SyncLock CheckPoints
                    For Each C In CheckPoints
                        C.State = ResultState.NotPassed
                    Next
                End SyncLock

            End If
            FLAG_RECALC = True
            SyncLock AllTimes
                Try
                    For i = 0 To AllTimes.Count - 1

                        ' Only FinishTag reads are replayed; other tag types stay in AllTimes but
                        ' are never placed.
                        If AllTimes.Item(i).TagType = enumTagType.FinishTag Then

                            AddTagTime1(AllTimes.Item(i).Clone, False)

                        End If
                    Next
                Catch ex As Exception
                    MyData.LogIt(MyData.GetResource("errSortingTimes", "") & " - 2", ex.Message, MessageState.Warning)
                End Try

            End SyncLock
        Catch ex As Exception
            MyData.LogIt(MyData.GetResource("errSortingTimes", ""), ex.Message, MessageState.Warning)
        End Try


        FLAG_RECALC = False
    End Sub

    ''' <summary>
    ''' Result runs from the contestant's own start, GunResult from the gun. For example, gun
    ''' 10:00:00, start 10:00:05 and finish 10:42:10 give 42:05 and 42:10 before formatting by
    ''' MyData.FormatResult.
    ''' </summary>
    Public Sub CalResult()
        ResultTimespan = FinishTime - StartTime
        Result = MyData.FormatResult(ResultTimespan)
        GunResultTimespan = FinishTime - GunStartTime
        GunResult = MyData.FormatResult(GunResultTimespan)

        OnPropertyChanged("AllTimesString")
    End Sub


    ''' <summary>
    ''' Stores a read without placing it; it affects results only at the next SortTimesAndRecalc.
    ''' </summary>
    Public Sub SilentAddTime(TimeObj As mBaseTag)
        If TimeObj.IsManualTag Then hasManualTags = True
        AllTimes.Add(TimeObj.Clone)
    End Sub


    ''' <summary>
    ''' Splits the selected slot's time into the number of laps typed in. Its lap is its cumulative
    ''' time minus the previous slot's. N − 1 manual reads are added at even steps. For example,
    ''' 10:00 to 30:00 split in 3 gives steps of 6:40 and reads at 16:40 and 23:20 after the gun.
    ''' Non-numeric or non-positive input does nothing.
    ''' </summary>
    Private Sub FixTooSlow()
        Dim Part = InputBox("Enter the number of laps this should have been:", "Split Lap", "2")

        If IsNumeric(Part) AndAlso CInt(Part) > 0 Then
            Dim sLaps As Integer = CInt(Part)
            Dim iPos As Integer
            For Each Cp In CheckPoints
                If Cp.CheckpointName = SelectedCheckPoint.CheckpointName Then
                    Exit For
                Else
                    iPos = iPos + 1
                End If
            Next

            Dim tStartTime As TimeSpan
            If iPos = 0 Then
                tStartTime = New TimeSpan(0)
            Else
                tStartTime = CheckPoints.Item(iPos - 1).CummulativeTimespan
            End If


            Dim tLapTime As TimeSpan
            tLapTime = SelectedCheckPoint.CummulativeTimespan - tStartTime
            Dim tTimePerLap As New TimeSpan(tLapTime.Ticks / sLaps)
            iPos = sLaps - 1

            While iPos > 0
                Dim tTime As TimeSpan
                tTime = tStartTime + tTimePerLap

                ' Passes whole minutes and the seconds component, so fractions of a second are
                ' dropped; each CalcTag call replays all reads and the step is logged to
                ' FixedLaps.txt.
                CalcTag(CInt(Math.Floor(tTime.TotalMinutes)), tTime.Seconds)
                LogFixit(SelectedCheckPoint.CheckpointName, tTime)
                tStartTime = tStartTime + tTimePerLap
                iPos = iPos - 1
            End While
        End If
    End Sub


#Region " Interface methods "


    ''' <summary>
    ''' Merge data with RTL_Contestant class - The raw contestant class from the server (DPS).
    ''' </summary>
    ''' <param name="csM"></param>
    ''' <remarks></remarks>
    Public Sub MergeNAW(csM As wsDPS.ContestantObject) 'main screen (DPS)
        ' Copies name, club and category, but not phone, email or state. The index is looked up in
        ' ListDistances before Distance is set. Outside loading, setting Distance re-derives the
        ' index from Distances.Items and rebuilds the slots. The extra data is replaced.
        FirstName = csM.FirstName
        LastName = csM.LastName
        MiddelName = csM.MiddelName
        Affiliation = csM.Affiliation
        Categorie = csM.Category

        If Distance <> csM.Distance Then
            Dim iPos As Integer = 0
            For Each D In MyData.ListDistances
                If D = csM.Distance Then
                    DistanceIndex = iPos
                    Exit For
                End If
                iPos = iPos + 1
            Next
            Distance = csM.Distance
        End If

        If ExtraData Is Nothing Then
            ExtraData = New ObservableCollection(Of mKeyPair)
        Else
            ExtraData.Clear()
        End If
        For Each S In csM.ExtraData
            ExtraData.Add(New mKeyPair(S.KeyName, S.KeyValue))
        Next

    End Sub

    ''' <summary>
    ''' Like the server overload, but also copies phone, email and state. The State setter may push
    ''' a result to the server.
    ''' </summary>
    Public Sub MergeNAW(csM As mContestantObject)
        FirstName = csM.FirstName
        LastName = csM.LastName
        MiddelName = csM.MiddelName
        Affiliation = csM.Affiliation
        Categorie = csM.Categorie
        Phone = csM.Phone
        Email = csM.Email
        State = csM.State

        If Distance <> csM.Distance Then
            Dim iPos As Integer = 0
            For Each D In MyData.ListDistances
                If D = csM.Distance Then
                    DistanceIndex = iPos
                    Exit For
                End If
                iPos = iPos + 1
            Next
            Distance = csM.Distance
        End If

        ExtraData.Clear()
        For Each S In csM.ExtraData
            ExtraData.Add(New mKeyPair(S.KeyName, S.KeyValue))
        Next

    End Sub

    ''' <summary>
    ''' Returns True when any field differs from the edited copy. It also registers new names: an
    ''' unknown affiliation, category or distance name joins MyData's lists. An unknown distance
    ''' also gets a new Inactive distance with one contestant. So calling it can change shared data
    ''' even when it returns False for other fields.
    ''' </summary>
    Public Function NeedMergeNAW(csM As mContestantObject) As Boolean 'manual edit
        Dim bOut As Boolean = False
        If FirstName <> csM.FirstName Then bOut = True
        If LastName <> csM.LastName Then bOut = True
        If MiddelName <> csM.MiddelName Then bOut = True
        If LapCorrection <> csM.LapCorrection Then bOut = True
        If State <> csM.State Then bOut = True
        If Email <> csM.Email Then bOut = True
        If Phone <> csM.Phone Then bOut = True

        Dim FoundCat As Boolean
        Dim lPos As Integer

        'Affiliation
        If Affiliation <> "-" Or csM.Affiliation <> "" Then
            If Affiliation <> csM.Affiliation Then

                FoundCat = False
                lPos = 0
                For Each S In MyData.ListAffiliations
                    If S = csM.Affiliation Then
                        FoundCat = True
                        Exit For
                    End If
                    lPos = lPos + 1
                Next

                If FoundCat = False Then
                    MyData.ListAffiliations.Add(csM.Affiliation)
                End If

                bOut = True
            End If
        End If


        'Category
        If Categorie <> "-" Or csM.Categorie <> "" Then
            If Categorie <> csM.Categorie Then

                FoundCat = False
                lPos = 0
                For Each S In MyData.ListCategories
                    If S = csM.Categorie Then
                        FoundCat = True
                        Exit For
                    End If
                    lPos = lPos + 1
                Next

                If FoundCat = False Then
                    MyData.ListCategories.Add(csM.Categorie)
                End If

                bOut = True
            End If
        End If

        'Distance
        If Distance <> csM.Distance Then
            ' An empty distance on the edited copy is never treated as a change.
            If csM.Distance <> "" Then
                FoundCat = False
                lPos = 0
                For Each S In MyData.ListDistances
                    If S = csM.Distance Then
                        FoundCat = True
                        Exit For
                    End If
                    lPos = lPos + 1
                Next

                If FoundCat = False Then
                    MyData.ListDistances.Add(csM.Distance)
                End If

                'Distance
                FoundCat = False
                lPos = 0
                For Each S In MyData.Distances.Items
                    If S.DistanceName = csM.Distance Then
                        FoundCat = True
                        Exit For
                    End If
                    lPos = lPos + 1
                Next

                If FoundCat = False Then
                    Dim MyD As New mDistanceObject(MyData)
                    MyD.DistanceName = csM.Distance
                    MyD.NoContestants = 1
                    MyD.Status = DistanceState.Inactive
                    MyData.Distances.Items.Add(MyD)
                End If

                bOut = True
            End If
        End If

        'Extra
        If ExtraData.Count <> csM.ExtraData.Count Then
            bOut = True
        End If
        ' Extra data is compared by position; a count mismatch is already True, and an index
        ' beyond the other list throws, which also yields True.
        Try
            Dim iPos As Integer = 0
            For Each KP In ExtraData
                If KP.KeyName <> csM.ExtraData.Item(iPos).KeyName Then
                    bOut = True
                    Exit For
                End If
                If KP.KeyValue <> csM.ExtraData.Item(iPos).KeyValue Then
                    bOut = True
                    Exit For
                End If
                iPos = iPos + 1
            Next
        Catch ex As Exception
            bOut = True
        End Try
        Return bOut
    End Function

    ''' <summary>
    ''' Appends pairs without clearing: entries split on '^', key and value on '#'. For example,
    ''' "Club#Red^Size#M" adds two pairs. An entry without '#' throws IndexOutOfRangeException, and
    ''' text beyond a second '#' is ignored.
    ''' </summary>
    Public Sub ParseExtraData(sIn As String)
        If Trim(sIn) <> "" Then
            Dim Details() As String = sIn.Split("^")

            For Each d In Details
                Dim DD() As String = d.Split("#")
                ExtraData.Add(New mKeyPair(DD(0), DD(1)))
            Next
        End If
    End Sub

    ''' <summary>
    ''' When only one of first or last name is set, it is returned alone and the middle name is
    ''' dropped. Otherwise the type picks the order. For example, Ann, B, Lee gives "Ann B Lee" or
    ''' "Lee, Ann B".
    ''' </summary>
    Private Function MakeFullName(NameType As FullnameTypes) As String
        Dim sFullName As String = ""
        If FirstName = "" Then
            sFullName = LastName
        ElseIf LastName = "" Then
            sFullName = FirstName
        Else
            Select Case NameType
                Case FullnameTypes.FirstnameThenLastname
                    sFullName = Trim(Trim(FirstName & " " & MiddelName) & " " & LastName)
                Case FullnameTypes.LastnameCommaFirstname
                    sFullName = (LastName & ", " & Trim(FirstName & " " & MiddelName))
                Case Else
                    sFullName = Trim(Trim(FirstName & " " & MiddelName) & " " & LastName)
            End Select
        End If
        Return sFullName
    End Function

    ''' <summary>
    ''' Builds a ';' row with eleven fixed fields, from bib to Result, with speed written as
    ''' "&lt;AvtSpeed&gt; km/h". With ExpandedQuickExport, extra values follow, padded with empty
    ''' fields up to NoKeys. Then comes one field per slot: its Result or empty. For example, two
    ''' extra values with NoKeys 4 add two values and two empty fields.
    ''' </summary>
    Public Function ToQuickExportString(Optional NoKeys As Integer = 0)
        Dim sOut As String = ""
        sOut = BibNumber & ";" & FullName & ";" & Distance & ";" & Affiliation & ";" & Categorie & ";" & LapCount & ";" & LapCorrection & ";" & TotalDistanceInt & ";" & AvtSpeed & " km/h" & ";" & GunResult & ";" & Result
        If MyData.Settings.ExpandedQuickExport Then
            Dim pos As Integer = 0
            Try
                For Each d In ExtraData
                    sOut = sOut & ";" & d.KeyValue
                    pos = pos + 1
                Next
            Catch ex As Exception

            End Try
            While pos < NoKeys
                sOut = sOut & ";"
                pos = pos + 1
            End While
        End If
        For Each T In CheckPoints
            If T.ResultTimespan.Ticks > 0 Then
                sOut = sOut & ";" & T.Result
            Else
                sOut = sOut & ";"
            End If
        Next
        Return sOut
    End Function

    ''' <summary>
    ''' Builds a comma row: upper-case full name, bib, and upper-case distance with "KM" removed in
    ''' any case. Next come the last checkpoint name treated the same way, except "Start", and then
    ''' LastTime plus one second. For example, 1:02:03.4 becomes "01:02:04".
    ''' </summary>
    Public Function ToVodafoneExportString() As String
        Dim sOut As String = FullName.ToUpper & "," & BibNumber & "," & Replace(Distance.ToUpper, "KM", "", , , CompareMethod.Text) & ","

        If LastLapName <> "Start" Then

            sOut = sOut & Replace(LastLapName.ToUpper, "KM", "", , , CompareMethod.Text)


        End If
        sOut = sOut & ","
        If LastTime.Ticks > 0 Then

            If LastLapName <> "Start" Then
                Dim tLast As TimeSpan = LastTime.Add(New TimeSpan(0, 0, 1))
                sOut = sOut & Make2(tLast.Hours) & ":" & Make2(tLast.Minutes) & ":" & Make2(tLast.Seconds)
            End If
        End If

        Return sOut
    End Function
    ''' <summary>
    ''' Ten leading semicolons place AvtSpeed in the eleventh field, followed by each slot's
    ''' LapSpeed or an empty field; the same row is written twice, separated by a newline.
    ''' </summary>
    Public Function ToQuickExportStringSpeed()
        Dim sOut As String = ""
        sOut = ";;;;;;;;;;" & AvtSpeed
        For Each T In CheckPoints
            If T.ResultTimespan.Ticks > 0 Then
                sOut = sOut & ";" & T.LapSpeed
            Else
                sOut = sOut & ";"
            End If
        Next

        sOut = sOut & vbNewLine & ";;;;;;;;;;" & AvtSpeed
        For Each T In CheckPoints
            If T.ResultTimespan.Ticks > 0 Then
                sOut = sOut & ";" & T.LapSpeed
            Else
                sOut = sOut & ";"
            End If
        Next

        Return sOut
    End Function

    ''' <summary>
    ''' Builds the server object. Each slot sends both its cumulative and lap values, and
    ''' CheckpointResult holds whichever LapType selects. The full name follows FullNameAs through
    ''' MakeFullName. ExtraData is sent as an empty array.
    ''' </summary>
    Public Function ToDPSObject(Optional LapType As LapTypes = LapTypes.Cumulative, Optional FullNameAs As FullnameTypes = FullnameTypes.FirstnameThenLastname) As wsDPS.ContestantObject
        Dim MyC As New wsDPS.ContestantObject
        MyC.Affiliation = Affiliation
        MyC.BibNumber = BibNumber
        MyC.Category = Categorie


        Dim lCheck As New List(Of wsDPS.CheckpointObject)
        For Each cp In CheckPoints
            Dim cpOut As New wsDPS.CheckpointObject
            cpOut.CheckpointName = cp.CheckpointName
            If LapType = LapTypes.Cumulative Then
                cpOut.CheckpointResult = cp.CummulativeString
            Else
                cpOut.CheckpointResult = cp.LapTimeString
            End If

            cpOut.CummulativeString = cp.CummulativeString
            cpOut.CummulativeTimespan = cp.CummulativeTimespan
            cpOut.LapTimespan = cp.LapTimespan
            cpOut.LapTimeString = cp.LapTimeString
            lCheck.Add(cpOut)
        Next

        MyC.ContestantState = State.ToString
        MyC.Checkpoints = lCheck.ToArray
        MyC.Distance = Distance
        MyC.FirstName = FirstName
        MyC.FullName = MakeFullName(FullNameAs)
        MyC.GunResult = GunResult
        MyC.Email = Email
        MyC.PhoneNo = Phone
        MyC.LastCheckpointName = LastLapName
        MyC.LastCheckpointTime = LastTimeString
        MyC.LastName = LastName
        MyC.MatResult = Result
        MyC.MiddelName = MiddelName
        MyC.TotalDistance = TotalDistanceInt
        MyC.TotalDistanceString = TotalDistance
        Dim lKeys As New List(Of wsDPS.KeyPairObject)
        MyC.ExtraData = lKeys.ToArray
        Return MyC
    End Function

    ''' <summary>
    ''' Does nothing during a replay. Otherwise it sends a clone with the lap and result flags set,
    ''' so the sent object has its own collections and later changes here do not alter it.
    ''' </summary>
    Public Sub UpdateDCC(bUpdateLap As Boolean, bUpdateResult As Boolean, Optional ForceSend As Boolean = False)
        If FLAG_RECALC Then Exit Sub
        Dim tmpObj = Me.Clone
        tmpObj.DataServerUpdateFinalResult = bUpdateResult
        tmpObj.DataServerUpdateLapResult = bUpdateLap
        MyData.UpdateToGALMEREX(tmpObj, False, ForceSend)
    End Sub
#End Region
    ''' <summary>
    ''' Dates from today show only "HH:mm:ss"; other days are prefixed with the short date. NoDigits
    ''' 1 or 2 appends tenths or hundredths. For example, 14:03:07.456 with 2 digits gives
    ''' "14:03:07.45".
    ''' </summary>
    Private Function FormatDates(DateIn As DateTime) As String
        Dim sOut As String = ""
        If DateIn.Day = Now.Day And DateIn.Month = Now.Month And DateIn.Year = Now.Year Then 'today
            sOut = Format(DateIn, "HH:mm:ss")
        Else 'some other day
            sOut = Format(DateIn, "d") & " " & Format(DateIn, "HH:mm:ss")
        End If


        Select Case MyData.Settings.NoDigits
            Case 1
                sOut = sOut & "." & Format(DateIn, "%f")
            Case 2
                sOut = sOut & "." & Format(DateIn, "%ff")
        End Select

        Return sOut
    End Function

    ''' <summary>
    ''' Tag time text is yyMMddHHmmss followed by two lowercase hex digits of the hundredths, as
    ''' mBaseTag reads them. Examples: 345 ms uses 34, written "22"; 45 ms uses 4, written "04"; 7
    ''' ms is written "00".
    ''' </summary>
    Private Function ConvertDateToTagString(MyDate As DateTime) As String
        Dim iMsCalc As Integer = MyDate.Millisecond \ 10
        Dim sMs As String = iMsCalc.ToString("X").ToLower
        If Len(sMs) < 2 Then sMs = "0" & sMs
        Return Format(MyDate, "yyMMddHHmmss") & sMs
    End Function

    ''' <summary>
    ''' Left-pads a single character with "0", e.g. 7 becomes "07"; longer text is returned
    ''' unchanged.
    ''' </summary>
    Private Function Make2(sIn As String) As String
        If Len(sIn) < 2 Then
            Return "0" & sIn
        Else
            Return sIn
        End If
    End Function


    ''' <summary>
    ''' Removes every Corr slot except one at index 0. It then inserts one Corr slot per unit of
    ''' LapCorrection, each just before the final slot. The descending loop leaves them in
    ''' descending order: a correction of 2 or -2 gives Corr2, Corr1, then the final slot. Outside
    ''' loading and replay it then replays all reads.
    ''' </summary>
    Private Sub CheckExtraCheckpoint()
        For i = CheckPoints.Count - 1 To 1 Step -1
            If CheckPoints.Item(i).isExtraCheckppoint Then CheckPoints.RemoveAt(i)
        Next

        Try
            ' With no slots, the insert position is -1 and throws; the exception is swallowed and
            ' no Corr slot is added.
            For index = Math.Abs(LapCorrection) To 1 Step -1
                Dim xTmp As New mCheckpointTimeObject(Me, "Corr" & index, CheckPointType.Checkpoint)
                xTmp.isExtraCheckppoint = True
                CheckPoints.Insert(CheckPoints.Count - 1, xTmp)
            Next
        Catch ex As Exception

        End Try

        If MyData.FLAG_ISLOADING = False And FLAG_RECALC = False Then
            SortTimesAndRecalc()

        End If

    End Sub

    ''' <summary>
    ''' Orders tags by TagTime, with Nothing sorting before any tag and two Nothing values equal.
    ''' </summary>
    Private Shared Function CompareTagObjectsByTagTime(x As mBaseTag, y As mBaseTag) As Integer

        If x Is Nothing Then

            If y Is Nothing Then
                ' If x is null and y is null, they're
                ' equal. 
                Return 0
            Else
                ' If x is null and y is not null, y
                ' is greater
                Return -1
            End If
        Else
            ' If x is not null and y is null, x is greater
            If y Is Nothing Then
                Return 1
            Else
                ' If neither x nor y is null, compare their times
                Return x.TagTime.CompareTo(y.TagTime)
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds a manual read at gun time plus the given minutes and seconds for this bib's tag ID
    ''' from MyData.TagMap. It may force the read to a named checkpoint. The read is added to
    ''' AllTimes and replayed. It is also handed to the tag handler when a reader is connected;
    ''' otherwise a message is shown. Without a tag ID only a message is shown.
    ''' </summary>
    Private Sub CalcTag(SelectedMinutes As Integer, SelectedSeconds As Integer, Optional AddToCheckpoint As String = "")
        Dim tmpTagTime As DateTime
        tmpTagTime = GunStartTime.AddMinutes(SelectedMinutes).AddSeconds(SelectedSeconds)

        Dim TagString As String = ""
        For Each T In MyData.TagMap.Items
            If T.BibNumber = BibNumber Then
                TagString = T.TagIDString
                Exit For
            End If
        Next
        If TagString <> "" Then
            ' Puts the tag ID at the first '@' of the template and the tag time text at the first
            ' '#', as in MakeFakeTag.
            Dim sIn As String = "aa99@qqqq#qq"
            sIn = Replace(sIn, "@", TagString, , 1, CompareMethod.Text)
            sIn = Replace(sIn, "#", ConvertDateToTagString(tmpTagTime), , 1, CompareMethod.Text)

            'allows the lap to be foreced to a certain checkpoint.
            Dim NewTag As DalleNix.Common.mBaseTag
            If AddToCheckpoint <> "" Then
                NewTag = New DalleNix.Common.mBaseTag(sIn, AddToCheckpoint)
            Else
                NewTag = New DalleNix.Common.mBaseTag(sIn)
            End If


            Dim NewManualTag As New mBaseTag(NewTag) With {.IsManualTag = True}
            AllTimes.Add(NewManualTag)

            SortTimesAndRecalc()
            If MyData.NewiPicos.Count > 0 Then
                MyData.TagHandler.AddManualTag(NewTag)
            Else
                MsgBox(MyData.GetResource("prmptRequireiPico", ""))
            End If
        Else
            MsgBox(MyData.GetResource("lblUnableToLocTagID", ""))
        End If

    End Sub

    ''' <summary>
    ''' Appends "bib;name;checkpoint;time" to FixedLaps.txt in the event folder, writing a header
    ''' line first when the file does not exist; TimeSpan text looks like "00:16:40". Write failures
    ''' are logged, not thrown.
    ''' </summary>
    Private Sub LogFixit(Checkpoint As String, InsertedTime As TimeSpan)
        Dim path As String = MyData.Settings.EventFolder & "\FixedLaps.txt"
        Dim sOut As String = ""
        If Not File.Exists(path) Then sOut = "Bib;Name;Checkpoint;Time" & vbNewLine

        sOut = sOut & BibNumber & ";" & FullName & ";" & Checkpoint & ";" & InsertedTime.ToString

        Try
            Using sw As StreamWriter = New StreamWriter(path, True)
                sw.WriteLine(sOut)
                sw.Flush()
                sw.Close()

            End Using
        Catch ex As Exception
            MyData.LogIt("Unable to save LogFixit log.", ex.Message, MessageState.NormalError)

        End Try
    End Sub


#Region " Commands "

    ''' <summary>
    ''' The command properties below are created by WireUp in the constructors that take MyData; the
    ''' parameterless constructor leaves them Nothing.
    ''' </summary>
    Private _DoUpdateToWeb As DoUpdateToWebCommand
    <XmlIgnore> Public Property DoUpdateToWeb As DoUpdateToWebCommand
        Get
            Return _DoUpdateToWeb
        End Get
        Set(value As DoUpdateToWebCommand)
            _DoUpdateToWeb = value
        End Set
    End Property
    Private _DoClose As DoCloseCommand
    <XmlIgnore> Public Property DoClose As DoCloseCommand
        Get
            Return _DoClose
        End Get
        Set(value As DoCloseCommand)
            _DoClose = value
        End Set
    End Property
    Private _DoAddTime As DoAddTimeCommand
    <XmlIgnore> Public Property DoAddTime As DoAddTimeCommand
        Get
            Return _DoAddTime
        End Get
        Set(value As DoAddTimeCommand)
            _DoAddTime = value
        End Set
    End Property
    Private _DoSaveContestant As DoSaveContestantCommand
    <XmlIgnore> Public Property DoSaveContestant As DoSaveContestantCommand
        Get
            Return _DoSaveContestant
        End Get
        Set(value As DoSaveContestantCommand)
            _DoSaveContestant = value
        End Set
    End Property

    Private _DoCopyFromAllTimes As DoCopyFromAllTimesCommand
    <XmlIgnore> Public Property DoCopyFromAllTimes As DoCopyFromAllTimesCommand
        Get
            Return _DoCopyFromAllTimes
        End Get
        Set(value As DoCopyFromAllTimesCommand)
            _DoCopyFromAllTimes = value
        End Set
    End Property

    Private _DoFixTooSlow As DoFixTooSlowCommand
    <XmlIgnore> Public Property DoFixTooSlow As DoFixTooSlowCommand
        Get
            Return _DoFixTooSlow
        End Get
        Set(value As DoFixTooSlowCommand)
            _DoFixTooSlow = value
        End Set
    End Property

    Private _DoSetState As DoSetStateCommand
    <XmlIgnore> Public Property DoSetState As DoSetStateCommand
        Get
            Return _DoSetState
        End Get
        Set(value As DoSetStateCommand)
            _DoSetState = value
        End Set
    End Property

    Private Sub WireUp()
        DoUpdateToWeb = New DoUpdateToWebCommand(Me)
        DoClose = New DoCloseCommand(Me)
        DoAddTime = New DoAddTimeCommand(Me)
        DoSaveContestant = New DoSaveContestantCommand(Me)
        DoCopyFromAllTimes = New DoCopyFromAllTimesCommand(Me)
        DoFixTooSlow = New DoFixTooSlowCommand(Me)
        DoSetState = New DoSetStateCommand(Me)
    End Sub

    ''' <summary>
    ''' Starts at 50, the collapsed width set by EditContestandExpanded.
    ''' </summary>
    Private _ExpandedWidth As Integer = 50

    ''' <summary>
    ''' Toggles this contestant's panel and mirrors the state onto MyData. It notifies
    ''' ManualTagsViewVisibility, which depends on the expansion. Any value other than Collapsed,
    ''' including Hidden, collapses the panel.
    ''' </summary>
    Public Sub DoExandCollapseExecute()
        If EditContestandExpanded = Visibility.Collapsed Then
            EditContestandExpanded = Visibility.Visible
            MyData.EditContestandExpanded = Visibility.Visible

        Else
            EditContestandExpanded = Visibility.Collapsed
            MyData.EditContestandExpanded = Visibility.Collapsed
        End If
        OnPropertyChanged("ManualTagsViewVisibility")


    End Sub

    <XmlIgnore> Public Property ExpandedWidth As Integer
        Get
            Return _ExpandedWidth
        End Get
        Set(value As Integer)
            _ExpandedWidth = value
            OnPropertyChanged("ExpandedWidth")
        End Set
    End Property

#End Region 'Commands

    <XmlIgnore> Public Property GridIcon As String
        Get
            Return _GridIcon
        End Get
        Set(value As String)
            _GridIcon = value
            OnPropertyChanged("GridIcon")
        End Set
    End Property

    <XmlIgnore> Public ReadOnly Property ManualTagsVisibility As Visibility
        Get
            If hasManualTags Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    ''' <summary>
    ''' Visible only when the contestant has manual reads and the panel is expanded;
    ''' ManualTagsVisibility above needs only the manual reads.
    ''' </summary>
    <XmlIgnore> Public ReadOnly Property ManualTagsViewVisibility As Visibility
        Get
            If hasManualTags And EditContestandExpanded = Visibility.Visible Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If

        End Get
    End Property

    ''' <summary>
    ''' Leaves MyData and all commands Nothing; members that read MyData fail until it is set.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub New(MyDF As vmMainWindow)
        _MyData = MyDF
        WireUp()
    End Sub

    ''' <summary>
    ''' Writes backing fields directly so construction triggers none of the setters' side effects:
    ''' no slot rebuild from Distance, no server push from State, no autosave from LapCorrection.
    ''' Reads are rebuilt from their original text and checkpoint, and slots and extra data are
    ''' copied item by item.
    ''' </summary>
    Public Sub New(ByVal MyDF As vmMainWindow,
                   ByVal iBibNo As Integer,
                   ByVal sFirstName As String,
                   ByVal sMiddleName As String,
                   ByVal sLastName As String,
                   ByVal sAffiliation As String,
                   ByVal sCategory As String,
                   ByVal sDistance As String,
                   ByVal sExtraData As ObservableCollection(Of mKeyPair),
                   ByVal iDistanceIndex As Integer,
                   ByVal tGunStartTime As DateTime,
                   ByVal tStartTime As DateTime,
                   ByVal tFinishTime As DateTime,
                   ByVal tsGunResult As TimeSpan,
                   ByVal tsResult As TimeSpan,
                   ByVal sGunResult As String,
                   ByVal sResult As String,
 ByVal csCheckPoints As ObservableCollection(Of mCheckpointTimeObject),
 ByVal sGridIcon As String,
 ByVal sIcon As String,
 ByVal bHasStarted As Boolean,
 ByVal bHasGunTime As Boolean,
 ByVal iSortHelper As Integer,
                   ByVal csAllTimes As ObservableCollection(Of mBaseTag),
                   ByVal iLapCorrection As Integer,
                   ByVal sPhone As String,
                   ByVal sEmail As String,
                   ByVal csState As ContestantState)
        _MyData = MyDF
        WireUp()
        _BibNumber = iBibNo
        _FirstName = sFirstName
        _LastName = sLastName
        _MiddelName = sMiddleName
        _Affiliation = sAffiliation
        _Categorie = sCategory
        _Distance = sDistance
        _State = csState

        _DistanceIndex = iDistanceIndex
        _GunStartTime = tGunStartTime
        _StartTime = tStartTime
        _FinishTime = tFinishTime
        _GunResultTimespan = tsGunResult
        _ResultTimespan = tsResult
        _GunResult = sGunResult
        _Result = sResult
        GridIcon = sGridIcon
        Icon = sIcon
        _HasStarted = bHasStarted
        _HasGunTime = bHasGunTime
        _SortHelper = iSortHelper
        _LapCorrection = iLapCorrection
        _Email = sEmail
        _Phone = sPhone

        _AllTimes.Clear()
        For Each Tt In csAllTimes
            AllTimes.Add(New mBaseTag(Tt.OriginalTag, Tt.Checkpoint))
        Next

        _ExtraData.Clear()
        For Each kP In sExtraData
            ExtraData.Add(New mKeyPair(kP.KeyName, kP.KeyValue))

        Next
        _CheckPoints.Clear()
        For Each C In csCheckPoints
            CheckPoints.Add(C.Clone)
        Next

        ' The fastest lap is reset here; Clone sets it again in its With block.
        FastestLapTimespan = New TimeSpan(0)
        HasDistanceChanged = False
    End Sub
    ''' <summary>
    ''' Copies fastest lap values after construction, because the constructor zeroes them.
    ''' HasFinished, FLAG_RECALC and CountedSlots are not copied, so the clone starts with defaults
    ''' for these.
    ''' </summary>
    Public Function Clone() As mContestantObject
        Return New mContestantObject(MyData, BibNumber, FirstName, MiddelName, LastName, Affiliation, Categorie, Distance, ExtraData, DistanceIndex, GunStartTime, StartTime, FinishTime, GunResultTimespan, ResultTimespan, GunResult, Result, CheckPoints, GridIcon, Icon, HasStarted, HasGunTime, SortHelper, AllTimes, LapCorrection, Phone, Email, State) With {.FastestLapTimespan = FastestLapTimespan, .FastestLapName = FastestLapName}
    End Function

    ''' <summary>
    ''' Builds the library contestant. The lap distance comes from the current distance entry, and
    ''' only slots that are not Start slots are copied, each with name, result text and timespan.
    ''' </summary>
    Public Function ToLibObject() As DalleNix.Common.mContestantObject
        Dim tmpC As New DalleNix.Common.mContestantObject
        tmpC.Affiliation = Affiliation
        tmpC.BibNumber = BibNumber
        tmpC.LapCorrection = LapCorrection
        tmpC.Categorie = Categorie
        tmpC.Distance = Distance
        tmpC.FirstName = FirstName
        tmpC.GunResult = GunResult
        tmpC.GunResultTimespan = GunResultTimespan
        tmpC.LastName = LastName
        tmpC.MiddelName = MiddelName
        tmpC.Result = Result
        tmpC.ResultTimespan = ResultTimespan
        tmpC.LapDistance = MyData.Distances.Items(DistanceIndex).LapDistance
        For Each cP In CheckPoints
            If cP.Type <> CheckPointType.Start Then
                tmpC.Checkpoints.Add(New DalleNix.Common.mCheckpointObject(cP.CheckpointName, cP.Result, cP.ResultTimespan))
            End If
        Next

        Return tmpC
    End Function

#Region " debug "
    ''' <summary>
    ''' Bib and full name, e.g. "12 Ann Lee".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return (BibNumber & " " & FullName)
    End Function
#End Region

End Class

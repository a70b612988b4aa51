' Checks contestants on a background thread and marks those still in the Normal state as DNS, DNF
' or DQ, using the enabled flags and limited to one distance or to "All". SetDistances fills the
' distance choices. Choosing a distance rebuilds CheckpointList through SetCheckpoints, and that
' list supplies the checkpoint used by the DQ rule. DoPostProcess resets the counters and starts
' the worker thread. The worker sends each state change, each counter update and the final cleanup
' to the application dispatcher with Invoke, so it waits for each one to run before continuing.
' Contestants are addressed by their position in MyData.Contestants.Items, so the worker depends
' on that list keeping its order and size during a run.
Imports obroLor.mBase

Partial Public Class vmPostProcessing
    Inherits mBase

#Region "Properties"

    'Pointer to the maindata
    Private _MyData As vmMainWindow
    ''' <summary>
    ''' Shared main view model that supplies Distances, Contestants and Settings. The constructor
    ''' assigns it before SetDistances runs, because SetCheckpoints reads MyData.Distances.
    ''' </summary>
    Public Property MyData As vmMainWindow
        Get
            Return _MyData
        End Get
        Set(value As vmMainWindow)
            _MyData = value
        End Set
    End Property

    'Postprocessing thread
    Private ThreadPostProc As Threading.Thread

    'The actions that needs to be done
    Private _PostProcDoDQ As Boolean = False
    ''' <summary>
    ''' The three actions are checked in a fixed order per contestant: DNS first, then DNF only if
    ''' DNS was not applied, then DQ only if neither was applied.
    ''' </summary>
    Public Property PostProcDoDQ As Boolean
        Get
            Return _PostProcDoDQ
        End Get
        Set(value As Boolean)
            _PostProcDoDQ = value
            OnPropertyChanged("PostProcDoDQ")
        End Set
    End Property

    Private _PostProcDoDNS As Boolean = False
    Public Property PostProcDoDNS As Boolean
        Get
            Return _PostProcDoDNS
        End Get
        Set(value As Boolean)
            _PostProcDoDNS = value
            OnPropertyChanged("PostProcDoDNS")
        End Set
    End Property

    Private _PostProcDoDNF As Boolean = False
    Public Property PostProcDoDNF As Boolean
        Get
            Return _PostProcDoDNF
        End Get
        Set(value As Boolean)
            _PostProcDoDNF = value
            OnPropertyChanged("PostProcDoDNF")
        End Set
    End Property

    'Process counting
    Private _PostProcCountCurrent As Integer
    ''' <summary>
    ''' The worker adds to this in batches of up to 100. Every contestant counts, including the ones
    ''' it skips, so at the end this equals PostProcCountTotal.
    ''' </summary>
    Public Property PostProcCountCurrent As Integer
        Get
            Return _PostProcCountCurrent
        End Get
        Set(value As Integer)
            _PostProcCountCurrent = value
            OnPropertyChanged("PostProcCountCurrent")
        End Set
    End Property

    Private _PostProcCountTotal As Integer
    ''' <summary>
    ''' Taken from the full contestant count when a run starts, not from the filtered subset.
    ''' </summary>
    Public Property PostProcCountTotal As Integer
        Get
            Return _PostProcCountTotal
        End Get
        Set(value As Integer)
            _PostProcCountTotal = value
            OnPropertyChanged("PostProcCountTotal")
        End Set
    End Property

    Private _PostProcCountDNF As Integer
    ''' <summary>
    ''' This and the DNS and DQ counters are only incremented inside PostProcSetState, on the
    ''' dispatcher thread.
    ''' </summary>
    Public Property PostProcCountDNF As Integer
        Get
            Return _PostProcCountDNF
        End Get
        Set(value As Integer)
            _PostProcCountDNF = value
            OnPropertyChanged("PostProcCountDNF")
        End Set
    End Property

    Private _PostProcCountDNS As Integer
    Public Property PostProcCountDNS As Integer
        Get
            Return _PostProcCountDNS
        End Get
        Set(value As Integer)
            _PostProcCountDNS = value
            OnPropertyChanged("PostProcCountDNS")
        End Set
    End Property

    Private _PostProcCountDQ As Integer
    Public Property PostProcCountDQ As Integer
        Get
            Return _PostProcCountDQ
        End Get
        Set(value As Integer)
            _PostProcCountDQ = value
            OnPropertyChanged("PostProcCountDQ")
        End Set
    End Property

    Private _PostProcIsRunning As Boolean = False
    ''' <summary>
    ''' Set True before the thread starts and cleared either on the dispatcher in PostProcThreadEnd
    ''' or when Start throws. DoPostProcess will not start a second run while it is True.
    ''' </summary>
    Public Property PostProcIsRunning As Boolean
        Get
            Return _PostProcIsRunning
        End Get
        Set(value As Boolean)
            _PostProcIsRunning = value
            OnPropertyChanged("PostProcIsRunning")
        End Set
    End Property

    'The list with distances
    Private _PostProcDistances As New ObjectModel.ObservableCollection(Of String)
    ''' <summary>
    ''' SetDistances fills this with "All" at index 0, followed by each distance name in order.
    ''' </summary>
    Public Property PostProcDistances As ObjectModel.ObservableCollection(Of String)
        Get
            Return _PostProcDistances
        End Get
        Set(value As ObjectModel.ObservableCollection(Of String))
            _PostProcDistances = value
            OnPropertyChanged("PostProcDistances")
        End Set
    End Property

    'The selected distance
    Private _PostProcSelectedDistance As String
    Public Property PostProcSelectedDistance As String
        Get
            Return _PostProcSelectedDistance
        End Get
        Set(value As String)
            _PostProcSelectedDistance = value
            OnPropertyChanged("PostProcSelectedDistance")
            ' Setting a distance rebuilds CheckpointList right away and resets SelectedCheckpoint,
            ' so the distance has to be chosen before the checkpoint.
            SetCheckpoints()
        End Set
    End Property

    'The variables needed to compile a list of checkpoints
    Private _DQOnCheckpoint As Boolean = True
    Private _DQOnMissingN As Boolean = False
    Private _MissingNList As New List(Of Integer)
    Private _SelectedMissingN As Integer
    Private _CheckpointList As New ObjectModel.ObservableCollection(Of String)

    ''' <summary>
    ''' Setting either this or DQOnCheckpoint to True clears the other. Setting one to False leaves
    ''' the other alone, so both can be False; the worker then still uses the checkpoint rule,
    ''' because it only tests DQOnMissingN.
    ''' </summary>
    Public Property DQOnMissingN() As Boolean
        Get
            Return _DQOnMissingN
        End Get
        Set(ByVal value As Boolean)
            _DQOnMissingN = value
            OnPropertyChanged("DQOnMissingN")
            If value = True Then DQOnCheckpoint = False
        End Set
    End Property
    Public Property DQOnCheckpoint() As Boolean
        Get
            Return _DQOnCheckpoint
        End Get
        Set(ByVal n As Boolean)
            _DQOnCheckpoint = n
            OnPropertyChanged("DQOnCheckpoint")
            If n = True Then DQOnMissingN = False
        End Set
    End Property
    ''' <summary>
    ''' The constructor fills this with the thresholds 0 to 5.
    ''' </summary>
    Public Property MissingNList() As List(Of Integer)
        Get
            Return _MissingNList
        End Get
        Set(ByVal n As List(Of Integer))
            _MissingNList = n
            OnPropertyChanged("MissingNList")
        End Set
    End Property
    ''' <summary>
    ''' The DQ threshold: a contestant is disqualified when the number of missing checkpoints is
    ''' greater than this. For example, 1 means two missing checkpoints lead to a DQ.
    ''' </summary>
    Public Property SelectedMissingN() As Integer
        Get
            Return _SelectedMissingN
        End Get
        Set(ByVal n As Integer)
            _SelectedMissingN = n
            OnPropertyChanged("SelectedMissingN")
        End Set
    End Property
    Public Property SelectedCheckpoint() As String
        Get
            Return _SelectedCheckpoint
        End Get
        Set(ByVal n As String)
            _SelectedCheckpoint = n
            OnPropertyChanged("SelectedCheckpoint")
        End Set
    End Property
    Private _SelectedCheckpoint As String
    Public Property CheckpointList() As ObjectModel.ObservableCollection(Of String)
        Get
            Return _CheckpointList
        End Get
        Set(ByVal n As ObjectModel.ObservableCollection(Of String))
            _CheckpointList = n
            OnPropertyChanged("CheckpointList")
        End Set
    End Property

#End Region

#Region "Methods"

    'Sets the collection with checkpoints for the selected distance
    Public Sub SetCheckpoints()
        ' Cleared first so that a new distance replaces the old checkpoints instead of adding to
        ' them.
        CheckpointList.Clear()
        ' For "All", names are merged across distances by a linear scan, so each name appears
        ' once, in order of first appearance.
        If PostProcSelectedDistance = "All" Then
            'Fill with all distances
            For Each act As mDistanceObject In MyData.Distances.Items
                For Each cp As mCheckpointObject In act.CheckPoints
                    ' "Start" is left out. The worker judges the start through the DNS check, and
                    ' its missing count also ignores "Start".
                    If cp.CheckpointName <> "Start" Then
                        Dim Found As Boolean = False
                        For Each existing As String In CheckpointList
                            If existing = cp.CheckpointName Then
                                Found = True
                                Exit For
                            End If
                        Next
                        If Found = False Then
                            CheckpointList.Add(cp.CheckpointName)
                        End If
                    End If
                Next
            Next
        Else
            'Fill checkpointlist with the selected distance checkpoints
            For Each act As mDistanceObject In MyData.Distances.Items
                ' Only exact name matches are used. Two distances with the same name would both
                ' add their checkpoints, without removing duplicates.
                If act.DistanceName = PostProcSelectedDistance Then
                    For Each cp As mCheckpointObject In act.CheckPoints
                        If cp.CheckpointName <> "Start" Then
                            CheckpointList.Add(cp.CheckpointName)
                        End If
                    Next
                End If
            Next
        End If
        ' If the list is empty, for example when the distance has only a "Start" checkpoint,
        ' SelectedCheckpoint becomes Nothing.
        If CheckpointList.Count > 0 Then
            SelectedCheckpoint = CheckpointList.Item(0)
        Else
            SelectedCheckpoint = Nothing
        End If
    End Sub

    'Perform the postprocessing
    Public Sub DoPostProcess()
        If PostProcIsRunning = False Then
            'Initialize
            PostProcCountCurrent = 0
            PostProcCountDNF = 0
            PostProcCountDNS = 0
            PostProcCountDQ = 0
            ' The total counts every contestant, including those the worker will skip by state or
            ' distance.
            PostProcCountTotal = MyData.Contestants.Items.Count

            ' Set before Start so that a second request during a run is refused.
            PostProcIsRunning = True
            ThreadPostProc = New Threading.Thread(AddressOf DoPostProcessThreadProc)
            Try
                ThreadPostProc.Start()
            Catch ex As Exception
                MsgBox("Unable to start post processing thread." & vbCrLf & ex.Message)
                PostProcIsRunning = False
            End Try
        Else
            MsgBox("There is already a postprocessing thread running, please be patient.")
        End If
    End Sub
    Private Sub DoPostProcessThreadProc()
        ' Position of the current contestant in Items, which PostProcSetState uses to reach the
        ' same object on the dispatcher. It advances for every contestant, including skipped ones.
        Dim iListIndex As Integer = 0
        Dim iUpdateCounter As Integer = 0
        For Each cont As mContestantObject In MyData.Contestants.Items
            'Only do this if contestant is normal
            If cont.State = ContestantState.Normal And (cont.Distance = PostProcSelectedDistance Or PostProcSelectedDistance = "All") Then
                Dim FlagDone As Boolean = False

                'Checking for DNS
                Dim FlagDoRest As Boolean = False
                ' A DNS needs an unfinished contestant with no start. If CheckPoints(0) is
                ' "Start", the start counts only when its cumulative time is non-zero, and
                ' StartTime is ignored. Otherwise StartTime must be above zero. Reading
                ' CheckPoints(0) assumes each contestant has at least one checkpoint.
                If PostProcDoDNS = True And cont.HasFinished = False Then
                    Dim FlagHasStart As Boolean = False
                    Dim FlagHasStartCoursePoint As Boolean = False
                    If cont.CheckPoints(0).CheckpointName = "Start" Then
                        FlagHasStartCoursePoint = True
                        If cont.CheckPoints(0).CummulativeTimespan.Ticks > 0 Then
                            FlagHasStart = True
                        End If
                    End If
                    If FlagHasStartCoursePoint = False Then
                        'Has no start checkpoint   - find validation on startime
                        If cont.StartTime.Ticks > 0 Then
                            FlagHasStart = True
                        End If
                    End If
                    If FlagHasStart = False Then
                        'There is a problem with your start
                        PostProcSetState(iListIndex, ContestantState.DNS)
                        ' True here means DNS was applied, so the DNF and DQ checks are skipped
                        ' for this contestant.
                        FlagDoRest = True
                    End If
                End If

                'Checking for DNF
                If FlagDoRest = False Then
                    'Mark as DNF
                    If PostProcDoDNF = True And cont.HasFinished = False Then
                        ' With DNF enabled, every unfinished contestant who passed the DNS check
                        ' is marked DNF, so the DQ rules only reach finishers.
                        PostProcSetState(iListIndex, ContestantState.DNF)
                        FlagDone = True
                    End If

                    If FlagDone = False And PostProcDoDQ = True Then
                        If DQOnMissingN Then
                            ' Counts non-Start checkpoints whose cumulative time is zero. For
                            ' example, with two such checkpoints and SelectedMissingN = 1, the
                            ' test 2 > 1 gives a DQ.
                            Dim iMissing As Integer = 0
                            For Each timing As mCheckpointTimeObject In cont.CheckPoints
                                If timing.CheckpointName <> "Start" And timing.CummulativeTimespan.Ticks = 0 Then
                                    iMissing += 1
                                End If
                            Next
                            If iMissing > SelectedMissingN Then
                                'DQ
                                PostProcSetState(iListIndex, ContestantState.DQ)
                            End If
                        Else
                            ' Checkpoint rule: a DQ applies when the checkpoint named
                            ' SelectedCheckpoint has zero cumulative time. The loop stops after
                            ' the first DQ so the state is set only once.
                            For Each timing As mCheckpointTimeObject In cont.CheckPoints
                                If timing.CheckpointName = SelectedCheckpoint Then
                                    If timing.CummulativeTimespan.Ticks = 0 Then
                                        PostProcSetState(iListIndex, ContestantState.DQ)
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    End If
                End If
            End If
            iListIndex += 1
            iUpdateCounter += 1
            ' Progress is sent every 100 contestants to limit the blocking round trips to the
            ' dispatcher.
            If iUpdateCounter = 100 Then
                PostProcUpdateCounter(iUpdateCounter)
                iUpdateCounter = 0
            End If
        Next

        ' Sends the remaining count, which is 0 when the total is an exact multiple of 100.
        PostProcUpdateCounter(iUpdateCounter)
        PostProcThreadEnd()
    End Sub

    'Sets the datagridstate
    Private Sub PostProcSetState(iIndex As Integer, State As ContestantState)
        'Dispatch to main thread
        My.Application.Dispatcher.Invoke(
            Sub()
                ' Runs on the dispatcher thread and locks the contestant object while its state is
                ' written.
                SyncLock MyData.Contestants.Items(iIndex)
                    MyData.Contestants.Items(iIndex).State = State
                End SyncLock

                'Adjust counter
                Select Case State
                    Case ContestantState.DQ
                        PostProcCountDQ += 1
                    Case ContestantState.DNS
                        PostProcCountDNS += 1
                    Case ContestantState.DNF
                        PostProcCountDNF += 1
                End Select

            End Sub,
            Windows.Threading.DispatcherPriority.Normal)
    End Sub

    'Dispatches ending of thread to main thread
    Private Sub PostProcThreadEnd()
        My.Application.Dispatcher.Invoke(
            Sub()
                ' Reset on the dispatcher so that the running flag and the thread reference change
                ' together, as seen by the UI thread.
                ThreadPostProc = Nothing
                PostProcIsRunning = False

                ' Refreshes the contestant search, then writes Contestants.txt to the event folder
                ' when auto-save is on and no load is in progress.
                MyData.Contestants.DoSearch()
                If MyData.FLAG_ISLOADING = False And MyData.Settings.AutoSaveCont = True Then
                    MyData.Contestants.SaveContestants(MyData.Settings.EventFolder & "\Contestants.txt")
                End If
            End Sub,
            Windows.Threading.DispatcherPriority.Normal)
    End Sub

    'Updates the counter
    Private Sub PostProcUpdateCounter(iCount As Integer)
        My.Application.Dispatcher.Invoke(
            Sub()
                ' Runs on the dispatcher thread so that the change notification comes from the UI
                ' thread.
                PostProcCountCurrent += iCount
            End Sub,
            Windows.Threading.DispatcherPriority.Normal)
    End Sub

    'Sets the collection with distances
    Public Sub SetDistances()
        ' Rebuilt from scratch: "All" first, then each distance name.
        PostProcDistances.Clear()
        PostProcDistances.Add("All")
        For Each D As mDistanceObject In MyData.Distances.Items
            PostProcDistances.Add(D.DistanceName)
        Next
        ' Selecting "All" through the property also runs SetCheckpoints.
        PostProcSelectedDistance = PostProcDistances(0)
    End Sub

#End Region

#Region "Commands"

    'DoStartProc
    Private _DoStartProc As DoStartProcCommand
    ''' <summary>
    ''' Command object built in WireUpCommands with a reference to this view model.
    ''' </summary>
    Public Property DoStartProc As DoStartProcCommand
        Get
            Return _DoStartProc
        End Get
        Set(value As DoStartProcCommand)
            _DoStartProc = value
        End Set
    End Property

    'Wirecommands
    Private Sub WireUpCommands()
        DoStartProc = New DoStartProcCommand(Me)

    End Sub

#End Region

    ''' <summary>
    ''' MyData must be assigned before SetDistances, which goes on to read MyData.Distances through
    ''' SetCheckpoints.
    ''' </summary>
    Public Sub New(DF As vmMainWindow)
        MyData = DF
        WireUpCommands()

        _MissingNList.Add(0)
        _MissingNList.Add(1)
        _MissingNList.Add(2)
        _MissingNList.Add(3)
        _MissingNList.Add(4)
        _MissingNList.Add(5)
        OnPropertyChanged("MissingNList")
        ' Starts with a threshold of 0, so by default a single missing checkpoint leads to a DQ
        ' when the missing-count rule is used.
        SelectedMissingN = MissingNList(0)

        'Fill the collection with distances
        SetDistances()
    End Sub
End Class

' Routes timing tags to the race model: each tag is classified as a start tag, a finish tag or an
' unknown tag, and its effect is applied to distances, contestants, the start-time list or the
' unknown-tag list. Tags arrive by three paths: a queue drained by plain threads (NewAddTag), a
' realtime list drained by bgwTagRouter (AddTag, AddTags, AddManualTag), and a file load in which
' bgwFileLoader parses the tag files and hands batches to bgwFileTagRouter. Worker code never
' changes the shared collections directly; every change is marshalled onto the UI thread through
' MyData.MyForm.Dispatcher.Invoke, which blocks the worker until the change is made. The file load
' ends by setting loading flags and asking the contestants to recalculate once the router has
' drained.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports System.IO
Imports System.Collections.Concurrent
Imports DalleNix.Common
Imports System.Windows

Public Class vmTagHandler
    Inherits mBase

    ''' <summary>
    ''' Shared main view model. It supplies settings, distances, contestants, the tag map and the
    ''' form whose Dispatcher carries out every collection update.
    ''' </summary>
    Private MyData As vmMainWindow
    ''' <summary>
    ''' Realtime router. AddTag and AddTags start it, and tmrTagRouterIdle restarts it when tags
    ''' remain.
    ''' </summary>
    Public bgwTagRouter As BackgroundWorker
    ''' <summary>
    ''' One-shot 200 ms retry timer. It restarts bgwTagRouter when a start attempt failed or tags
    ''' arrived after the worker's last check.
    ''' </summary>
    Private tmrTagRouterIdle As System.Windows.Threading.DispatcherTimer

    Private bgwFileLoader As System.ComponentModel.BackgroundWorker
    Private bgwFileTagRouter As System.ComponentModel.BackgroundWorker

    ' debug
    Dim IndexErrorCount As Integer
    ''' <summary>
    ''' IndexErrorCount counts tags whose contestant index could not be resolved.
    ''' IndexErrorCorrected counts the times GetIndexFromCollection found an index; both are used
    ''' only in debug output.
    ''' </summary>
    Dim IndexErrorCorrected As Integer

    'TagLoader
    Dim lParsedTagCount As Long

    ''' <summary>
    ''' Holds clones of the tags queued by NewAddTag. It is used only through Add and the
    ''' non-blocking TryTake, so a consumer thread never waits on it.
    ''' </summary>
    Public IncommmingBuffer As BlockingCollection(Of mBaseTag) = New BlockingCollection(Of mBaseTag)
    ''' <summary>
    ''' Maps a TagID to that tag's position in UnknownTags. It stays valid only while UnknownTags is
    ''' appended to through AddToUnknownTags and never reordered or replaced.
    ''' </summary>
    Public dictUnKnownTags As Dictionary(Of Long, Integer) = New Dictionary(Of Long, Integer)
    ''' <summary>
    ''' Queues a clone and starts a consumer thread when needed. The first thread starts whenever
    ''' none runs; extra threads start only while more than 100 tags are waiting, up to
    ''' Settings.NoThreads. Once several threads run, tags may be routed out of arrival order.
    ''' </summary>
    Public Sub NewAddTag(Tag As mBaseTag)
        IncommmingBuffer.Add(Tag.Clone)
        Dim MaxThreads As Integer = MyData.Settings.NoThreads

        SyncLock ThreadCountLock
            ' The check runs under ThreadCountLock because Threadproc decrements iNoThreads under
            ' the same lock. Example: with NoThreads = 4, two threads running and 150 queued, a
            ' third thread starts; with only 50 queued, none does.
            If iNoThreads = 0 Or (iNoThreads < MaxThreads And IncommmingBuffer.Count > 100) Then
                Dim t As New System.Threading.Thread(AddressOf Threadproc)
                t.Start()
                iNoThreads += 1
                MyData.DebugToFile("TagHandler:Thread Started:" & iNoThreads)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Consumer loop for IncommmingBuffer. The thread exits as soon as the queue is empty.
    ''' </summary>
    Private Sub Threadproc()
        Dim cnt As Integer = 0
        Dim NextTag As mBaseTag = Nothing
        ' TryTake returns False at once when the queue is empty, which ends the loop and the
        ' thread.
        Do While IncommmingBuffer.TryTake(NextTag)
            ' Works on a copy so that clearing the checkpoint below does not touch the queued
            ' object.
            Dim Tag As New mBaseTag(NextTag)
            ' With OverwriteCheckpoint set, the checkpoint from the reader is dropped before
            ' routing.
            If MyData.Settings.OverwriteCheckpoint Then
                Tag.Checkpoint = ""
            End If

            Select Case Tag.TagType

                Case enumTagType.StartTag
                    ' A start tag is first recorded in StartTimes; -2 marks a message that needs
                    ' no target index.
                    SendTagViaDispatcher(New mTagMessage(Tag.Clone, NewTagReceiver.StartTimes, NewTagType.Start, -2))
                    Dim iDistance As Integer = 0
                    ' Each distance still ReadyToStart gets the start, followed by every
                    ' contestant whose Distance matches its name. Both indexes are positions in
                    ' their Items lists, so they are counted on every pass and not only on
                    ' matches.
                    For Each objDist As mDistanceObject In MyData.Distances.Items
                        If objDist.Status = DistanceState.ReadyToStart Then
                            SendTagViaDispatcher(New mTagMessage(Tag.Clone, NewTagReceiver.Distance, NewTagType.Start, iDistance))
                            Dim iContestant As Integer = 0
                            For Each Contestant As mContestantObject In MyData.Contestants.Items
                                If Contestant.Distance = objDist.DistanceName Then
                                    SendTagViaDispatcher(New mTagMessage(Tag.Clone, NewTagReceiver.Contestant, NewTagType.Start, iContestant))
                                End If
                                iContestant += 1
                            Next
                        End If
                        iDistance += 1
                    Next
                Case enumTagType.FinishTag
                    ' A tag may map to several tag-map entries, so one finish tag can reach
                    ' several contestants.
                    Dim ListOfTags As List(Of mTagMapObject) = MyData.TagMap.FindStartNo(Tag.TagID)
                    If ListOfTags.Count > 0 Then
                        For Each oTagMapObject As mTagMapObject In ListOfTags
                            ' A cached index of -1 is resolved through GetIndexFromCollection,
                            ' which may still return -1; SendTagViaDispatcher then retries and
                            ' counts the failure.
                            If oTagMapObject.ContestantIndex = -1 Then
                                ' tag has no valid index , we use the normal way to check, incase we missed a refresh or use more options.
                                SendTagViaDispatcher(New mTagMessage(Tag.Clone, NewTagReceiver.Contestant, NewTagType.Checkpoint, GetIndexFromCollection(Tag)))
                            Else
                                SendTagViaDispatcher(New mTagMessage(Tag.Clone, NewTagReceiver.Contestant, NewTagType.Checkpoint, oTagMapObject.ContestantIndex))
                            End If
                        Next
                    Else
                        ' A TagID with no tag-map entry goes to the unknown-tag list.
                        SendTagViaDispatcher(New mTagMessage(Tag.Clone, NewTagReceiver.UnknownTags, NewTagType.Checkpoint, -2))
                    End If


                Case Else
                    ' Any tag type other than start or finish goes to the unknown tags.
                    SendTagViaDispatcher(New mTagMessage(Tag.Clone, NewTagReceiver.UnknownTags, NewTagType.Start, -2))
            End Select
            cnt += 1

            ' Progress is pushed to the UI in steps of 100 tags to limit Dispatcher calls; the
            ' remainder is sent after the loop.
            If cnt = 100 Then
                UpdatetagParseCounter(100)
                cnt = 0
            End If
            ' The 5 ms pause per tag limits how fast this thread calls into the UI thread.
            System.Threading.Thread.Sleep(5)
        Loop
        UpdatetagParseCounter(cnt)
        SyncLock ThreadCountLock
            iNoThreads -= 1
            ' A tag queued after the loop found the queue empty saw this thread still counted, so
            ' NewAddTag started none; the last thread to leave starts one for it.
            If iNoThreads = 0 And IncommmingBuffer.Count > 0 Then
                Dim t As New System.Threading.Thread(AddressOf Threadproc)
                t.Start()
                iNoThreads += 1
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Batches parsed from tag files. AddTagsFromFile fills it on the UI thread and
    ''' bgwFileTagRouter drains it; both lock on the list itself.
    ''' </summary>
    Public Property WorkLoadFileRouter As New List(Of mBaseTag)

    ''' <summary>
    ''' When True, bgwTagRouter_LoadCompleted clears it and skips the idle-timer restart for that
    ''' run.
    ''' </summary>
    Public RecalcNeeded As Boolean = False
    ''' <summary>
    ''' Set True whenever a realtime tag is queued through AddTag or AddTags.
    ''' </summary>
    Public bbgwLoadWasRun As Boolean = False
    ''' <summary>
    ''' LoadFromTagFile starts a load only while this is False and sets it once the load has
    ''' started; ReloadData clears it, so each event load reads the stored tags once.
    ''' </summary>
    Public bLoadWasDone As Boolean = False

    ' only used by SendTag (realtime tag)
    Public Sub AddTags(Tags As List(Of mBaseTag))
        ' Tags are appended under the list's own lock, the same lock bgwTagRouter_DoWork takes
        ' when it takes its snapshot.
        bbgwLoadWasRun = True
        If Tags.Count > 0 Then
            SyncLock WorkLoadRouter
                WorkLoadRouter.AddRange(Tags)
            End SyncLock
            ' The timer is stopped before the worker starts, because the worker drains the whole
            ' list anyway.
            If Not bgwTagRouter.IsBusy Then
                If tmrTagRouterIdle.IsEnabled Then
                    tmrTagRouterIdle.Stop()
                End If
                Try
                    If Not bgwTagRouter.IsBusy Then
                        bgwTagRouter.RunWorkerAsync()
                    End If

                Catch ex As Exception
                    ' RunWorkerAsync throws if the worker became busy after the check; the timer
                    ' then retries in 200 ms, and by then the running worker may already have
                    ' taken the tags.
                    tmrTagRouterIdle.Start()
                End Try
            End If
        End If

    End Sub

    ''' <summary>
    ''' Appends the tag to ReaderData\ManualTags.txt before routing it. A later file load parses
    ''' that file with isManualFile True, so the tag is rebuilt as a manual tag.
    ''' </summary>
    Public Sub AddManualTag(Tag As mBaseTag)
        Dim FileName As String = MyData.Settings.EventFolder & "\ReaderData\ManualTags.txt"
        Try
            Using sw As New StreamWriter(FileName, True)
                ' Uses the line format ParseFile reads: the tag text, then an optional
                ' ";checkpoint".
                If Tag.Checkpoint = "" Then
                    sw.WriteLine(Tag.OriginalTag)
                Else
                    sw.WriteLine(Tag.OriginalTag & ";" & Tag.Checkpoint)
                End If
                sw.Flush()
                sw.Close()
            End Using
        Catch ex As Exception
            MyData.LogIt("Unable to save manual tag.", ex.Message, MessageState.NormalError)
        End Try

        ' A failed write is only logged; the tag is still marked manual and routed live.
        Tag.IsManualTag = True
        AddTag(Tag)
    End Sub
    ' only used by SendTag (realtime tag)
    Public Sub AddTag(NewTag As mBaseTag)
        ' Same flow as AddTags for a single tag.
        bbgwLoadWasRun = True
        SyncLock WorkLoadRouter
            WorkLoadRouter.Add(NewTag)
        End SyncLock
        If Not bgwTagRouter.IsBusy Then
            If tmrTagRouterIdle.IsEnabled Then
                tmrTagRouterIdle.Stop()
            End If
            Try
                If Not bgwTagRouter.IsBusy Then
                    bgwTagRouter.RunWorkerAsync()
                End If
            Catch ex As Exception
                tmrTagRouterIdle.Start()
            End Try
        End If
    End Sub

    ' only used by LoadFromFile()
    Private Sub AddTagsFromFile(Tags As List(Of mBaseTag))
        ' Called on the UI thread from ParseFile's dispatcher actions. An empty batch does
        ' nothing, so the worker is not started.
        If Tags.Count > 0 Then
            SyncLock WorkLoadFileRouter
                WorkLoadFileRouter.AddRange(Tags)
            End SyncLock
            ' When the router is busy, its DoWork loop checks the list again and its Completed
            ' handler restarts it if tags remain, so new batches are not lost when this start is
            ' skipped.
            If Not bgwFileTagRouter.IsBusy Then
                Try
                    bgwFileTagRouter.RunWorkerAsync()
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' NoTagsRead is the latest parsed-line count sent by UpdateCounter. NoTagsHandled counts tags
    ''' actually added to contestants; their difference feeds NoParsing.
    ''' </summary>
    Dim NoTagsRead As Long
    Dim NoTagsHandled As Long

    ''' <summary>
    ''' iNoTagsRead is reset before the worker starts, so the zero check at the end of
    ''' bgwFileLoader_DoWork sees only batches from this load.
    ''' </summary>
    Public Sub LoadFromTagFile()
        If Not bgwFileLoader.IsBusy And bLoadWasDone = False Then
            iNoTagsRead = 0
            Try
                bgwFileLoader.RunWorkerAsync()
                bLoadWasDone = True
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Resolves a contestant index for a message on the UI thread. It returns the ContestantIndex
    ''' of the first tag-map entry with the same TagID, or else the position of the contestant whose
    ''' BibNumber equals that entry's. The result is -1 when no entry matches or no contestant has
    ''' that bib.
    ''' </summary>
    Private Function GetIndexFromCollection(NewMessage As mTagMessage) As Integer
        GetIndexFromCollection = -1
        Dim idx As Integer = 0
        Dim Found As Boolean = False
        ' Only the first matching tag-map entry is used, even if later entries share the TagID.
        For Each Tag As mTagMapObject In MyData.TagMap.Items
            If Tag.TagID = NewMessage.Tag.TagID Then
                If Tag.ContestantIndex <> -1 Then
                    GetIndexFromCollection = Tag.ContestantIndex
                    If Tag.ContestantIndex <> -1 Then
                        MyData.DebugToFile("GetIndexFromCollection(mTagMessage):IndexErrorCorrected point 1 (" & IndexErrorCorrected & ")")
                    End If
                    IndexErrorCorrected += 1
                End If
                Found = True
                Exit For
            End If
            idx += 1
        Next
        ' idx still points at the matching entry because Exit For skips its increment.
        If Found And GetIndexFromCollection = -1 Then
            Dim BibNumber As Long = MyData.TagMap.Items(idx).BibNumber
            Found = False
            idx = 0
            ' The fallback index is a position in Contestants.Items, the same kind of index the
            ' other messages carry.
            For Each cont As mContestantObject In MyData.Contestants.Items
                If cont.BibNumber = BibNumber Then
                    GetIndexFromCollection = idx
                    IndexErrorCorrected += 1
                    MyData.DebugToFile("GetIndexFromCollection(mTagMessage):IndexErrorCorrected point 2 (" & IndexErrorCorrected & ")")
                    Found = True
                    Exit For
                End If
                idx += 1
            Next
        End If

        ' A warning suggesting a refresh is logged on every call, whatever the result.
        MyData.LogIt("GetIndexFromCollection:IndexErrorCorrected (" & IndexErrorCorrected & ") Refresh suggested.", "", MessageState.Warning)

    End Function

    ''' <summary>
    ''' Same lookup as the mTagMessage overload, taking the tag directly; the worker threads call
    ''' this one while they build messages.
    ''' </summary>
    Private Function GetIndexFromCollection(mTag As mBaseTag) As Integer
        GetIndexFromCollection = -1
        Dim idx As Integer = 0
        Dim Found As Boolean = False
        For Each Tag As mTagMapObject In MyData.TagMap.Items
            If Tag.TagID = mTag.TagID Then
                If Tag.ContestantIndex <> -1 Then
                    GetIndexFromCollection = Tag.ContestantIndex
                    If Tag.ContestantIndex <> -1 Then
                        MyData.DebugToFile("GetIndexFromCollection(mTag):IndexErrorCorrected point 1 (" & IndexErrorCorrected & ")")
                    End If
                    IndexErrorCorrected += 1
                End If
                Found = True
                Exit For
            End If
            idx += 1
        Next
        If Found And GetIndexFromCollection = -1 Then
            Dim BibNumber As Long = MyData.TagMap.Items(idx).BibNumber
            Found = False
            idx = 0
            For Each cont As mContestantObject In MyData.Contestants.Items
                If cont.BibNumber = BibNumber Then
                    GetIndexFromCollection = idx
                    IndexErrorCorrected += 1
                    MyData.DebugToFile("GetIndexFromCollection(mTag):IndexErrorCorrected point 2 (" & IndexErrorCorrected & ")")
                    Found = True
                    Exit For
                End If
                idx += 1
            Next
        End If

        MyData.LogIt("GetIndexFromCollection:IndexErrorCorrected (" & IndexErrorCorrected & ") Refresh suggested.", "", MessageState.Warning)

    End Function

    ''' <summary>
    ''' Adds iCounter to the parse progress on the UI thread; any failure is ignored.
    ''' </summary>
    Private Sub UpdatetagParseCounter(iCounter As Integer)
        Try
            MyData.MyForm.Dispatcher.Invoke(Sub()
                                                MyData.LoadingDataObject.CurrTagParser += iCounter
                                            End Sub, System.Windows.Threading.DispatcherPriority.Normal)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Applies one routed message on the UI thread. TargetIndex -1 means "look it up now" and -2
    ''' means no index is needed; a Distance message that is not a start, a Contestant message of
    ''' any other type, and every other receiver all go to the unknown tags.
    ''' </summary>
    Private Sub SendTagViaDispatcher(NewMessage As mTagMessage)
        Try
            MyData.MyForm.Dispatcher.Invoke(Sub()
                                                Select Case NewMessage.Receiver
                                                    Case NewTagReceiver.Distance
                                                        If NewMessage.Type = NewTagType.Start Then
                                                            ' The status is checked again on the UI thread, so a
                                                            ' distance already started by an earlier start tag
                                                            ' keeps its first gun time.
                                                            If MyData.Distances.Items(NewMessage.TargetIndex).Status = DistanceState.ReadyToStart Then
                                                                MyData.Distances.Items(NewMessage.TargetIndex).GunTime = NewMessage.Tag.TagTime
                                                                MyData.Distances.Items(NewMessage.TargetIndex).Status = DistanceState.Started
                                                                MyData.Distances.SaveDistances()

                                                                ' Every external clock waiting for a start is bound
                                                                ' to this distance and starts from the tag time.
                                                                For Each objClock As mClockObject In MyData.ExternalClocks
                                                                    If objClock.ReadyToStart Then
                                                                        objClock.SelectedDistance = MyData.Distances.Items(NewMessage.TargetIndex)
                                                                        objClock.ClockStartTime = NewMessage.Tag.TagTime
                                                                        objClock.isRunning = True
                                                                        objClock.ReadyToStart = False
                                                                        objClock.UpdateTimeToClock()
                                                                    End If
                                                                Next
                                                                If MyData.Settings.WSEnable Then
                                                                    ' ##DISTANCE in the configured start message is
                                                                    ' replaced with the distance name.
                                                                    MyData.DataService.SendTextToWCFLiveView(Replace(MyData.Settings.WSStartMessage, "##DISTANCE", MyData.Distances.Items(NewMessage.TargetIndex).DistanceName))
                                                                End If
                                                            End If
                                                        Else
                                                            AddToUnknownTags(NewMessage.Tag.Clone)
                                                        End If
                                                    Case NewTagReceiver.Contestant
                                                        If NewMessage.Type = NewTagType.Start Then
                                                            ' The index is resolved here, on the UI thread, when
                                                            ' the worker sent -1.
                                                            If NewMessage.TargetIndex = -1 Then
                                                                NewMessage.TargetIndex = GetIndexFromCollection(NewMessage)
                                                            End If
                                                            If NewMessage.TargetIndex <> -1 Then
                                                                ' A stale index that is out of range throws; this is
                                                                ' caught and logged so the remaining messages are
                                                                ' still applied.
                                                                Try
                                                                    MyData.Contestants.Items(NewMessage.TargetIndex).AddGunTime(NewMessage.Tag.Clone)
                                                                Catch ex As Exception
                                                                    MyData.DebugData("SendTagViaDispatcher:IndexError: " & MyData.Contestants.Items.Count & " : " & NewMessage.TargetIndex & vbCrLf & ex.Message, True)
                                                                End Try
                                                            Else
                                                                ' An index that cannot be resolved drops the tag for
                                                                ' this contestant and only counts it.
                                                                IndexErrorCount += 1
                                                                MyData.DebugData("SendTagViaDispatcher:WrongIndex (" & IndexErrorCount & "): Unable to get index data for [" & NewMessage.Tag.OriginalTag & "]", True)
                                                            End If
                                                        ElseIf NewMessage.Type = NewTagType.Checkpoint Then

                                                            If NewMessage.TargetIndex = -1 Then
                                                                NewMessage.TargetIndex = GetIndexFromCollection(NewMessage)
                                                            End If
                                                            If NewMessage.TargetIndex <> -1 Then
                                                                Try
                                                                    ' Only checkpoint times count toward NoTagsHandled,
                                                                    ' and only when the add succeeds.
                                                                    MyData.Contestants.Items(NewMessage.TargetIndex).AddTagTime1(NewMessage.Tag.Clone)
                                                                    NoTagsHandled += 1
                                                                Catch ex As Exception
                                                                    MyData.DebugData("SendTagViaDispatcher:IndexError: " & MyData.Contestants.Items.Count & " : " & NewMessage.TargetIndex & vbCrLf & ex.Message, True)
                                                                End Try
                                                            Else
                                                                IndexErrorCount += 1
                                                                MyData.DebugData("SendTagViaDispatcher:WrongIndex (" & IndexErrorCount & "): Unable to get index data for [" & NewMessage.Tag.OriginalTag & "]", True)
                                                            End If
                                                        Else
                                                            AddToUnknownTags(NewMessage.Tag.Clone)
                                                        End If
                                                    Case NewTagReceiver.StartTimes
                                                        StartTimes.Add(NewMessage.Tag.Clone)

                                                    Case Else
                                                        AddToUnknownTags(NewMessage.Tag.Clone)

                                                End Select
                                                ' Refreshes NoParsing once every 433 messages.
                                                ' iBatch counts down from 433 and reaches 0 after
                                                ' 433 calls, so the 434th call recomputes, resets to
                                                ' 433 and decrements to 432.
                                                If iBatch < 1 Then
                                                    iBatch = 433
                                                    NoParsing = NoTagsRead - NoTagsHandled
                                                End If
                                                iBatch -= 1
                                            End Sub, System.Windows.Threading.DispatcherPriority.Normal)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Message countdown for the periodic NoParsing refresh; it is only touched on the UI thread.
    ''' </summary>
    Private iBatch As Integer = 433

    ''' <summary>
    ''' Incremented once per batch that ParseFile dispatches (the 1000-line ones and each file's
    ''' last one), not once per tag. A load with no tags leaves this at 0.
    ''' </summary>
    Private iNoTagsRead As Integer
    ''' <summary>
    ''' Number of running Threadproc threads; it is read and changed only under ThreadCountLock.
    ''' </summary>
    Private iNoThreads As Integer
    Private ThreadCountLock As New Object

    ''' <summary>
    ''' Publishes the parsed-line count and refreshes NoParsing. Example: 5000 lines parsed and 4200
    ''' tags handled give NoParsing = 800.
    ''' </summary>
    Private Sub UpdateCounter(newCount As Integer)
        Try
            MyData.MyForm.Dispatcher.Invoke(Sub()
                                                MyData.LoadingDataObject.NoTags = newCount
                                                NoTagsRead = newCount
                                                NoParsing = NoTagsRead - NoTagsHandled

                                            End Sub, System.Windows.Threading.DispatcherPriority.Normal)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Groups unknown tags by TagID on the UI thread. A repeat TagID is added to its existing
    ''' entry; a new TagID gets a new entry and shows the list.
    ''' </summary>
    Private Sub AddToUnknownTags(Tag As mBaseTag)
        Try
            MyData.MyForm.Dispatcher.Invoke(Sub()
                                                Dim idx As Integer = -1
                                                Try
                                                    If dictUnKnownTags.TryGetValue(Tag.TagID, idx) Then
                                                        UnknownTags(idx).AddTag(Tag)
                                                    Else
                                                        ' The dictionary entry is added first, while
                                                        ' UnknownTags.Count still equals the position the
                                                        ' new object is about to take.
                                                        dictUnKnownTags.Add(Tag.TagID, UnknownTags.Count)
                                                        UnknownTags.Add(New mUnknownTagObject(Tag))
                                                        If UnknownTags.Count = 0 Then
                                                            UnknownTagVisibility = Visibility.Collapsed
                                                        Else
                                                            UnknownTagVisibility = Visibility.Visible
                                                        End If
                                                    End If

                                                Catch ex As Exception
                                                    MyData.DebugData("AddToUnknownTags:Error" & ex.Message, True)

                                                End Try

                                            End Sub, System.Windows.Threading.DispatcherPriority.Normal)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Runs after each realtime router pass. It refreshes NoParsing and restarts routing through
    ''' the timer if tags arrived after the worker's last check.
    ''' </summary>
    Private Sub bgwTagRouter_LoadCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        NoParsing = NoTagsRead - NoTagsHandled
        If RecalcNeeded Then
            MyData.DebugData("Recalc needed", True)
            RecalcNeeded = False
        Else
            ' Tags added between the worker's final empty check and this handler would otherwise
            ' wait for the next AddTag.
            If Not tmrTagRouterIdle.IsEnabled And WorkLoadRouter.Count > 0 Then
                tmrTagRouterIdle.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Drains WorkLoadRouter in snapshots. Each pass copies and clears the shared list under its
    ''' lock, then routes the copies without the lock, so AddTag is never blocked during routing.
    ''' </summary>
    Private Sub bgwTagRouter_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim LocalWorkLoad As New List(Of mBaseTag)
        Dim iNoTagsHandled As Integer = 0

        Try
            ' Repeats until a check finds the list empty, so tags added while a snapshot was being
            ' routed are handled in the same run.
            Do While WorkLoadRouter.Count > 0
                SyncLock WorkLoadRouter
                    For Each Tag In WorkLoadRouter
                        ' Copies are routed, so the objects the callers passed in are not changed
                        ' by routing.
                        LocalWorkLoad.Add(New mBaseTag(Tag))
                    Next
                    WorkLoadRouter.Clear()
                End SyncLock
                iNoTagsHandled = 0
                Try
                    ' Same classification as Threadproc, without the checkpoint override or the
                    ' per-tag pause.
                    For i As Integer = 0 To LocalWorkLoad.Count - 1
                        Dim Tag As mBaseTag = LocalWorkLoad(i)
                        Select Case Tag.TagType
                            Case enumTagType.StartTag
                                SendTagViaDispatcher(New mTagMessage(Tag.Clone, NewTagReceiver.StartTimes, NewTagType.Start, -2))
                                Dim iDistance As Integer = 0
                                For Each objDist As mDistanceObject In MyData.Distances.Items
                                    If objDist.Status = DistanceState.ReadyToStart Then
                                        SendTagViaDispatcher(New mTagMessage(Tag.Clone, NewTagReceiver.Distance, NewTagType.Start, iDistance))
                                        ' The progress count includes each distance started and
                                        ' each tag-map entry reached. Contestant start messages
                                        ' and unknown tags are not counted.
                                        iNoTagsHandled += 1

                                        Dim iContestant As Integer = 0
                                        For Each Contestant As mContestantObject In MyData.Contestants.Items
                                            If Contestant.Distance = objDist.DistanceName Then
                                                SendTagViaDispatcher(New mTagMessage(Tag.Clone, NewTagReceiver.Contestant, NewTagType.Start, iContestant))
                                            End If
                                            iContestant += 1
                                        Next
                                    End If
                                    iDistance += 1
                                Next

                            Case enumTagType.FinishTag
                                Dim ListOfTags As List(Of mTagMapObject) = MyData.TagMap.FindStartNo(Tag.TagID)
                                If ListOfTags.Count > 0 Then
                                    For Each oTagMapObject As mTagMapObject In ListOfTags
                                        If oTagMapObject.ContestantIndex = -1 Then
                                            ' tag has no valid index , we use the normal way to check, incase we missed a refresh or use more options.
                                            SendTagViaDispatcher(New mTagMessage(Tag.Clone, NewTagReceiver.Contestant, NewTagType.Checkpoint, GetIndexFromCollection(Tag)))
                                        Else
                                            SendTagViaDispatcher(New mTagMessage(Tag.Clone, NewTagReceiver.Contestant, NewTagType.Checkpoint, oTagMapObject.ContestantIndex))
                                        End If
                                        iNoTagsHandled += 1
                                    Next
                                Else
                                    SendTagViaDispatcher(New mTagMessage(Tag.Clone, NewTagReceiver.UnknownTags, NewTagType.Checkpoint, -2))
                                End If

                            Case Else
                                SendTagViaDispatcher(New mTagMessage(Tag.Clone, NewTagReceiver.UnknownTags, NewTagType.Start, -2))
                        End Select

                        ' The counter rises by one at a time, so an equality test is enough to
                        ' flush every 100.
                        If iNoTagsHandled = 100 Then
                            UpdatetagParseCounter(iNoTagsHandled)
                            iNoTagsHandled = 0
                        End If
                    Next
                    ' The remainder of each snapshot is reported, so the final report after the
                    ' loop is normally 0.
                    UpdatetagParseCounter(iNoTagsHandled)
                    iNoTagsHandled = 0

                Catch ex As Exception
                    MyData.LogIt("vmTagHandler:Error ", ex.Message, MessageState.CriticalError)
                End Try
                LocalWorkLoad.Clear()
            Loop

        Catch ex As Exception
            MyData.LogIt("vmTagHandler:bgw_DoWork", ex.Message, MessageState.CriticalError)
            MsgBox(ex.Message)
        End Try
        UpdatetagParseCounter(iNoTagsHandled)
    End Sub

    ''' <summary>
    ''' One-shot retry: it stops itself and starts the realtime router only if it is idle and tags
    ''' are waiting.
    ''' </summary>
    Private Sub tmrTagRouterIdle_Tick(sender As Object, e As EventArgs)
        tmrTagRouterIdle.Stop()

        If Not bgwTagRouter.IsBusy And WorkLoadRouter.Count > 0 Then
            Try
                bgwTagRouter.RunWorkerAsync()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Reads one tag file line by line and sends its tags to AddTagsFromFile in batches on the UI
    ''' thread. Lines starting with ', # or / and blank lines are skipped; a malformed line is
    ''' logged and does not stop the file.
    ''' </summary>
    Private Sub ParseFile(filename As String, isManualFile As Boolean)

        Dim LoadedTags As New List(Of mBaseTag)
        ' Both counters count down from 1000. Both are local, but lParsedTagCount runs on across
        ' every file of a load.
        Dim updateCheck As Integer = 1000
        Dim CheckDispatch As Integer = 1000
        Try
            Dim sr As StreamReader = New StreamReader(filename)
            Dim strLine As String
            Do
                strLine = sr.ReadLine()
                Dim substr As String = ""
                Try
                    ' Mid on a line shorter than one character is guarded; the end-of-file Nothing
                    ' from ReadLine also fails the empty tests below, so it adds no tag.
                    substr = Microsoft.VisualBasic.Mid(strLine, 1, 1)
                Catch ex As Exception
                    ' if length of strLine < 1
                End Try
                If substr <> "'" And substr <> "#" And substr <> "/" And substr <> "" AndAlso Trim(strLine) <> "" Then
                    Try
                        ' Field 0 is the tag text and field 1 an optional checkpoint; any further
                        ' fields are ignored.
                        Dim arrString() As String = strLine.Split(";")
                        If arrString.Length > 1 Then
                            ' A blank checkpoint field is treated the same as no field.
                            If Trim(arrString(1)) = "" Then
                                LoadedTags.Add(New mBaseTag(Trim(arrString(0))))
                            Else
                                LoadedTags.Add(New mBaseTag(Trim(arrString(0)), Trim(arrString(1))))
                            End If
                        Else
                            LoadedTags.Add(New mBaseTag(Trim(arrString(0))))
                        End If
                        ' Tags from ManualTags.txt keep the manual mark that AddManualTag gave
                        ' them when they were first entered.
                        If isManualFile Then LoadedTags(LoadedTags.Count - 1).IsManualTag = True

                        If CheckDispatch <= 0 Then
                            Dim myAction As Action = Sub()
                                                         AddTagsFromFile(LoadedTags)
                                                         LoadedTags.Clear()
                                                         iNoTagsRead += 1
                                                     End Sub
                            Try
                                ' Invoke is synchronous, so LoadedTags is copied and cleared
                                ' before this thread reads on and adds to it again.
                                MyData.MyForm.Dispatcher.Invoke(myAction, System.Windows.Threading.DispatcherPriority.Normal)
                            Catch ex As Exception
                                MyData.LogIt("Error loading Contestants: Dispatcher:", ex.Message, MessageState.CriticalError)
                            End Try
                            CheckDispatch = 1000
                        Else
                            CheckDispatch -= 1
                        End If
                    Catch ex As Exception
                        MyData.LogIt("TagHandler:LoadError:" & vbCrLf & lParsedTagCount, ex.Message, MessageState.CriticalError)
                    End Try

                    ' Every non-skipped line is counted, including lines that failed to parse.
                    lParsedTagCount += 1
                    updateCheck -= 1
                    ' The line count is pushed to the UI once every 1001 counted lines and again
                    ' at the end of the file.
                    If updateCheck < 0 Then
                        updateCheck = 1000
                        UpdateCounter(lParsedTagCount)
                    End If

                End If
            Loop Until strLine Is Nothing
            sr.Close()
            Try
                ' Sends the final partial batch. iNoTagsRead rises only if that batch holds tags,
                ' so a file with no tags adds nothing to it.
                MyData.MyForm.Dispatcher.Invoke(Sub()
                                                    If LoadedTags.Count > 0 Then iNoTagsRead += 1
                                                    AddTagsFromFile(LoadedTags)
                                                End Sub, System.Windows.Threading.DispatcherPriority.Normal)
            Catch ex As Exception
                MyData.LogIt("Error loading Contestants: Dispatcher:", ex.Message, MessageState.CriticalError)
            End Try

            UpdateCounter(lParsedTagCount)

        Catch ex As Exception
            MyData.LogIt("TagHandler:LoadError:", lParsedTagCount & vbCrLf & ex.Message, MessageState.CriticalError)
        End Try

    End Sub
    ''' <summary>
    ''' Parses the tag files in a fixed order: EventFolder\ManualTags.txt, then
    ''' EventFolder\Tags.txt, then every file in ReaderData. It then marks loading as finished on
    ''' the UI thread.
    ''' </summary>
    Private Sub bgwFileLoader_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)

        Dim strTagSubFolder As String = MyData.Settings.EventFolder & "\" & "ReaderData"
        ' The line count restarts for each load and spans all files of this load.
        lParsedTagCount = 0
        If Not System.IO.Directory.Exists(strTagSubFolder) Then
            System.IO.Directory.CreateDirectory(strTagSubFolder)
        End If

        ' Files in the event folder are parsed only when they exist. ReaderData is created above,
        ' so listing it below does not fail on a new event.
        If System.IO.File.Exists(MyData.Settings.EventFolder & "\ManualTags.txt") Then
            ParseFile(MyData.Settings.EventFolder & "\ManualTags.txt", True)
        End If

        Dim CountUncategorized As Integer = lParsedTagCount

        ' for speed reasons , parsing of ManualTags.txt happens before parsing Tags.txt
        If System.IO.File.Exists(MyData.Settings.EventFolder & "\Tags.txt") Then
            ParseFile(MyData.Settings.EventFolder & "\Tags.txt", False)
        End If

        ' all other files in ReaderData are parsed and added to tagtime after that.
        For Each strFile As String In System.IO.Directory.GetFiles(strTagSubFolder)
            If strFile.ToLower = strTagSubFolder.ToLower & "\manualtags.txt" Then
                ParseFile(strFile, True)
            Else
                Select Case System.IO.Path.GetExtension(strFile).ToLower
                    Case ".txt"
                        ParseFile(strFile, False)
                    Case ".log"
                        ParseFile(strFile, False)
                End Select
            End If
        Next

        Try
            MyData.MyForm.Dispatcher.Invoke(Sub()
                                                ' Set on the UI thread, where
                                                ' bgwFileTagRouter_Completed reads it.
                                                MyData.FLAG_LOADINGTAGSDONE = True
                                                Dim no_tags As Integer = iNoTagsRead
                                                ' No batch was dispatched, so the file router never
                                                ' ran and its Completed handler will not set these
                                                ' flags; they are set here.
                                                If no_tags = 0 Then
                                                    MyData.FLAG_SORTINGTAGSDONE = True
                                                    MyData.FLAG_RECALCDONE = True
                                                ElseIf Not bgwFileTagRouter.IsBusy Then
                                                    ' The router drained before this flag was set.
                                                    bgwFileTagRouter_Completed(Nothing, Nothing)
                                                End If

                                            End Sub, System.Windows.Threading.DispatcherPriority.Normal)
        Catch ex As Exception
            MyData.LogIt("Error loading Contestants: Final step:", ex.Message, MessageState.CriticalError)
        End Try


    End Sub

    ''' <summary>
    ''' Nothing to do here; the end of the load is handled by the final Dispatcher call in
    ''' bgwFileLoader_DoWork.
    ''' </summary>
    Private Sub bgwFileLoader_LoadCompleted(sender As Object, e As RunWorkerCompletedEventArgs)

    End Sub

    ''' <summary>
    ''' Drains WorkLoadFileRouter in snapshots like bgwTagRouter_DoWork. File start tags go only to
    ''' StartTimes, finish tags go to contestants through SilentAddTime, and all other tags go to
    ''' the unknown tags.
    ''' </summary>
    Private Sub bgwFileTagRouter_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim LocalWorkLoad As New List(Of mBaseTag)
        Dim iNoTagsHandled As Integer = 0
        Try
            Do While WorkLoadFileRouter.Count > 0
                SyncLock WorkLoadFileRouter
                    For Each Tag In WorkLoadFileRouter
                        LocalWorkLoad.Add(New mBaseTag(Tag))
                    Next
                    WorkLoadFileRouter.Clear()
                End SyncLock
                iNoTagsHandled = 0
                Try
                    For Each Tag In LocalWorkLoad
                        Select Case Tag.TagType
                            ' During a file load a start tag starts no distance and sets no gun
                            ' times.
                            Case enumTagType.StartTag
                                Try
                                    MyData.MyForm.Dispatcher.Invoke(Sub()
                                                                        StartTimes.Add(Tag.Clone)
                                                                    End Sub, System.Windows.Threading.DispatcherPriority.Normal)
                                Catch ex As Exception
                                End Try

                            Case enumTagType.FinishTag
                                ' A single clone is made per tag and passed to every contestant
                                ' that the tag maps to.
                                Dim ClonedTag As mBaseTag = Tag.Clone
                                Dim ListOfTags As List(Of mTagMapObject) = MyData.TagMap.FindStartNo(Tag.TagID)
                                If ListOfTags.Count > 0 Then
                                    For Each oTagMapObject As mTagMapObject In ListOfTags
                                        Dim AddToContestantIndexNo = -1
                                        If oTagMapObject.ContestantIndex = -1 Then
                                            ' With ContestantLoadStrict set, entries without a
                                            ' cached index are skipped and the lookup fallback is
                                            ' not tried.
                                            If MyData.Settings.ContestantLoadStrict = False Then
                                                AddToContestantIndexNo = GetIndexFromCollection(Tag)
                                            End If
                                        Else
                                            AddToContestantIndexNo = oTagMapObject.ContestantIndex
                                        End If

                                        If AddToContestantIndexNo > -1 Then
                                            Try
                                                MyData.MyForm.Dispatcher.Invoke(Sub()
                                                                                    Try
                                                                                        ' Runs on the UI thread; an out-of-range index is
                                                                                        ' caught and logged so the rest of the batch
                                                                                        ' continues.
                                                                                        MyData.Contestants.Items(AddToContestantIndexNo).SilentAddTime(ClonedTag)
                                                                                        NoTagsHandled += 1
                                                                                    Catch ex As Exception
                                                                                        MyData.DebugData("bgwFileTagRouter_DoWork:IndexError: " & MyData.Contestants.Items.Count & " : " & AddToContestantIndexNo & vbCrLf & ex.Message, True)
                                                                                    End Try
                                                                                End Sub, System.Windows.Threading.DispatcherPriority.Normal)

                                            Catch ex As Exception
                                            End Try
                                        End If

                                        ' Each tag-map entry counts toward progress, even one
                                        ' skipped because no index was found.
                                        iNoTagsHandled += 1
                                    Next
                                Else
                                    AddToUnknownTags(Tag.Clone)
                                End If

                            Case Else
                                AddToUnknownTags(Tag.Clone)
                        End Select

                        If iNoTagsHandled = 100 Then
                            UpdatetagParseCounter(iNoTagsHandled)
                            iNoTagsHandled = 0
                        End If
                    Next

                Catch ex As Exception
                    MyData.LogIt("vmTagHandler:bgwFileTagRouter_DoWork:Error ", ex.Message, MessageState.CriticalError)

                End Try
                LocalWorkLoad.Clear()
            Loop

        Catch ex As Exception
            MyData.DebugToFile("vmTagHandler:bgwFileTagRouter_DoWork" & vbCrLf & ex.Message)
        End Try
        UpdatetagParseCounter(iNoTagsHandled)

    End Sub

    ''' <summary>
    ''' Ends or continues the file routing. It is also called directly from bgwFileLoader_DoWork
    ''' with Nothing arguments, so it must not use sender or e. With the queue empty and loading
    ''' finished, it marks sorting done and triggers the contestant recalculation; with tags left,
    ''' it restarts the worker.
    ''' </summary>
    Private Sub bgwFileTagRouter_Completed(sender As Object, e As RunWorkerCompletedEventArgs)
        ' If the queue is empty but loading is not yet flagged done, nothing happens here;
        ' bgwFileLoader_DoWork calls this handler again after setting the flag.
        If WorkLoadFileRouter.Count = 0 And MyData.FLAG_LOADINGTAGSDONE Then
            MyData.FLAG_SORTINGTAGSDONE = True
            MyData.Contestants.RecaldAfterFileLoad()

        ElseIf WorkLoadFileRouter.Count > 0 Then
            ' The restart picks up batches added after the worker's last empty check.
            Try
                bgwFileTagRouter.RunWorkerAsync()
            Catch ex As Exception
            End Try
        End If

    End Sub


    ''' <summary>
    ''' Unknown tags, one entry per TagID. dictUnKnownTags holds positions in this list, so
    ''' replacing it through the setter must go with clearing that dictionary.
    ''' </summary>
    Private _UnknownTags As New ObservableCollection(Of mUnknownTagObject)
    Public Property UnknownTags() As ObservableCollection(Of mUnknownTagObject)
        Get
            Return _UnknownTags
        End Get
        Set(ByVal value As ObservableCollection(Of mUnknownTagObject))
            _UnknownTags = value
            OnPropertyChanged("UnknownTags")

        End Set
    End Property

    Private _SelectedUnknownTag As mUnknownTagObject
    Public Property SelectedUnknownTag() As mUnknownTagObject
        Get
            Return _SelectedUnknownTag
        End Get
        Set(ByVal value As mUnknownTagObject)
            _SelectedUnknownTag = value
            OnPropertyChanged("SelectedUnknownTag")

        End Set
    End Property

#Region "Timing points for detection of bad bike/scooter tags"
    ''' <summary>
    ''' Every start tag received, from both live routing and file loads, in the order it was
    ''' applied.
    ''' </summary>
    Private _StartTimes As New ObservableCollection(Of mBaseTag)
    Public Property StartTimes() As ObservableCollection(Of mBaseTag)
        Get
            Return _StartTimes
        End Get
        Set(ByVal value As ObservableCollection(Of mBaseTag))
            _StartTimes = value
            OnPropertyChanged("StartTimes")

        End Set
    End Property

#End Region

    ''' <summary>
    ''' Pending realtime tags. Callers and the router lock on the list object itself, so replacing
    ''' it while a router pass runs would split the lock.
    ''' </summary>
    Private _WorkLoadRouter As New List(Of mBaseTag)
    Public Property WorkLoadRouter() As List(Of mBaseTag)
        Get
            Return _WorkLoadRouter
        End Get
        Set(ByVal value As List(Of mBaseTag))
            _WorkLoadRouter = value
            OnPropertyChanged("WorkLoadRouter")

        End Set
    End Property

    ''' <summary>
    ''' Tags read but not yet added to contestants, computed as NoTagsRead minus NoTagsHandled.
    ''' </summary>
    Private _NoParsing As Long
    Public Property NoParsing() As Long
        Get
            Return _NoParsing
        End Get
        Set(ByVal value As Long)
            _NoParsing = value
            OnPropertyChanged("NoParsing")
        End Set
    End Property

    ''' <summary>
    ''' Starts collapsed and becomes visible when the first unknown tag is added.
    ''' </summary>
    Private _UnknownTagVisibility As Windows.Visibility = Visibility.Collapsed
    Public Property UnknownTagVisibility() As Windows.Visibility
        Get
            Return _UnknownTagVisibility
        End Get
        Set(ByVal value As Windows.Visibility)
            _UnknownTagVisibility = value
            OnPropertyChanged("UnknownTagVisibility")
        End Set
    End Property

    ''' <summary>
    ''' Creates the timer and the three workers and connects their handlers. Nothing starts until
    ''' tags are added or LoadFromTagFile is called.
    ''' </summary>
    Sub New(DF As vmMainWindow)
        MyData = DF
        tmrTagRouterIdle = New System.Windows.Threading.DispatcherTimer
        ' 200 ms is the delay before the router is retried.
        tmrTagRouterIdle.Interval = New TimeSpan(0, 0, 0, 0, 200)
        AddHandler tmrTagRouterIdle.Tick, AddressOf tmrTagRouterIdle_Tick
        bgwTagRouter = New BackgroundWorker
        AddHandler bgwTagRouter.RunWorkerCompleted, AddressOf bgwTagRouter_LoadCompleted
        AddHandler bgwTagRouter.DoWork, AddressOf bgwTagRouter_DoWork
        bgwFileLoader = New System.ComponentModel.BackgroundWorker
        AddHandler bgwFileLoader.RunWorkerCompleted, AddressOf bgwFileLoader_LoadCompleted
        AddHandler bgwFileLoader.DoWork, AddressOf bgwFileLoader_DoWork
        bgwFileTagRouter = New System.ComponentModel.BackgroundWorker
        AddHandler bgwFileTagRouter.DoWork, AddressOf bgwFileTagRouter_DoWork
        AddHandler bgwFileTagRouter.RunWorkerCompleted, AddressOf bgwFileTagRouter_Completed

    End Sub

End Class

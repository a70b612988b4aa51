' Polls a remote-station web service on a five-second dispatcher timer and feeds the tags it
' returns into the parent's tag handler and into the station, checkpoint and counter collections
' bound to the UI. Each tick may run a connectivity check. That check's background worker pings
' the service and sets isServerUp. Once the server is up and XML is enabled, the tick also starts
' the listener worker. The listener logs in when needed, pages through remote tag data from the
' FromID cursor, saves and counts each tag, then merges station states and reader status. Work
' runs on background workers, and most changes to settings and bound collections are marshalled to
' a dispatcher with Invoke.
Imports DalleNix.Common
Imports obroLor.wsDPS
Imports System.ServiceModel

Partial Public Class mNewiPicoRemoteCloud
    Inherits mNewiPicoBase

#Region "cloud listener"
    ''' <summary>
    ''' Runs bgwListener_DoWork; the timer starts it only when it is idle, so at most one poll runs
    ''' at a time.
    ''' </summary>
    Private bgwListen As ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Runs CheckServer off the UI thread; CheckConn starts it only while it is not busy.
    ''' </summary>
    Private bgwCheckServer As ComponentModel.BackgroundWorker
    ''' <summary>
    ''' Drives the whole cycle: it is stopped at the start of each tick and restarted at the end, so
    ''' ticks never overlap and the interval counts from the end of the previous tick.
    ''' </summary>
    Private tmrListen As Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Tag location read from settings at construction; bgwListener_Done uses it as a floor for
    ''' Settings.TagLocation.
    ''' </summary>
    Private TagLoc As Long
    Private MyPing As Net.NetworkInformation.Ping
    ''' <summary>
    ''' Set through SetServerStat on the dispatcher; gates the listener, UpdateConfig and
    ''' DownloadConfig.
    ''' </summary>
    Private isServerUp As Boolean = False
    ''' <summary>
    ''' Tick countdown: starting at 0 makes the first tick run CheckConn, and after that it runs
    ''' every iPingDelayMax ticks.
    ''' </summary>
    Private iPingDelayTimer As Integer = 0
    Private iPingDelayMax As Integer = 2
    ''' <summary>
    ''' Paging cursor for remote tag data: loaded from Settings.XMLFromID, advanced to each
    ''' non-empty batch's LastID, and written back by SaveFromID so later polls skip tags already
    ''' received.
    ''' </summary>
    Private FromID As Long = 0
    Private _XMLLoginObject As pelviRiaLoginObject
    Private _TotalTags As Integer = 0

    Private _brushNormalBack As Windows.Media.Brush
    Private _brushSelectedBack As Windows.Media.Brush
    ''' <summary>
    ''' One entry per distinct checkpoint name, starting at zero, rebuilt by DownloadConfig.
    ''' </summary>
    Private _TagCounters As New ObjectModel.ObservableCollection(Of mKeyPairInt)
    Public Property TagCounters As ObjectModel.ObservableCollection(Of mKeyPairInt)
        Get
            Return _TagCounters
        End Get
        Set(value As ObjectModel.ObservableCollection(Of mKeyPairInt))
            _TagCounters = value
            OnPropertyChanged("TagCounters")
        End Set
    End Property
    Private _Stations As New ObjectModel.ObservableCollection(Of mXMLStationObject)
    Public Property Stations As ObjectModel.ObservableCollection(Of mXMLStationObject)
        Get
            Return _Stations
        End Get
        Set(value As ObjectModel.ObservableCollection(Of mXMLStationObject))
            _Stations = value
            OnPropertyChanged("Stations")
        End Set
    End Property
    Public Property XMLLoginObject As pelviRiaLoginObject
        Get
            Return _XMLLoginObject
        End Get
        Set(value As pelviRiaLoginObject)
            _XMLLoginObject = value
            OnPropertyChanged("XMLLoginObject")
        End Set
    End Property

    ''' <summary>
    ''' Running total of received tags, grown by UpdateCounters; the setter also raises ToolTip so
    ''' the text from GenerateTT refreshes.
    ''' </summary>
    Public Property TotalTags As Integer
        Get
            Return _TotalTags
        End Get
        Set(value As Integer)
            _TotalTags = value
            OnPropertyChanged("TotalTags")
            OnPropertyChanged("ToolTip")
        End Set
    End Property

#Region "Updates"
    ''' <summary>
    ''' Fetches every remote station state for the current key token and copies reader tag counts
    ''' and connection states into matching entries of Stations, building new stations for unknown
    ''' GUIDs. Runs from the listener worker; edits to existing stations and additions to Stations
    ''' go through the application dispatcher. Any failure aborts the client and is reported through
    ''' DebugData.
    ''' </summary>
    Public Sub UpdateConfig()
        If isServerUp And Not MyParent.Settings.XMLSelectedEvent Is Nothing Then

            Dim DPS As MyDPSWebserviceClient = Nothing
            Try
                DPS = New MyDPSWebserviceClient
                Dim bList As New List(Of RemoteStationStateObject)
                bList = DPS.RemoteServices_GetRemoteStationState(MyParent.Settings.XMLKeyToken).ToList
                For Each remoteStation In bList
                    'Update remote station status
                    Dim bFound As Boolean = False
                    For Each s In Stations
                        ' Stations are matched by StationGUID; the first match is updated and the
                        ' scan stops.
                        If s.StationGUID = remoteStation.StationGUID Then
                            My.Application.Dispatcher.Invoke(Sub()
                                                                 ' LastSeen arrives as a tick count, so 600000000
                                                                 ' becomes a TimeSpan of one minute.
                                                                 s.LastSeen = New TimeSpan(remoteStation.LastSeen)
                                                                 For Each c In remoteStation.StationCheckpoints
                                                                     For Each r In c.Readers
                                                                         For Each r2 In s.ReaderStates
                                                                             ' Readers are matched on ReaderName alone; the
                                                                             ' checkpoint name is not compared.
                                                                             If r2.ReaderName = r.ReaderName Then
                                                                                 r2.TagCount = r.ReaderTagsRead
                                                                                 ' StationConnected follows the station's IsOnline
                                                                                 ' flag and is written only when it differs.
                                                                                 If r2.StationConnected <> s.IsOnline Then r2.StationConnected = s.IsOnline
                                                                                 If r.isConnected Then
                                                                                     r2.ReaderState = ReaderConnectionStates.Connected
                                                                                 Else
                                                                                     r2.ReaderState = ReaderConnectionStates.Disconnected
                                                                                 End If
                                                                             End If
                                                                         Next
                                                                     Next
                                                                 Next

                                                             End Sub, Windows.Threading.DispatcherPriority.Normal)

                            bFound = True
                            Exit For
                        End If

                    Next
                    If Not bFound Then
                        ' An unknown station with no checkpoints is not added.
                        If remoteStation.StationCheckpoints.Count > 0 Then
                            ' Reader states already present on the new station are updated;
                            ' readers it lacks are created and added below.
                            Dim newStation As New mXMLStationObject(remoteStation, MyParent)
                            newStation.LastSeen = New TimeSpan(remoteStation.LastSeen)
                            For Each c In remoteStation.StationCheckpoints
                                For Each r In c.Readers
                                    'Add reader to checkpoint
                                    Dim bCpntFound As Boolean = False
                                    For Each rs In newStation.ReaderStates
                                        If rs.ReaderName = r.ReaderName Then
                                            rs.TagCount = r.ReaderTagsRead
                                            ' Here ReaderState is only raised to Connected; a
                                            ' disconnected reader keeps the state it already has.
                                            If r.isConnected Then rs.ReaderState = ReaderConnectionStates.Connected
                                            bCpntFound = True
                                        End If
                                    Next
                                    If Not bCpntFound Then
                                        Dim ip As Integer
                                        ' 10000 for ReaderMode "All", 10200 for any other mode;
                                        ' passed as text in the last constructor argument.
                                        If r.ReaderMode = "All" Then ip = 10000 Else ip = 10200
                                        Dim bConn As String = ""
                                        ' The connection flag reaches the constructor as the text
                                        ' "True" or "False".
                                        If r.isConnected = False Then bConn = "False" Else bConn = "True"
                                        Dim newR As New mXMLReaderStateObject(MyParent, r.ReaderIP, bConn, r.ReaderName, r.ReaderType, CStr(ip))

                                        newR.StationGUID = remoteStation.StationGUID
                                        newR.ReaderCheckpoint = c.CheckpointName
                                        newStation.ReaderStates.Add(newR)
                                    End If
                                Next
                            Next
                            My.Application.Dispatcher.Invoke(Sub()
                                                                 Stations.Add(newStation)
                                                             End Sub, Windows.Threading.DispatcherPriority.Normal)


                        End If


                    End If
                Next
                ' Closed only when Opened, otherwise aborted, so a client in any other state
                ' releases its channel without a Close call.
                If DPS.State = ServiceModel.CommunicationState.Opened Then DPS.Close() Else DPS.Abort()


            Catch ex As Exception
                If DPS IsNot Nothing Then DPS.Abort()
                MyParent.DebugData("Error opening connection to DPS webservice:" & vbNewLine & ex.Message, True)
            End Try
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Builds Stations and TagCounters from the stored XML configuration. It first calls
    ''' LoadXMLConfig when the server is up, nothing is configured yet, an event is selected and a
    ''' key token exists. Stations with a known StationGUID are merged and others are added as
    ''' clones, so repeated calls do not duplicate stations. CheckServer calls it on the form
    ''' dispatcher.
    ''' </summary>
    Public Sub DownloadConfig()
        If isServerUp AndAlso MyParent.Settings.XMLConfig.Count = 0 And MyParent.Settings.XMLReaders.Count = 0 And MyParent.Settings.XMLSelectedEventID > 0 And (MyParent.Settings.XMLKeyToken <> "") Then
            MyParent.Settings.LoadXMLConfig()
        End If
        ' TagCounters is emptied on every call and refilled below. A checkpoint name shared by two
        ' stations yields a single entry.
        TagCounters.Clear()
        ' With no configuration, no selected event or an empty key token, TagCounters stays empty.
        If MyParent.Settings.XMLConfig.Count > 0 And MyParent.Settings.XMLSelectedEventID > 0 And MyParent.Settings.XMLKeyToken <> "" Then

            For Each s In MyParent.Settings.XMLConfig
                Dim bFound As Boolean = False

                For Each a In Stations
                    If a.StationGUID = s.StationGUID Then
                        a.Merge(s)
                        bFound = True
                        Exit For
                    End If

                Next
                If Not bFound Then
                    Stations.Add(s.Clone)
                End If
                For Each c In s.Checkpoints
                    bFound = False
                    Dim iTagCounter As Integer
                    For Each t In TagCounters
                        If t.KeyName = c.CheckpointName Then
                            bFound = True
                            Exit For
                        End If
                        iTagCounter += 1
                    Next
                    If Not bFound Then
                        TagCounters.Add(New mKeyPairInt(c.CheckpointName, 0))
                    End If
                Next

            Next
        End If
    End Sub
#Region "infrastructure"
    ''' <summary>
    ''' Runs on the timer's dispatcher thread. With internet access it shows green and Connected and
    ''' starts the server check, which may turn the icon red again through SetServerStat. Without
    ''' internet it marks the module in error and the server down at once, so the listener is not
    ''' started on later ticks. Exceptions are swallowed, so the tick still reaches tmrListen.Start.
    ''' </summary>
    Private Sub CheckConn()
        'Check ping success
        Try
            MyParent.CheckInternetConnection()
            If MyParent.InternetUp Then
                Icon = iconGreen
                ConnectionState = ReaderConnectionStates.Connected
                Try
                    If Not bgwCheckServer.IsBusy Then bgwCheckServer.RunWorkerAsync()
                Catch ex As Exception

                End Try
            Else
                Icon = iconRed
                ConnectionState = ReaderConnectionStates.ConnectionError
                SetServerStat(False)
            End If
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Runs on bgwCheckServer. The server counts as up only if Ping returns exactly "Pong"; any
    ''' exception counts as down and aborts the client. When the server is up and neither XMLConfig
    ''' nor XMLReaders has entries, DownloadConfig runs synchronously on the form dispatcher while
    ''' the worker waits.
    ''' </summary>
    Private Sub CheckServer()
        'Check own webservice
        Dim bSuccess As Boolean = False
        Dim DPS As MyDPSWebserviceClient = Nothing
        Try
            DPS = New MyDPSWebserviceClient
            If DPS.Ping = "Pong" Then bSuccess = True
            DPS.Close()
        Catch ex As Exception
            bSuccess = False
            If DPS IsNot Nothing Then DPS.Abort()
        End Try
        SetServerStat(bSuccess)

        If bSuccess Then

            If MyParent.Settings.XMLConfig.Count = 0 And MyParent.Settings.XMLReaders.Count = 0 Then 'No readers...
                Try
                    Dim t As New Action(Sub()

                                            DownloadConfig()

                                        End Sub)
                    MyParent.MyForm.Dispatcher.Invoke(t, Windows.Threading.DispatcherPriority.Normal)
                Catch ex As Exception

                End Try
            End If

        End If
    End Sub
    ''' <summary>
    ''' Writes isServerUp and the matching icon on the form dispatcher. Invoke blocks the caller
    ''' until this is done, so DownloadConfig, run next by CheckServer, already sees isServerUp set.
    ''' </summary>
    Private Sub SetServerStat(isUp As Boolean)
        Try
            Dim t As New Action(Sub()

                                    isServerUp = isUp
                                    If isServerUp Then
                                        Icon = iconGreen
                                    Else
                                        Icon = iconRed
                                    End If

                                End Sub)
            MyParent.MyForm.Dispatcher.Invoke(t, Windows.Threading.DispatcherPriority.Normal)
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Copies FromID into Settings.XMLFromID on the dispatcher; the constructor reads that setting
    ''' back, so polling resumes after the last received ID.
    ''' </summary>
    Private Sub SaveFromID()
        Try
            Dim t As New Action(Sub()
                                    MyParent.Settings.XMLFromID = FromID
                                End Sub)
            MyParent.MyForm.Dispatcher.Invoke(t, Windows.Threading.DispatcherPriority.Normal)
        Catch ex As Exception

        End Try
    End Sub
    'Tag data
    Private Sub UpdateCounters(csCount As List(Of mKeyPairInt))
        ' The dispatcher action works on its own copy of the counts, separate from the caller's
        ' list, which the caller clears right after. Exit For stops at a station's first matching
        ' checkpoint, but every station is visited. Each station with a checkpoint of that name
        ' gets the count, and TotalTags grows once per such station. Example: A:3 with two
        ' stations holding checkpoint A adds 3 to each and 6 to TotalTags.
        Dim cList As List(Of mKeyPairInt) = csCount.ToList
        Try
            Dim t As New Action(Sub()
                                    For Each s In cList
                                        For Each st In Stations
                                            For Each c In st.Checkpoints
                                                If c.CheckpointName = s.KeyName Then
                                                    c.TagCount += s.KeyValue
                                                    TotalTags += s.KeyValue

                                                    Exit For
                                                End If
                                            Next
                                        Next
                                    Next


                                End Sub)
            MyParent.MyForm.Dispatcher.Invoke(t, Windows.Threading.DispatcherPriority.Normal)
        Catch ex As Exception

        End Try
    End Sub
    Public Overrides Function ToSaveString() As String
        Return ""
    End Function
    Public Overrides Function GenerateTT() As String
        ' Three tab-aligned lines: title, connection state and TotalTags.
        Return "Remote Stations" & vbNewLine & "State:" & vbTab & vbTab & ConnectionState.ToString & vbNewLine & "Tags:" & vbTab & vbTab & CStr(TotalTags)
    End Function

    ''' <summary>
    ''' Merges station states from the last data response into Stations. The index of the first GUID
    ''' match is found under a lock on Stations, then Add or Merge runs on the form dispatcher.
    ''' Merge errors are swallowed so the remaining states are still processed.
    ''' </summary>
    Private Sub UpdateRemoteStation(StationStateList As List(Of RemoteStationStateObject))


        For Each remoteStation In StationStateList
            'Update remote station status
            Dim bFound As Boolean = False
            Dim ix As Integer = 0
            SyncLock Stations
                For Each s In Stations
                    If s.StationGUID = remoteStation.StationGUID Then

                        bFound = True
                        Exit For
                    End If
                    ' ix ends as the position of the match, e.g. 2 when the third station matches,
                    ' and is used with Stations.Item below.
                    ix += 1
                Next
            End SyncLock


            If Not bFound Then
                Dim newStation As New mXMLStationObject(remoteStation, MyParent)
                Dim bdone As Action = Sub()

                                          Stations.Add(newStation)
                                      End Sub
                MyParent.MyForm.Dispatcher.Invoke(bdone, Windows.Threading.DispatcherPriority.Normal)
            Else
                Dim bdone As Action = Sub()
                                          Try
                                              Stations.Item(ix).Merge(remoteStation)
                                          Catch ex As Exception

                                          End Try
                                      End Sub
                MyParent.MyForm.Dispatcher.Invoke(bdone, Windows.Threading.DispatcherPriority.Normal)
            End If

        Next

    End Sub

#End Region
#Region "BGW"
    Private Sub bgwCheckServer_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        CheckServer()
    End Sub
    ''' <summary>
    ''' Performs one poll and is skipped while the server is down or the parent is loading. It logs
    ''' in when there is no login or its LicID is not positive. Then it pages tag data, updates
    ''' stations and counters, closes the tag stream, refreshes reader states through UpdateConfig,
    ''' and closes or aborts the client. Each stage has its own Try, so a logged failure in one
    ''' still lets the later stages run.
    ''' </summary>
    Private Sub bgwListener_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        If isServerUp And Not MyParent.FLAG_ISLOADING Then
            Dim proceed As Boolean = True
            Dim geoDPS As New MyDPSWebserviceClient

            'Check 
            '1) webservice running
            '2) Key is still valid
            '3) New data for unique station
            '4) Config file for new stations
            '5) Add tag to tagcounter

            'Login
            If XMLLoginObject Is Nothing Then
                proceed = False
            ElseIf XMLLoginObject.YourKey.LicID <= 0 Then
                proceed = False
            End If
            If Not proceed Then
                Try
                    ' Ping's result is not checked; if it throws, the outer Catch reports it and
                    ' login waits for the next poll.
                    geoDPS.Ping()
                    Try
                        XMLLoginObject = geoDPS.RemoteServices_Login(MyParent.Settings.Licence)
                    Catch ex As Exception
                        LogIt("bgwListener_DoWork :: Unable to log into webservice:" & vbNewLine & ex.Message)
                    End Try


                    If Not XMLLoginObject Is Nothing Then
                        ' On the form dispatcher this copies the key token and web licence count,
                        ' rebuilds XMLAllEvents from CurrentEvents, and sets XMLSelectedEvent to
                        ' the entry whose ID matches XMLSelectedEventID.
                        Dim t As New Action(Sub()
                                                MyParent.Settings.XMLKeyToken = XMLLoginObject.YourKey.Webkey
                                                MyParent.Settings.XMLNoWebLics = XMLLoginObject.NoWebEvents

                                                MyParent.Settings.XMLAllEvents.Clear()

                                                For Each ev In XMLLoginObject.CurrentEvents
                                                    Dim eNew As New EventObject
                                                    ' EventDateLong is a tick count, converted to a Date
                                                    ' here.
                                                    eNew.EventDate = New Date(ev.EventDateLong)
                                                    eNew.EventDateLong = ev.EventDateLong
                                                    eNew.EventID = ev.EventID
                                                    eNew.EventName = ev.EventName
                                                    eNew.Description = ev.Description
                                                    eNew.CacheInMemory = ev.CacheInMemory
                                                    eNew.EventGUID = ev.EventGUID
                                                    eNew.EventLicID = ev.EventLicID
                                                    eNew.EventOrganiser = ev.EventOrganiser
                                                    eNew.Region = ev.Region
                                                    eNew.ShowOnWebsite = ev.ShowOnWebsite
                                                    eNew.MaxCheckpoints = ev.MaxCheckpoints
                                                    MyParent.Settings.XMLAllEvents.Add(eNew)
                                                    If MyParent.Settings.XMLSelectedEventID > 0 And eNew.EventID = MyParent.Settings.XMLSelectedEventID Then
                                                        MyParent.Settings.XMLSelectedEvent = eNew
                                                    End If
                                                Next

                                            End Sub)
                        MyParent.MyForm.Dispatcher.Invoke(t, Windows.Threading.DispatcherPriority.Normal)
                    End If
                Catch ex As Exception
                    MyParent.DebugData("bgwListener_DoWork :: Unable to process loginobject" & vbNewLine & ex.Message, True)
                End Try
                System.Threading.Thread.Sleep(100)
            End If

            If Not XMLLoginObject Is Nothing Then
                If XMLLoginObject.YourKey.LicID > 0 Then
                    Try
                        Dim uCount As Integer = 0
                        Dim AllDone As Boolean = False
                        Dim xList As New List(Of mKeyPairInt)
                        Dim iSendCounter As Integer
                        Dim SS() As RemoteStationStateObject
                        ' Requests pages from FromID until a page returns no tags. FromID moves to
                        ' LastID only after a non-empty page, so the final empty page leaves it
                        ' unchanged.
                        Do
                            uCount = 0
                            Dim dRet As GetRemoteDataResponseObject

                            dRet = geoDPS.RemoteServices_GetRemoteData(MyParent.Settings.XMLKeyToken, FromID, MyParent.Settings.XMLSelectedEventID)
                            For Each t In dRet.Tags
                                'CSV = ID;CheckpointName


                                If MyParent.Settings.OverwriteCheckpoint Then
                                    ' With OverwriteCheckpoint the file line holds just the tag;
                                    ' otherwise it holds "tag;checkpoint".
                                    SaveTagToFile(t.Tag)
                                Else
                                    SaveTagToFile(t.Tag & ";" & t.Checkpoint) 'csv 1 col rfid 2nd col = icp
                                End If

                                MyParent.TagHandler.NewAddTag(New mBaseTag(t.Tag, t.Checkpoint))

                                Dim bAddNew As Boolean = False
                                Dim iCounter As Integer
                                ' xList keeps one count per checkpoint name: tags at A, A and B
                                ' give A:2 and B:1.
                                For Each k In xList
                                    If k.KeyName = t.Checkpoint Then
                                        k.KeyValue += 1
                                        bAddNew = True
                                        Exit For
                                    End If
                                    iCounter += 1
                                Next
                                If Not bAddNew Then
                                    xList.Add(New mKeyPairInt(t.Checkpoint, 1))
                                End If

                                uCount += 1
                                iSendCounter += 1
                                ' Counts are pushed in chunks. iSendCounter passes 500 on the
                                ' 501st tag, so 1200 tags trigger updates after tags 501 and 1002,
                                ' and the last 198 are sent after the loop.
                                If iSendCounter > 500 Then
                                    If xList.Count > 0 Then
                                        'Cycle through tags and update current station status! And checkpoint status
                                        UpdateCounters(xList)
                                        xList.Clear()
                                    End If
                                    iSendCounter = 0
                                End If
                            Next

                            If uCount > 0 Then
                                FromID = dRet.LastID
                            End If
                            ' Overwritten on each pass, so SS holds the station states of the
                            ' final response, the one that returned no tags.
                            SS = dRet.RemoteStationStates

                        Loop Until uCount = 0 Or AllDone

                        ' FromID is saved once after all pages, not per page.
                        SaveFromID()
                        If Not SS Is Nothing Then
                            UpdateRemoteStation(SS.ToList)
                        End If
                        If xList.Count > 0 Then
                            UpdateCounters(xList)
                            xList.Clear()
                        End If

                        If Not sw Is Nothing Then
                            Try
                                sw.Flush()
                            Catch ex As Exception

                            End Try
                        End If

                    Catch ex As Exception
                        MyParent.DebugData("Error receiving remote tag data" & vbNewLine & ex.Message, True)
                    End Try


                    ' Within a logged-in poll the stream is flushed, closed and cleared whether or
                    ' not receiving succeeded.
                    Try
                        If Not sw Is Nothing Then
                            sw.Flush()
                            sw.Close()
                            sw = Nothing
                        End If
                    Catch ex As Exception

                    End Try
                    'Explicit close stream.

                    'Read remoteconfig

                    'Adjust station status


                    Try
                        UpdateConfig()
                    Catch ex As Exception
                        MyParent.DebugData("Unable to update station status" & vbNewLine & ex.Message, True)
                    End Try
                End If
            End If

            Try
                ' Close is only tried on a client in the Opened state. Any other state is
                ' aborted, and errors are ignored.
                If geoDPS.State = ServiceModel.CommunicationState.Opened Then geoDPS.Close() Else geoDPS.Abort()
            Catch ex As Exception

            End Try

        End If
    End Sub
    Private Sub bgwListener_Done(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' Raises Settings.TagLocation to TagLoc when it is lower; it is never lowered here.
        If MyParent.Settings.TagLocation < TagLoc Then MyParent.Settings.TagLocation = CInt(TagLoc)
    End Sub
#End Region
    Private Sub tmrListen_Tick(sender As Object, e As System.EventArgs)
        ' Stopping first keeps a slow CheckConn from stacking ticks.
        tmrListen.Stop()
        iPingDelayTimer -= 1
        ' With iPingDelayMax at 2 the connection is checked on ticks 1, 3, 5 and so on.
        If iPingDelayTimer <= 0 Then
            CheckConn()
            iPingDelayTimer = iPingDelayMax
        End If
        ' The listener starts only when XML is enabled and the last server check succeeded, and
        ' not while a previous poll is still running.
        If MyParent.Settings.XMLEnable And isServerUp Then
            Try
                If Not bgwListen.IsBusy Then bgwListen.RunWorkerAsync()
            Catch ex As Exception

            End Try

        End If

        tmrListen.Start()
    End Sub
#End Region

    Property DoShowStations As DoShowStationsCommand
    Property DoResetNewTagCount As DoResetNewTagCountCommand
    Property DoSendMessage As DoSendMessageCommand

    Private Sub WireupCommands()
        DoShowStations = New DoShowStationsCommand(Me)
        DoResetNewTagCount = New DoResetNewTagCountCommand(Me)
        DoSendMessage = New DoSendMessageCommand(Me)

    End Sub

    Private _InputText As String = ""
    Public Property brushNormalBack As Windows.Media.Brush
        Get
            Return _brushNormalBack
        End Get
        Set(value As Windows.Media.Brush)
            _brushNormalBack = value
            OnPropertyChanged("brushNormalBack")
        End Set
    End Property

    Public Property brushSelectedBack As Windows.Media.Brush
        Get
            Return _brushSelectedBack
        End Get
        Set(value As Windows.Media.Brush)
            _brushSelectedBack = value
            OnPropertyChanged("brushSelectedBack")
        End Set
    End Property

    ''' <summary>
    ''' Sets up the name, reader type, commands and brushes, then reads TagLoc and FromID from
    ''' settings and wires both workers and the timer. The timer starts last, so the first tick
    ''' finds everything wired. A brush stays Nothing when its resource key is not found, because
    ''' TryFindResource returns Nothing then.
    ''' </summary>
    Sub New(sLogPath As String, DF As vmMainWindow)
        MyBase.New(sLogPath, DF)
        Name = "RemoteStations"
        ReaderType = ReaderTypes.Remote
        WireupCommands()
        brushNormalBack = CType(MyParent.MyForm.TryFindResource("ItemBackground"), Windows.Media.Brush)
        brushSelectedBack = CType(MyParent.MyForm.TryFindResource("SelectedBackGround"), Windows.Media.Brush)
        TagLoc = MyParent.Settings.TagLocation
        bgwListen = New System.ComponentModel.BackgroundWorker
        AddHandler bgwListen.DoWork, AddressOf bgwListener_DoWork
        AddHandler bgwListen.RunWorkerCompleted, AddressOf bgwListener_Done
        bgwCheckServer = New ComponentModel.BackgroundWorker
        AddHandler bgwCheckServer.DoWork, AddressOf bgwCheckServer_DoWork

        tmrListen = New Windows.Threading.DispatcherTimer
        ' Five-second interval; with the countdown, CheckConn runs on every second tick, about
        ' every ten seconds.
        tmrListen.Interval = New TimeSpan(0, 0, 5)

        AddHandler tmrListen.Tick, AddressOf tmrListen_Tick
        FromID = MyParent.Settings.XMLFromID

        LogFileName = "RemoteStations.txt"
        tmrListen.Start()


    End Sub


End Class

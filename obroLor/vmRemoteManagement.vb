' Runs the remote management tab. On construction it collects the unique checkpoint names from the
' parent's distances and shows a starting panel. It then starts a worker thread that checks
' internet and web service reachability, logs in with the licence, and downloads readers, stations
' and events. Results are built on the worker thread and copied into the bound collections through
' the application dispatcher. A one-second DispatcherTimer re-launches the init thread until
' FLAGInitDone is set. After ShowCompleted it resolves the selected event and counts pbValue down,
' then replaces the start panel with an edit or a new panel.
Imports System.Collections.ObjectModel
Imports System.Data
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net.NetworkInformation
Imports System.Windows.Media.Animation

Public Class vmRemoteManagement
    Inherits mBase

    ''' <summary>
    ''' Pack URIs into this assembly's images: grey means not checked yet, green means the check
    ''' passed, red means it failed; every status icon property starts grey.
    ''' </summary>
    Const IconGrey As String = "/obroLor;component/Images/IconSmallGray.png"
    Const IconGreen As String = "/obroLor;component/Images/IconSmallGreenConnected1.png"
    Const IconRed As String = "/obroLor;component/Images/IconSmallError.png"

    ''' <summary>
    ''' Set only after DownloadStuff obtains a login object and finishes the UI update; cleared by
    ''' StopService. The timer tick re-launches the init thread while it is False.
    ''' </summary>
    Dim FLAGInitDone As Boolean = False


    ''' <summary>
    ''' Assigned and started in the constructor, so StartService's IsAlive test always has a thread
    ''' object to query.
    ''' </summary>
    Dim threadInit As Thread

    ''' <summary>
    ''' Created in the constructor with a one-second interval; each tick stops it first, and it is
    ''' started again only by threadprocInitService or by the tick itself.
    ''' </summary>
    Dim tmrDefault As DispatcherTimer

    ''' <summary>
    ''' Acts only when XML is enabled and init has not finished, and starts a new init thread only
    ''' if the previous one has ended, so this method never runs two init threads at once.
    ''' </summary>
    Public Sub StartService()
        If MyParent.Settings.XMLEnable And FLAGInitDone = False Then
            If Not threadInit.IsAlive Then
                threadInit = New Thread(AddressOf threadprocInitService)
                threadInit.Start()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Only flags change here; clearing FLAGInitDone lets a later StartService call or timer tick
    ''' run the initialisation again.
    ''' </summary>
    Public Sub StopService()
        isRunning = False
        FLAGInitDone = False
    End Sub

#Region "Init"

    Private _PanelStarting As mPanelRemoteStart
    Private _MyParent As vmMainWindow

    ''' <summary>
    ''' Filled from LoginObject.NoWebEvents during DownloadStuff.
    ''' </summary>
    Private _NoWebLics As Integer = 0

    ''' <summary>
    ''' Written by CheckServerUp on the UI thread together with iconServerConn.
    ''' </summary>
    Private _isServerUp As Boolean = False
    Private _isRunning As Boolean = False

    Public Property MyParent() As vmMainWindow
        Get
            Return _MyParent
        End Get
        Set(ByVal Value As vmMainWindow)
            _MyParent = Value
            OnPropertyChanged("MyParent")
        End Set
    End Property

    Public Property isServerUp As Boolean
        Get
            Return _isServerUp
        End Get
        Set(value As Boolean)
            _isServerUp = value
            OnPropertyChanged("isServerUp")
        End Set
    End Property

    Public Property isRunning As Boolean
        Get
            Return _isRunning
        End Get
        Set(value As Boolean)
            _isRunning = value
            OnPropertyChanged("isRunning")
        End Set
    End Property
    ''' <summary>
    ''' Result of RemoteServices_Login; its YourKey.Webkey authorises the reader and station calls,
    ''' and the tick reads its CurrentEvents once ShowCompleted is True.
    ''' </summary>
    Private _LoginObject As wsDPS.pelviRiaLoginObject
    Public Property LoginObject As wsDPS.pelviRiaLoginObject
        Get
            Return _LoginObject
        End Get
        Set(value As wsDPS.pelviRiaLoginObject)
            _LoginObject = value
            OnPropertyChanged("LoginObject")
        End Set
    End Property
    ''' <summary>
    ''' Holds the stations whose EventID equals the selected event; these are separate instances
    ''' from the ones in Stations and keep their checkpoints, which CheckValidation walks.
    ''' </summary>
    Private _ReaderConfig As ObservableCollection(Of mRemoteStationObject) = New ObservableCollection(Of mRemoteStationObject)
    Public Property ReaderConfig As ObservableCollection(Of mRemoteStationObject)
        Get
            Return _ReaderConfig
        End Get
        Set(value As ObservableCollection(Of mRemoteStationObject))
            _ReaderConfig = value
            OnPropertyChanged("ReaderConfig")
        End Set
    End Property
    ''' <summary>
    ''' Every downloaded station, with checkpoints cleared; its isVisbile flags are set by
    ''' CheckValidation.
    ''' </summary>
    Private _Stations As ObservableCollection(Of mRemoteStationObject) = New ObservableCollection(Of mRemoteStationObject)
    Public Property Stations As ObservableCollection(Of mRemoteStationObject)
        Get
            Return _Stations
        End Get
        Set(value As ObservableCollection(Of mRemoteStationObject))
            _Stations = value
            OnPropertyChanged("Stations")
        End Set
    End Property

    ''' <summary>
    ''' A LINQ query assigned by DoSearch; it is deferred, so it is re-evaluated each time a binding
    ''' enumerates it.
    ''' </summary>
    Private _StationsList As IEnumerable(Of mRemoteStationObject)
    Public Property StationsList As IEnumerable(Of mRemoteStationObject)
        Get
            Return _StationsList
        End Get
        Set(value As IEnumerable(Of mRemoteStationObject))
            _StationsList = value
            OnPropertyChanged("StationsList")
        End Set
    End Property

    Private _Readers As ObservableCollection(Of mRemoteReaderObject) = New ObservableCollection(Of mRemoteReaderObject)
    Public Property Readers As ObservableCollection(Of mRemoteReaderObject)
        Get
            Return _Readers
        End Get
        Set(value As ObservableCollection(Of mRemoteReaderObject))
            _Readers = value
            OnPropertyChanged("Readers")
        End Set
    End Property

    Private _ReaderList As IEnumerable(Of mRemoteReaderObject)
    Public Property ReaderList As IEnumerable(Of mRemoteReaderObject)
        Get
            Return _ReaderList
        End Get
        Set(value As IEnumerable(Of mRemoteReaderObject))
            _ReaderList = value
            OnPropertyChanged("ReaderList")
        End Set
    End Property


    ''' <summary>
    ''' Unique checkpoint names, in first-seen order, built once in the constructor.
    ''' </summary>
    Private _CheckpointsList As ObservableCollection(Of String) = New ObservableCollection(Of String)
    Public Property CheckpointsList As ObservableCollection(Of String)
        Get
            Return _CheckpointsList
        End Get
        Set(value As ObservableCollection(Of String))
            _CheckpointsList = value
            OnPropertyChanged("CheckpointsList")
        End Set
    End Property

    Public Property NoWebLics As Integer
        Get
            Return _NoWebLics
        End Get
        Set(value As Integer)
            _NoWebLics = value
            OnPropertyChanged("NoWebLics")
        End Set
    End Property



#End Region

#Region "Value Bindings"
    ''' <summary>
    ''' Starts as PanelStarting and is replaced by the timer tick when the countdown ends.
    ''' </summary>
    Private _SelectedPanel As mBase
    Public Property SelectedPanel As mBase
        Get
            Return _SelectedPanel
        End Get
        Set(value As mBase)
            _SelectedPanel = value
            OnPropertyChanged("SelectedPanel")
        End Set
    End Property

    ''' <summary>
    ''' The setter raises no change notification; it is only assigned in the constructor before
    ''' SelectedPanel is set.
    ''' </summary>
    Public Property PanelStarting As mPanelRemoteStart
        Get
            Return _PanelStarting
        End Get
        Set(value As mPanelRemoteStart)
            _PanelStarting = value
        End Set
    End Property

    Private _iconInetConn As String = IconGrey
    Public Property iconInetConn As String
        Get
            Return _iconInetConn
        End Get
        Set(value As String)
            _iconInetConn = value
            OnPropertyChanged("iconInetConn")
        End Set
    End Property


    Private _iconServerConn As String = IconGrey
    Public Property iconServerConn As String
        Get
            Return _iconServerConn
        End Get
        Set(value As String)
            _iconServerConn = value
            OnPropertyChanged("iconServerConn")
        End Set
    End Property

    Private _iconConfigDL As String = IconGrey
    Public Property iconConfigDL As String
        Get
            Return _iconConfigDL
        End Get
        Set(value As String)
            _iconConfigDL = value
            OnPropertyChanged("iconConfigDL")
        End Set
    End Property
#End Region

#Region "Threads"
    ''' <summary>
    ''' Runs two independent checks. The ping only sets the internet icon; if it throws, the icon
    ''' stays as it was. The return value comes solely from the web service Ping call.
    ''' </summary>
    Private Function CheckServerUp() As Boolean
        Dim res2 As PingReply
        Dim retval As Boolean = False

        Try
            Using pingSender As New System.Net.NetworkInformation.Ping()
                res2 = pingSender.Send("www.google.com", 3000)
            End Using
            ' Invoke is synchronous, so the worker waits here until the icon is set on the UI
            ' thread.
            My.Application.Dispatcher.Invoke(New System.Action(Sub()
                                                                   If (res2.Status = IPStatus.Success) Then
                                                                       iconInetConn = IconGreen


                                                                   Else
                                                                       iconInetConn = IconRed

                                                                   End If
                                                               End Sub), System.Windows.Threading.DispatcherPriority.Normal)

        Catch ex As Exception


        End Try

        ' Declared outside the Try so the Catch can abort a client whose creation or call failed.
        Dim wClient As wsDPS.MyDPSWebserviceClient = Nothing
        Try

            wClient = New wsDPS.MyDPSWebserviceClient

            ' Only the exact reply "Pong" counts as the server being up; any other reply leaves
            ' retval False.
            If wClient.Ping = "Pong" Then
                retval = True
            End If

            Try
                ' Close is called only on an opened channel, any other is aborted, and a failure
                ' while closing does not change the result.
                If wClient.State = ServiceModel.CommunicationState.Opened Then wClient.Close() Else wClient.Abort()
            Catch ex As Exception

            End Try


        Catch ex As Exception
            ' Any exception while creating or calling the client means the server is reported
            ' down.
            retval = False
            If wClient IsNot Nothing Then wClient.Abort()

        End Try

        ' Publishes the result on the UI thread, setting isServerUp before the icon that depends
        ' on it.
        My.Application.Dispatcher.Invoke(New System.Action(Sub()

                                                               isServerUp = retval
                                                               If isServerUp Then
                                                                   iconServerConn = IconGreen


                                                               Else
                                                                   iconServerConn = IconRed

                                                               End If


                                                           End Sub), System.Windows.Threading.DispatcherPriority.Normal)



        Return retval

    End Function

    Private _Messages As mUserMessageObject
    Public Property Messages() As mUserMessageObject
        Get
            Return _Messages
        End Get
        Set(ByVal Value As mUserMessageObject)
            _Messages = Value
            OnPropertyChanged("Messages")
        End Set
    End Property
    ''' <summary>
    ''' Callable from the worker thread; a new message object is assigned each time so bindings
    ''' always see a change.
    ''' </summary>
    Public Sub SetMessage(Message As String, Icon As MessageIcons)
        My.Application.Dispatcher.Invoke(New System.Action(Sub()

                                                               Messages = New mUserMessageObject(Message, Icon)

                                                           End Sub), System.Windows.Threading.DispatcherPriority.Normal)


    End Sub


    ''' <summary>
    ''' Runs synchronously on the UI thread. Each station in ReaderConfig hides its matching entry
    ''' in Stations, and the readers under its checkpoints are collected. With ParseAll False, the
    ''' scan of Stations stops at the first match and unmatched stations keep their current flag.
    ''' With ParseAll True, a station absent from ReaderConfig is set visible. Example: config {A}
    ''' and Stations {A, B} give A hidden; B becomes visible only with ParseAll.
    ''' </summary>
    Public Sub CheckValidation(Optional ParseAll As Boolean = False)
        My.Application.Dispatcher.Invoke(New System.Action(Sub()

                                                               'Make a list of all visible items
                                                               Dim visibleReaders As List(Of String) = New List(Of String)

                                                               For Each re As mRemoteStationObject In ReaderConfig
                                                                   For Each stat As mRemoteStationObject In Stations
                                                                       If stat.StationGUID = re.StationGUID Then
                                                                           stat.isVisbile = False
                                                                           For Each ch As mRemoteCheckpointObject In re.Checkpoints
                                                                               For Each rd As mRemoteReaderObject In ch.Readers
                                                                                   visibleReaders.Add(rd.ReaderName)

                                                                               Next
                                                                           Next
                                                                           If Not ParseAll Then Exit For
                                                                       Else
                                                                           If ParseAll AndAlso Not ReaderConfig.Any(Function(c) c.StationGUID = stat.StationGUID) Then stat.isVisbile = True
                                                                       End If


                                                                   Next
                                                               Next

                                                               ' Every reader is first made visible, then hidden if
                                                               ' its name was collected. Matching is by ReaderName,
                                                               ' so with collected {"R1"} both readers named R1 are
                                                               ' hidden and R2 stays visible.
                                                               For Each r As mRemoteReaderObject In Readers
                                                                   r.isVisbile = True
                                                                   For Each rr As String In visibleReaders
                                                                       If r.ReaderName = rr Then
                                                                           r.isVisbile = False
                                                                           Exit For


                                                                       End If
                                                                   Next
                                                               Next
                                                               ' Rebuilds the filtered lists inside the same
                                                               ' UI-thread action, after all flags are final.
                                                               DoSearch()
                                                           End Sub), System.Windows.Threading.DispatcherPriority.Normal)

    End Sub

    ''' <summary>
    ''' Assigns fresh query objects so their setters raise change notifications; the bound lists
    ''' then re-enumerate only visible items, sorted by name.
    ''' </summary>
    Public Sub DoSearch()

        StationsList = From x As mRemoteStationObject In Stations Where x.isVisbile Order By x.StationName Select x
        ReaderList = From x As mRemoteReaderObject In Readers Where x.isVisbile Order By x.ReaderName Select x


    End Sub

    ''' <summary>
    ''' Runs on the worker thread. A failed login is swallowed and leaves LoginObject as it was,
    ''' which is Nothing on the first run. Readers and stations are built into local lists first and
    ''' published to the bound collections in one dispatcher call.
    ''' </summary>
    Public Sub DownloadStuff()
        Dim w As wsDPS.MyDPSWebserviceClient
        w = New wsDPS.MyDPSWebserviceClient
        ' Reused as a running index, first for readers and then, after being reset, for stations.
        Dim ReaderIndex As Integer = 0
        Try
            LoginObject = w.RemoteServices_Login(MyParent.Settings.Licence)
        Catch ex As Exception

        End Try

        If Not LoginObject Is Nothing Then

            Dim newConf As List(Of mRemoteStationObject)
            newConf = New List(Of mRemoteStationObject)


            Dim newReaders As List(Of mRemoteReaderObject)
            newReaders = New List(Of mRemoteReaderObject)


            Dim newStations As List(Of mRemoteStationObject)
            newStations = New List(Of mRemoteStationObject)


            Try
                ' If this call fails partway, the message is shown and newReaders keeps whatever
                ' was added before the exception; that partial list is still published below.
                Dim readerItems() As wsDPS.pelviRiaReaderObject = w.RemoteServices_GetReaders(LoginObject.YourKey.Webkey)
                For Each import In readerItems
                    Dim re As mRemoteReaderObject = New mRemoteReaderObject(Me, import)
                    re.Index = ReaderIndex
                    newReaders.Add(re)

                    ReaderIndex += 1

                Next

            Catch ex As Exception
                SetMessage("Unable to read reader data from webservice:" & vbNewLine & ex.Message, MessageIcons.icError)
            End Try

            'Display all stations and cp's per station 
            '
            ReaderIndex = 0
            Try
                ' A station of the selected event is constructed twice: one copy goes to newConf
                ' with Index equal to its position there, and the Stations copy is collapsed.
                ' Example: with station events 5, 7, 5 and selected event 5, the newConf indices
                ' are 0 and 1 and the Stations indices are 0, 1 and 2.
                Dim stats() As wsDPS.RemoteStationObject = w.RemoteServices_GetRemoteStations(LoginObject.YourKey.Webkey)
                For Each import In stats
                    Dim pp As mRemoteStationObject = New mRemoteStationObject(Me, import)
                    pp.Index = ReaderIndex
                    If pp.EventID = MyParent.Settings.XMLSelectedEventID Then
                        Dim qq As mRemoteStationObject = New mRemoteStationObject(Me, import)
                        qq.Index = newConf.Count
                        newConf.Add(qq)
                        pp.StationVisibility = Visibility.Collapsed
                    Else
                        pp.StationVisibility = Visibility.Visible

                    End If
                    ' Only the Stations copy loses its checkpoints; the newConf copy keeps them
                    ' for CheckValidation.
                    pp.Checkpoints.Clear()
                    newStations.Add(pp)
                    ReaderIndex += 1

                Next


            Catch ex As Exception
                SetMessage("Unable to read station data from webservice:" & vbNewLine & ex.Message, MessageIcons.icError)
            End Try


            ' Everything bound to the UI is replaced inside this single synchronous call,
            ' including the stored key token and the settings' event list.
            My.Application.Dispatcher.Invoke(New System.Action(Sub()

                                                                   'Update Webkey
                                                                   MyParent.Settings.XMLKeyToken = LoginObject.YourKey.Webkey
                                                                   NoWebLics = LoginObject.NoWebEvents

                                                                   AllEvents.Clear()
                                                                   MyParent.Settings.XMLAllEvents.Clear()
                                                                   For Each ev As wsDPS.EventObject In LoginObject.CurrentEvents
                                                                       Dim ee As mRemoteEventObject
                                                                       ee = New mRemoteEventObject(ev)
                                                                       MyParent.Settings.XMLAllEvents.Add(ee.ToDPSObject)
                                                                       ' Only the event matching XMLSelectedEventID is
                                                                       ' marked current; the tick later picks it as
                                                                       ' ActiveEvent.
                                                                       If ee.EventID = MyParent.Settings.XMLSelectedEventID Then
                                                                           ee.isCurrentEvent = True
                                                                           AllEvents.Add(ee)


                                                                       Else
                                                                           AllEvents.Add(New mRemoteEventObject(ev))

                                                                       End If
                                                                   Next

                                                                   ' Guards against the public setters having left a
                                                                   ' collection as Nothing before clearing it.
                                                                   If Readers Is Nothing Then Readers = New ObservableCollection(Of mRemoteReaderObject)
                                                                   Readers.Clear()

                                                                   For Each reader As mRemoteReaderObject In newReaders
                                                                       ' The Clone of each worker-built item is added
                                                                       ' rather than the item itself.
                                                                       Readers.Add(reader.Clone)

                                                                   Next

                                                                   If Stations Is Nothing Then Stations = New ObservableCollection(Of mRemoteStationObject)

                                                                   Stations.Clear()
                                                                   For Each stat As mRemoteStationObject In newStations
                                                                       Stations.Add(stat.Clone)

                                                                   Next

                                                                   If ReaderConfig Is Nothing Then ReaderConfig = New ObservableCollection(Of mRemoteStationObject)
                                                                   ReaderConfig.Clear()
                                                                   For Each conf As mRemoteStationObject In newConf
                                                                       ReaderConfig.Add(conf.Clone)

                                                                   Next

                                                                   ' ParseAll is False here, so only configured
                                                                   ' stations are hidden and no station is re-shown.
                                                                   CheckValidation()

                                                                   iconConfigDL = IconGreen
                                                                   ' Lets the timer tick start the panel countdown and
                                                                   ' makes threadprocInitService skip further work.
                                                                   ShowCompleted = True



                                                               End Sub), System.Windows.Threading.DispatcherPriority.Normal)
            ' Set after Invoke returns, so the bound collections are already populated when the
            ' tick sees init as done.
            FLAGInitDone = True
        Else
            ' No login means a red configuration icon. FLAGInitDone stays False, so the next tick
            ' retries the whole initialisation.
            My.Application.Dispatcher.Invoke(New System.Action(Sub()
                                                                   iconConfigDL = IconRed


                                                               End Sub), System.Windows.Threading.DispatcherPriority.Normal)
        End If

        ' Runs on both paths, so visibility is recomputed even when no login was obtained.
        CheckValidation()

        Try
            If w.State = ServiceModel.CommunicationState.Opened Then w.Close() Else w.Abort()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Does nothing once ShowCompleted is set. Otherwise, when the server answers, it downloads and
    ''' then starts the timer; when it does not, it only starts the timer, so the tick retries about
    ''' a second later.
    ''' </summary>
    Public Sub threadprocInitService()

        If Not ShowCompleted Then
            If CheckServerUp() Then

                DownloadStuff()
                tmrDefault.Start()
                Exit Sub
            Else
                tmrDefault.Start()

            End If

        End If

    End Sub

    Private _ShowCompleted As Boolean = False
    Public Property ShowCompleted As Boolean
        Get
            Return _ShowCompleted
        End Get
        Set(value As Boolean)
            _ShowCompleted = value
            OnPropertyChanged("ShowCompleted")
        End Set
    End Property

    ''' <summary>
    ''' Counts ticks after ShowCompleted. From 2, the first tick gives 1 and restarts the timer; the
    ''' second gives 0 and switches the panel.
    ''' </summary>
    Private _pbValue As Integer = 2
    Public Property pbValue As Integer
        Get
            Return _pbValue
        End Get
        Set(value As Integer)
            _pbValue = value
            OnPropertyChanged("pbValue")
        End Set
    End Property

    ''' <summary>
    ''' The timer is stopped first so each tick runs once. While init is not done, a new init thread
    ''' is launched, and that thread restarts the timer; failures to start it are ignored.
    ''' </summary>
    Private Sub tmrDefault_Tick(sender As Object, e As EventArgs)

        tmrDefault.Stop()
        If Not FLAGInitDone Then
            Try
                threadInit = New Thread(AddressOf threadprocInitService)
                threadInit.Start()
            Catch

            End Try
        End If

        ' SelectedEvent and ActiveEvent are resolved only while SelectedEvent is Nothing. If no
        ' event matches XMLSelectedEventID, both stay Nothing and the lookup repeats on later
        ' ticks.
        If ShowCompleted Then
            If SelectedEvent Is Nothing Then

                For Each evt As wsDPS.EventObject In LoginObject.CurrentEvents
                    If evt.EventID = MyParent.Settings.XMLSelectedEventID Then

                        SelectedEvent = evt
                        Exit For

                    End If


                Next


                For Each ev As mRemoteEventObject In AllEvents
                    If ev.isCurrentEvent Then
                        ActiveEvent = ev


                        Exit For
                    End If
                Next
            End If

            pbValue -= 1
            ' With XML enabled and a selected event ID above 0 the edit panel is shown; otherwise
            ' the new panel is. The timer is not restarted, which ends the tick cycle.
            If pbValue <= 0 Then

                'Determine which panel to show
                If MyParent.Settings.XMLEnable Then
                    If MyParent.Settings.XMLSelectedEventID > 0 Then

                        SelectedPanel = New mPanelRemoteEdit(Me)
                        Exit Sub
                    Else
                        SelectedPanel = New mPanelRemoteNew(Me)

                        Exit Sub
                    End If
                Else
                    SelectedPanel = New mPanelRemoteNew(Me)

                    Exit Sub
                End If

            Else
                tmrDefault.Start()

            End If

        End If

    End Sub

#End Region


#Region "Event Management"

    Private Sub WireupCommands()


    End Sub

#End Region


#Region "Event Management"

    ''' <summary>
    ''' Rebuilt from LoginObject.CurrentEvents on every successful download.
    ''' </summary>
    Private _AllEvents As ObservableCollection(Of mRemoteEventObject) = New ObservableCollection(Of mRemoteEventObject)
    Public Property AllEvents() As ObservableCollection(Of mRemoteEventObject)
        Get
            Return _AllEvents
        End Get
        Set(ByVal Value As ObservableCollection(Of mRemoteEventObject))
            _AllEvents = Value
            OnPropertyChanged("AllEvents")
        End Set
    End Property

    ''' <summary>
    ''' The web service event object matching XMLSelectedEventID, set by the timer tick.
    ''' </summary>
    Private _SelectedEvent As wsDPS.EventObject
    Public Property SelectedEvent() As wsDPS.EventObject
        Get
            Return _SelectedEvent
        End Get
        Set(ByVal Value As wsDPS.EventObject)
            _SelectedEvent = Value
            OnPropertyChanged("SelectedEvent")
        End Set
    End Property

    ''' <summary>
    ''' The AllEvents entry marked isCurrentEvent, set in the same tick as SelectedEvent.
    ''' </summary>
    Private _ActiveEvent As mRemoteEventObject
    Public Property ActiveEvent() As mRemoteEventObject
        Get
            Return _ActiveEvent
        End Get
        Set(ByVal Value As mRemoteEventObject)
            _ActiveEvent = Value
            OnPropertyChanged("ActiveEvent")
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Order matters here. MyParent is set first because the checkpoint loop reads its Distances.
    ''' The timer is created before the init thread starts because threadprocInitService calls
    ''' tmrDefault.Start.
    ''' </summary>
    Public Sub New(DF As vmMainWindow)
        MyParent = DF

        'Load command event handlers
        WireupCommands()


        'Set up default panel for this tab
        PanelStarting = New mPanelRemoteStart(Me)
        SelectedPanel = PanelStarting


        tmrDefault = New DispatcherTimer()
        tmrDefault.Interval = New TimeSpan(0, 0, 1)
        AddHandler tmrDefault.Tick, AddressOf tmrDefault_Tick

        ' A new collection is assigned before filling, so bindings are notified of the
        ' replacement.
        CheckpointsList = New ObservableCollection(Of String)

        'Add checkpoints
        For Each d As mDistanceObject In MyParent.Distances.Items.Select(Function(x) x)
            For Each ck In d.CheckPoints.Select(Function(x) x.CheckpointName)
                ' Linear scan for duplicates. Example: distances with checkpoints A, B and B, C
                ' yield A, B, C in first-seen order.
                Dim isDuplicate As Boolean = False
                For Each sExisting In CheckpointsList
                    If sExisting = ck Then
                        isDuplicate = True
                        Exit For

                    End If
                Next
                If Not isDuplicate Then
                    CheckpointsList.Add(ck)

                End If


            Next
        Next




        ' The first initialisation attempt starts immediately; any retries come from the timer
        ' tick.
        threadInit = New Thread(AddressOf threadprocInitService)
        threadInit.Start()

    End Sub


End Class

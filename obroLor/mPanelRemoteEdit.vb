' Backs a WPF panel for editing remote events, remote stations and readers held by a
' vmRemoteManagement parent. It copies the parent's events into its own list, lets the user pick,
' flag and save one event, and edits the parent's Stations, Readers and ReaderConfig collections.
' Each network action creates its own web service client, reports the outcome through
' MyParent.SetMessage, and then closes or aborts that client. The contestant upload builds its
' list on the UI thread, then a separate thread sends it in batches and reports progress back
' through the application dispatcher. The constructor creates the command objects and must build
' EventRegions and AllEvents before Init runs, because selecting an event matches its region
' against EventRegions.
Imports System.IO
Imports System.Windows.Input
Imports Microsoft.Win32


Public Class mPanelRemoteEdit
    Inherits mBase

#Region "Variables"


    ''' <summary>
    ''' Owning view model. It supplies the events, login key, Stations, Readers and ReaderConfig
    ''' collections and the message sink, and MyParent.MyParent supplies settings, contestants and
    ''' distances.
    ''' </summary>
    Private _MyParent As vmRemoteManagement
    Private _EventRegions As List(Of mLanguageObject)
    ''' <summary>
    ''' Filled by Init with the object that Clone returns for each parent event, so this list holds
    ''' those returned objects rather than the parent's own items.
    ''' </summary>
    Private _AllEvents As ObjectModel.ObservableCollection(Of mRemoteEventObject)
    ''' <summary>
    ''' Holds a deferred LINQ query over AllEvents, so every enumeration re-reads AllEvents in its
    ''' current order and contents.
    ''' </summary>
    Private _SortedEvents As IEnumerable(Of mRemoteEventObject)
    Private _SelectedEvent As mRemoteEventObject
    ''' <summary>
    ''' Snapshot of converted contestants. UploadContestantsToWeb replaces it with a new list on the
    ''' UI thread before it starts the worker thread, and threadprocUploadContestants only reads it.
    ''' </summary>
    Private csUp As New List(Of wsDPS.ContestantObject)
    ''' <summary>
    ''' Number of contestants the service accepted in the current upload. It is reset before the
    ''' worker starts and is raised only after an UpdateContestants call returns True.
    ''' </summary>
    Private iTotal As Integer = 0
    ''' <summary>
    ''' Seeded from LoginObject.NoWebEvents in the constructor by writing the field directly, so no
    ''' change notification is raised at construction.
    ''' </summary>
    Private _NoWebLics As Integer = 0
    ''' <summary>
    ''' Total number of contestants queued for the current upload, set from csUp.Count just before
    ''' the worker starts.
    ''' </summary>
    Private _UploadNoCont As Integer
    ''' <summary>
    ''' True from the start of an upload until the worker thread resets it through the dispatcher
    ''' after the last batch.
    ''' </summary>
    Private _isUploading As Boolean = False
    ''' <summary>
    ''' Running count of contestants already sent, including batches the service rejected. It is
    ''' changed only on the UI thread through Dispatcher.Invoke.
    ''' </summary>
    Private _UploadCurrentCount As Integer
    Private _SelectedStation As mRemoteStationObject
    Private _SelectedReader As mRemoteReaderObject
    ''' <summary>
    ''' Holds the image address found by GetDisplayEventImage, or Nothing when neither a .jpg nor a
    ''' .png image answered with 200.
    ''' </summary>
    Private _EventImageURL As String

#End Region

#Region "Properties"
    ''' <summary>
    ''' Assigned once in the constructor. It raises no change notification, so a binding does not
    ''' see a later replacement.
    ''' </summary>
    Public Property MyParent As vmRemoteManagement
        Get
            Return _MyParent
        End Get
        Set(value As vmRemoteManagement)
            _MyParent = value
        End Set
    End Property
    Public Property AllEvents As ObjectModel.ObservableCollection(Of mRemoteEventObject)
        Get
            Return _AllEvents
        End Get
        Set(value As ObjectModel.ObservableCollection(Of mRemoteEventObject))
            _AllEvents = value
            OnPropertyChanged("AllEvents")
        End Set
    End Property
    Public Property SortedEvents As IEnumerable(Of mRemoteEventObject)
        Get
            Return _SortedEvents
        End Get
        Set(value As IEnumerable(Of mRemoteEventObject))
            _SortedEvents = value
            OnPropertyChanged("SortedEvents")
        End Set
    End Property
    ''' <summary>
    ''' Selecting an event triggers work in a set order: notification, then a blocking image lookup,
    ''' then region matching.
    ''' </summary>
    Public Property SelectedEvent As mRemoteEventObject
        Get
            Return _SelectedEvent
        End Get
        Set(value As mRemoteEventObject)
            ' The field is stored first so that GetDisplayEventImage and SetCombo both read the
            ' newly selected event.
            _SelectedEvent = value
            OnPropertyChanged("SelectedEvent")
            ' Runs up to two HTTP HEAD requests on the calling thread, so each selection waits for
            ' those replies.
            GetDisplayEventImage()
            ' The value must not be Nothing, because its RegionObject is read here.
            SetCombo(_SelectedEvent.RegionObject)

        End Set
    End Property
    ''' <summary>
    ''' Filled in the constructor with the two regions the panel offers. There is no change
    ''' notification, so replacing the list after binding is not seen.
    ''' </summary>
    Public Property EventRegions As List(Of mLanguageObject)
        Get
            Return _EventRegions
        End Get
        Set(value As List(Of mLanguageObject))
            _EventRegions = value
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

    ''' <summary>
    ''' Each change raises a notification. Both writers follow it with
    ''' CommandManager.InvalidateRequerySuggested so that WPF re-evaluates command states.
    ''' </summary>
    Public Property isUploading As Boolean
        Get
            Return _isUploading
        End Get
        Set(value As Boolean)
            _isUploading = value
            OnPropertyChanged("isUploading")
        End Set
    End Property

    Public Property UploadNoCont As Integer
        Get
            Return _UploadNoCont
        End Get
        Set(value As Integer)
            _UploadNoCont = value
            OnPropertyChanged("UploadNoCont")
        End Set
    End Property
    Public Property UploadCurrentCount As Integer
        Get
            Return _UploadCurrentCount
        End Get
        Set(value As Integer)
            _UploadCurrentCount = value
            OnPropertyChanged("UploadCurrentCount")
        End Set
    End Property

    ''' <summary>
    ''' Station chosen in the UI. AddStationToConfig and DeleteStation set it back to Nothing after
    ''' they act on it.
    ''' </summary>
    Public Property SelectedStation As mRemoteStationObject
        Get
            Return _SelectedStation
        End Get
        Set(value As mRemoteStationObject)
            _SelectedStation = value
            OnPropertyChanged("SelectedStation")
        End Set
    End Property

    Public Property SelectedReader As mRemoteReaderObject
        Get
            Return _SelectedReader
        End Get
        Set(value As mRemoteReaderObject)
            _SelectedReader = value
            OnPropertyChanged("SelectedReader")
        End Set
    End Property

    ''' <summary>
    ''' Bound image address. GetDisplayEventImage leaves it unchanged when no event is selected.
    ''' </summary>
    Public Property EventImageURL As String
        Get
            Return _EventImageURL
        End Get
        Set(value As String)
            _EventImageURL = value
            OnPropertyChanged("EventImageURL")
        End Set
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Copies every parent event into AllEvents, selects the copy of the current event, then builds
    ''' the sorted view. AllEvents must already exist, and EventRegions must already be filled,
    ''' because the selection calls SetCombo.
    ''' </summary>
    Private Sub Init()

        For Each Item As mRemoteEventObject In MyParent.AllEvents
            AllEvents.Add(Item.Clone())

            ' When several parent events are flagged as current, each of them is selected in turn
            ' and the last one in the parent's order remains selected. When none is flagged,
            ' SelectedEvent stays Nothing.
            If Item.isCurrentEvent Then
                ' SelectedEvent is set to the clone just added to AllEvents, not to the parent's item.
                ' Edits through SelectedEvent therefore change the listed clone.
                SelectedEvent = AllEvents(AllEvents.Count - 1)
            End If
        Next

        ' Sorting runs after the loop so the query is assigned once with every clone present.
        SortEvents()
    End Sub

    Private Sub SortEvents()

        ' A Boolean sorts False before True, so Descending lists events shown on the website
        ' first, each group newest first. For example, a hidden event dated last week comes after
        ' a shown event dated last year.
        SortedEvents = From x In AllEvents Order By x.ShowOnWebsite Descending, x.EventDate Descending Select x

    End Sub


    ''' <summary>
    ''' Sends the selected event to the web service and, on success, records it in the settings as
    ''' the selected event when it is flagged current. SelectedEvent must not be Nothing.
    ''' </summary>
    Private Sub SaveNewEvent()

        Dim FWWeb As New wsDPS.MyDPSWebserviceClient

        ' A placeholder organiser is replaced with the licence from the settings before the
        ' conversion, so the object sent already carries it.
        If SelectedEvent.EventOrganiser = "Unknown" Then
            SelectedEvent.EventOrganiser = MyParent.MyParent.Settings.Licence
        End If


        Try
            ' The Boolean result, if any, is not inspected. Any call that returns without throwing
            ' leads to the saved message.
            FWWeb.UpdateEvent(MyParent.LoginObject.YourKey.Webkey, SelectedEvent.ToDPSObject)

            ' Runs only after the service call returns, so a failed save leaves the setting
            ' unchanged. The setting is written only when the event is current and its ID differs
            ' from the stored one.
            If SelectedEvent.isCurrentEvent And Not MyParent.MyParent.Settings.XMLSelectedEventID = SelectedEvent.EventID Then
                MyParent.MyParent.Settings.XMLSelectedEventID = SelectedEvent.EventID
            End If

            MyParent.SetMessage(SelectedEvent.EventName & " has been saved.", MessageIcons.icSaved)
        Catch ex As Exception
            MyParent.SetMessage("Unable to save " & SelectedEvent.EventName & vbCrLf & ex.Message, MessageIcons.icError)
        End Try

        Try
            ' Close is attempted only on an opened channel, any other channel is aborted, and
            ' any failure while closing is ignored.
            If FWWeb.State = ServiceModel.CommunicationState.Opened Then
                FWWeb.Close()
            Else
                FWWeb.Abort()
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Makes SelectedEvent the only current event among the listed clones. This changes local flags
    ''' only, so the server learns of it only when SaveNewEvent sends the event.
    ''' </summary>
    Private Sub SetCurrentActive()
        For Each Item As mRemoteEventObject In AllEvents
            If Item.isCurrentEvent Then
                Item.isCurrentEvent = False
            End If
        Next
        ' SelectedEvent is normally one of the AllEvents objects, because Init and the sorted view
        ' both hand out those objects. After the loop, exactly one item carries the flag.
        SelectedEvent.isCurrentEvent = True

    End Sub

    ''' <summary>
    ''' Looks up the selected event's image on the results site by its GUID and stores the first
    ''' address that answers, or Nothing.
    ''' </summary>
    Private Sub GetDisplayEventImage()
        If Not SelectedEvent Is Nothing Then
            ' The .jpg address is tried first, so when both files exist the .jpg wins. A .png
            ' needs two round trips.
            If RemoteFileExists("http://results.example/resultsv2/EventImages/" & SelectedEvent.EventGUID & ".jpg") Then
                'exists
                EventImageURL = "http://results.example/resultsv2/EventImages/" & SelectedEvent.EventGUID & ".jpg"
            ElseIf RemoteFileExists("http://results.example/resultsv2/EventImages/" & SelectedEvent.EventGUID & ".png") Then
                EventImageURL = "http://results.example/resultsv2/EventImages/" & SelectedEvent.EventGUID & ".png"
            Else
                'does not exist
                EventImageURL = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when a HEAD request to url returns status 200. Other 2xx codes compare as
    ''' False, and error statuses make GetResponse throw, which ends in the Catch block.
    ''' </summary>
    Private Function RemoteFileExists(url As String) As Boolean
        Try
            'Creating the HttpWebRequest
            Dim request = TryCast(System.Net.WebRequest.Create(url), System.Net.HttpWebRequest)
            'Setting the Request method HEAD, you can also use GET too.
            request.Method = "HEAD"
            'Getting the Web Response.
            Dim response = TryCast(request.GetResponse(), System.Net.HttpWebResponse)
            'Returns TRUE if the Status code == 200
            Dim bExists As Boolean = (response.StatusCode = System.Net.HttpStatusCode.OK)
            ' Closing the response releases the connection before the result is returned, so
            ' repeated checks do not hold connections open.
            response.Close()
            Return bExists
        Catch
            'Any exception will returns false.
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the contestant snapshot on the calling thread, sets the progress counters, and then
    ''' starts the worker thread that sends the snapshot in batches.
    ''' </summary>
    Private Sub UploadContestantsToWeb()

        ' Starts as Cumulative with index -1, so the first contestant always triggers a distance
        ' lookup.
        Dim CurrentLap As LapTypes = LapTypes.Cumulative
        Dim CurrentDistanceIndex As Integer = -1

        csUp = New List(Of wsDPS.ContestantObject)

        ' The snapshot is taken while holding the lock on the Items object, so other code that
        ' locks the same object cannot change the collection during the copy.
        SyncLock MyParent.MyParent.Contestants.Items
            For Each Item As mContestantObject In MyParent.MyParent.Contestants.Items

                ' The lap type is looked up only when the distance index changes between
                ' consecutive contestants. For the indexes 0, 0, 1, 1 there are two lookups, on
                ' the first and third contestant.
                If CurrentDistanceIndex <> Item.DistanceIndex Then
                    Try
                        ' A failed lookup, for example an index outside Distances.Items, keeps the
                        ' previous lap type. The index is still recorded, so the failed lookup is
                        ' not retried for that run of contestants.
                        CurrentLap = MyParent.MyParent.Distances.Items(Item.DistanceIndex).LapType
                    Catch ex As Exception

                    End Try
                    CurrentDistanceIndex = Item.DistanceIndex

                End If

                ' Each contestant is converted with its distance's lap type and a
                ' last-name-comma-first-name format.
                csUp.Add(Item.ToDPSObject(CurrentLap, FullnameTypes.LastnameCommaFirstname))

            Next

        End SyncLock

        ' The counters are set before the thread starts, so the worker and the bindings begin from
        ' a total of csUp.Count and a progress of zero.
        UploadNoCont = csUp.Count
        isUploading = True
        ' Makes WPF requery CanExecute on the commands now that isUploading is True.
        CommandManager.InvalidateRequerySuggested()
        UploadCurrentCount = 0
        iTotal = 0

        ' A plain Thread is a foreground thread by default, so the process stays alive until the
        ' upload finishes.
        Dim t As New Threading.Thread(AddressOf Me.threadprocUploadContestants)
        t.Start()

    End Sub

    ''' <summary>
    ''' Empties the parent's configuration, readers and stations on the UI thread, then starts
    ''' MyParent.DownloadStuff on a new thread, so that the download begins from empty collections.
    ''' </summary>
    Private Sub DownloadConfigFromWeb()
        MyParent.ReaderConfig.Clear()
        MyParent.Readers.Clear()
        MyParent.Stations.Clear()
        MyParent.ShowCompleted = False

        Dim t As New Threading.Thread(AddressOf MyParent.DownloadStuff)
        t.Start()

    End Sub

    ''' <summary>
    ''' Stamps every configured station with the active event's ID and sends the whole list in one
    ''' call. MyParent.ActiveEvent must not be Nothing.
    ''' </summary>
    Private Sub UploadConfigToWeb()

        Dim FWWeb As New wsDPS.MyDPSWebserviceClient

        Dim StationList As New List(Of wsDPS.RemoteStationObject)

        For Each station As mRemoteStationObject In MyParent.ReaderConfig
            ' This changes the local station objects themselves, not only the objects sent to the
            ' service.
            station.EventID = MyParent.ActiveEvent.EventID
            StationList.Add(station.ToDPSObject)
        Next

        Try
            ' Only a True result produces a message. A False result ends silently, and an
            ' exception shows the error text.
            If FWWeb.RemoteServices_SaveRemoteStations(MyParent.LoginObject.YourKey.Webkey, StationList.ToArray) Then

                MyParent.SetMessage("The web config has been saved.", MessageIcons.icInformation)
            End If

        Catch ex As Exception
            MyParent.SetMessage("Unable to save web config:" & vbCrLf & ex.Message, MessageIcons.icError)
        End Try

        Try
            If FWWeb.State = ServiceModel.CommunicationState.Opened Then
                FWWeb.Close()
            Else
                FWWeb.Abort()
            End If
            FWWeb = Nothing
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Reverses AddStationToConfig: it empties the configuration and makes every station and reader
    ''' visible again, then calls MyParent.DoSearch.
    ''' </summary>
    Private Sub ClearConfig()
        MyParent.ReaderConfig.Clear()
        For Each Stat As mRemoteStationObject In MyParent.Stations
            Stat.isVisbile = True
        Next
        For Each reader As mRemoteReaderObject In MyParent.Readers
            reader.isVisbile = True
        Next
        MyParent.DoSearch()


    End Sub

    ''' <summary>
    ''' Finds SelectedReader in MyParent.Readers by ReaderID, removes it on the server, and then
    ''' removes it from the local list. i holds the index of the first match.
    ''' </summary>
    Private Sub DeleteReader()
        Dim i As Integer
        Dim Cont As Boolean = False

        For Each reader As mRemoteReaderObject In MyParent.Readers
            If reader.ReaderID = SelectedReader.ReaderID Then
                ' this one 
                Cont = True
                Exit For
            End If
            i += 1
        Next

        ' When no reader matches, nothing is sent and no message is shown.
        If Cont Then


            Dim FWWeb As New wsDPS.MyDPSWebserviceClient

            Try
                ' The reader is removed locally only when the service call returns without
                ' throwing. On an exception it stays in the list and the error text is shown.
                FWWeb.RemoteServices_RemoveReader(MyParent.LoginObject.YourKey.Webkey, MyParent.Readers(i).ToDPSObject)
                MyParent.Readers.RemoveAt(i)
                MyParent.SetMessage("Reader was deleted.", MessageIcons.icInformation)
            Catch ex As Exception
                MyParent.SetMessage("Unable to delete reader:" & vbCrLf & ex.Message, MessageIcons.icError)
            End Try

            Try
                If FWWeb.State = ServiceModel.CommunicationState.Opened Then
                    FWWeb.Close()
                Else
                    FWWeb.Abort()
                End If

            Catch ex As Exception

            End Try


        End If

    End Sub

    ''' <summary>
    ''' Sends every reader in MyParent.Readers, not only the selected one, in a single call. A
    ''' success message follows any call that does not throw.
    ''' </summary>
    Private Sub SaveReader()

        Dim FWWeb As New wsDPS.MyDPSWebserviceClient
        Dim ReaderList As New List(Of wsDPS.pelviRiaReaderObject)

        For Each reader As mRemoteReaderObject In MyParent.Readers
            ReaderList.Add(reader.ToDPSObject)
        Next

        Try
            FWWeb.RemoteServices_SaveReaders(MyParent.LoginObject.YourKey.Webkey, ReaderList.ToArray)
            MyParent.SetMessage("Readers were saved.", MessageIcons.icInformation)
        Catch ex As Exception
            MyParent.SetMessage("Unable to save reader list:" & vbCrLf & ex.Message, MessageIcons.icError)
        End Try

        Try
            If FWWeb.State = ServiceModel.CommunicationState.Opened Then
                FWWeb.Close()
            Else
                FWWeb.Abort()
            End If

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Appends a new reader that belongs to MyParent and selects it. Nothing is sent to the server
    ''' until SaveReader runs.
    ''' </summary>
    Private Sub AddReader()

        MyParent.Readers.Add(New mRemoteReaderObject(MyParent))

        SelectedReader = MyParent.Readers(MyParent.Readers.Count - 1)


    End Sub

    ''' <summary>
    ''' Removes SelectedStation on the server and then from MyParent.Stations, matched by
    ''' StationGUID. SelectedStation must not be Nothing.
    ''' </summary>
    Private Sub DeleteStation()

        Dim FWWeb As New wsDPS.MyDPSWebserviceClient

        Dim i As Integer

        Try
            ' The result decides only whether a message is shown. The local removal below runs
            ' whenever the call returns without throwing.
            If FWWeb.RemoteServices_RemoveRemoteStation(MyParent.LoginObject.YourKey.Webkey, SelectedStation.ToDPSObject) Then


                MyParent.SetMessage("Station was saved.", MessageIcons.icInformation)
            End If

            Dim Found As Boolean = False
            For Each Stat As mRemoteStationObject In MyParent.Stations
                If Stat.StationGUID = SelectedStation.StationGUID Then
                    Found = True
                    Exit For
                End If
                i += 1
            Next

            ' The selection is cleared before the station leaves the list, and i is the index of
            ' the first station with the matching GUID.
            If Found Then
                SelectedStation = Nothing
                MyParent.Stations.RemoveAt(i)
            End If

        Catch ex As Exception
            MyParent.SetMessage("Unable tos save station:" & vbCrLf & ex.Message, MessageIcons.icError)
        End Try

        Try
            If FWWeb.State = ServiceModel.CommunicationState.Opened Then
                FWWeb.Close()
            Else
                FWWeb.Abort()
            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Adds a clone of SelectedStation to the reader configuration and hides the original in
    ''' Stations. When the event's checkpoint allowance is used up, it first offers to spend a web
    ''' licence to raise that allowance.
    ''' </summary>
    Private Sub AddStationToConfig()

        Dim Cont As Boolean = False

        ' When no web licences remain, only a message is shown and nothing is added, even if the
        ' allowance still has room.
        If MyParent.NoWebLics <= 0 Then
            MyParent.SetMessage("Not enough web licences left, please contact DorleNix for more licences.", MessageIcons.icInformation)
        Else
            ' When there is no active event, nothing happens and no message is shown.
            If Not MyParent.ActiveEvent Is Nothing Then
                ' The prompt appears once the configured station count reaches the allowance. For
                ' example, with MaxCheckpoints 4 and four stations configured, adding a fifth
                ' station asks for confirmation, while with three configured it is added directly.
                If MyParent.ActiveEvent.MaxCheckpoints <= MyParent.ReaderConfig.Count Then
                    If MsgBox("Add another remote station will consume another web licence." & vbCrLf & "Do you wish to add this remote station?", MsgBoxStyle.Question Or vbYesNo, "Consume additional weblicence?") = MsgBoxResult.Yes Then
                        ' add two licences
                        Dim FWWeb As wsDPS.MyDPSWebserviceClient = Nothing
                        Try
                            FWWeb = New wsDPS.MyDPSWebserviceClient

                            ' Only a result of 2 counts as success. The local copies are then kept
                            ' in step with the server: for example, MaxCheckpoints goes from 4 to
                            ' 6 in both the event and the settings, and each licence count drops
                            ' by one.
                            If FWWeb.RemoteServices_AddCheckpointsFromLicnce(MyParent.LoginObject.YourKey.Webkey, MyParent.ActiveEvent.EventGUID) = 2 Then
                                ' added 
                                ' hence update local objects
                                MyParent.ActiveEvent.MaxCheckpoints += 2
                                MyParent.MyParent.Settings.XMLSelectedEvent.MaxCheckpoints += 2
                                MyParent.MyParent.Settings.XMLNoWebLics -= 1
                                MyParent.LoginObject.NoWebEvents -= 1
                                MyParent.NoWebLics -= 1

                            Else
                                MyParent.SetMessage("Unable to add additional licences, general server error.", MessageIcons.icError)
                            End If

                            Try
                                If FWWeb.State = ServiceModel.CommunicationState.Opened Then
                                    FWWeb.Close()
                                Else
                                    FWWeb.Abort()
                                End If

                            Catch ex As Exception

                            End Try

                        Catch ex As Exception
                            ' Releases the client after a failed call so that its channel is not
                            ' left half open.
                            If FWWeb IsNot Nothing Then FWWeb.Abort()
                            MyParent.SetMessage("Unable to add additional licences, general server error." & vbCrLf & ex.Message, MessageIcons.icError)

                        End Try

                        ' After a Yes answer the station is added whether or not the licence call
                        ' succeeded.
                        Cont = True
                    Else
                        Cont = False
                    End If
                Else
                    Cont = True
                End If

                If Cont Then

                    ' A clone goes into ReaderConfig, and only the first station with the same
                    ' GUID in Stations is hidden. ClearConfig makes it visible again.
                    MyParent.ReaderConfig.Add(SelectedStation.Clone)
                    For Each Stat As mRemoteStationObject In MyParent.Stations
                        If Stat.StationGUID = SelectedStation.StationGUID Then
                            Stat.isVisbile = False
                            Exit For
                        End If
                    Next
                    SelectedStation = Nothing
                    ' Runs after the selection is cleared, with the configuration already holding
                    ' the new station.
                    MyParent.CheckValidation(False)
                End If
            End If
        End If

    End Sub

    Private Sub OpenWebPage()
        ' Hands the event's page address to the operating system, which opens it with the default
        ' handler for that address.
        System.Diagnostics.Process.Start(SelectedEvent.PageURL)

    End Sub

    ''' <summary>
    ''' Replaces the selected event's region with the EventRegions instance whose Name matches. The
    ''' event then refers to an instance from the offered list. When no name matches, RegionObject
    ''' is left as it was, and when several match, the last one wins.
    ''' </summary>
    Private Sub SetCombo(NewRegion As mLanguageObject)

        For Each lng As mLanguageObject In EventRegions
            If lng.Name = NewRegion.Name Then
                SelectedEvent.RegionObject = lng
            End If
        Next

    End Sub

#End Region

#Region "Threads"

    ''' <summary>
    ''' Runs on its own thread. It sends csUp to UpdateContestants in batches for the event ID
    ''' stored in the settings, updates progress on the UI thread, and then reports a summary and
    ''' clears isUploading.
    ''' </summary>
    Private Sub threadprocUploadContestants()

        Dim FWWeb As New wsDPS.MyDPSWebserviceClient
        Dim cl As New List(Of wsDPS.ContestantObject)
        ' The counter starts at Chunk and a batch is sent when it reaches zero before the
        ' decrement. The first batch therefore holds 99 contestants and each later one 98. For 250
        ' contestants the calls carry 99, 98 and, after the loop, 53.
        Dim Chunk As Integer = 98
        Dim iStart As DateTime = Now
        Dim Err As Boolean = False


        Dim i As Integer = Chunk
        For Each cont As wsDPS.ContestantObject In csUp
            cl.Add(cont)

            If i <= 0 Then

                Try
                    ' The target event is the one stored in the settings, not SelectedEvent. A
                    ' rejected batch sets Err, but the loop continues with the next batch.
                    If Not FWWeb.UpdateContestants(MyParent.LoginObject.YourKey.Webkey, MyParent.MyParent.Settings.XMLSelectedEventID, cl.ToArray) Then
                        MyParent.SetMessage("Unable to save contestants, data may have been lost.", MessageIcons.icError)
                        Err = True
                    Else
                        ' Only accepted contestants count toward iTotal, so the summary can be
                        ' lower than UploadCurrentCount.
                        iTotal += cl.Count
                    End If


                Catch ex As Exception
                    MyParent.SetMessage("Unable to save contestant array to webservice." & vbCrLf & ex.Message, MessageIcons.icError)
                    Err = True
                End Try


                ' Invoke waits until the UI thread has run the update, so cl.Count is read before
                ' the cl.Clear() that follows. Progress grows by the batch size even when the
                ' batch failed.
                My.Application.Dispatcher.Invoke(New Action(Sub()

                                                                UploadCurrentCount += cl.Count
                                                            End Sub), System.Windows.Threading.DispatcherPriority.Normal)
                cl.Clear()
                i = Chunk
            End If
            i -= 1
        Next

        ' Sends the contestants left over after the last full batch. With exactly 99 contestants
        ' the list is already empty and no call is made.
        Try
            If cl.Count > 0 Then
                If Not FWWeb.UpdateContestants(MyParent.LoginObject.YourKey.Webkey, MyParent.MyParent.Settings.XMLSelectedEventID, cl.ToArray) Then
                    MyParent.SetMessage("Unable to save contestants, data may have been lost.", MessageIcons.icError)
                    Err = True
                Else
                    iTotal += cl.Count
                End If

                My.Application.Dispatcher.Invoke(New Action(Sub()

                                                                UploadCurrentCount += cl.Count
                                                            End Sub), System.Windows.Threading.DispatcherPriority.Normal)
                cl.Clear()
            End If


        Catch ex As Exception
            MyParent.SetMessage("Unable to save contestant array to webservice." & vbCrLf & ex.Message, MessageIcons.icError)
            Err = True
        End Try

        ' Reports how many contestants were accepted and how long the run took. The wording marks
        ' whether any batch failed or threw.
        If Err Then
            MyParent.SetMessage(iTotal & " Contestants uploaded in " & (Now - iStart).ToString & " (with errors).", MessageIcons.icInformation)

        Else
            MyParent.SetMessage(iTotal & " Contestants uploaded in " & (Now - iStart).ToString & ".", MessageIcons.icInformation)

        End If

        ' Runs on the UI thread so that the flag change and the command requery happen where WPF
        ' bindings are handled.
        My.Application.Dispatcher.Invoke(New Action(Sub()
                                                        isUploading = False
                                                        CommandManager.InvalidateRequerySuggested()
                                                    End Sub), System.Windows.Threading.DispatcherPriority.Normal)

        Try
            If FWWeb.State = ServiceModel.CommunicationState.Opened Then
                FWWeb.Close()
            Else
                FWWeb.Abort()
            End If
        Catch ex As Exception

        End Try

    End Sub

#End Region

#Region "Commands"

    ''' <summary>
    ''' Each command instance is created once in WireupCommands and exposed for binding. The setters
    ''' raise no change notification, so a replacement after binding is not seen by the view.
    ''' </summary>
    Private _DoDownloadImage As DoDownloadImageCommand
    Public Property DoDownloadImage() As DoDownloadImageCommand
        Get
            Return _DoDownloadImage
        End Get
        Set(ByVal value As DoDownloadImageCommand)
            _DoDownloadImage = value
        End Set
    End Property


#If False Then ' Repeat of the copy in mPanelRemoteEdit.Commands.vb, which is the one built: it requeries through mBaseCommand and carries these CanExecute checks.
    ''' <summary>
    ''' Shows the selected event's image as the server holds it (GetDisplayEventImage).
    ''' </summary>
    Public Class DoDownloadImageCommand
        Implements ICommand

        Private _CommandManager As mPanelRemoteEdit

        Public Sub New(ByVal CommandManager As mPanelRemoteEdit)
            _CommandManager = CommandManager
        End Sub
        Public Sub DoExecute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            _CommandManager.GetDisplayEventImage()
        End Sub
        Public Function DoCanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return _CommandManager.SelectedEvent IsNot Nothing
        End Function

        Public Event CanExecuteChanged As System.EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged

        Private Sub myCommand_CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.CanExecuteChanged
            'WPF Internally handles that event
            RaiseEvent CanExecuteChanged(Me, e)
        End Sub
    End Class
#End If

    ''' <summary>
    ''' Lets the user pick a .jpg or .png image, checks its size and dimensions, uploads it for the
    ''' selected event, and then refreshes the displayed image. SelectedEvent must not be Nothing
    ''' when an upload starts.
    ''' </summary>
    Private Async Sub UploadEventImage()

        Dim dialog As New OpenFileDialog()
        Dim Cont As Boolean = False
        Dim iLen As Long
        Dim iWidth As Integer
        Dim iHeight As Integer
        dialog.Filter = "Image files|*.jpg;*.png|All Files|*.*"

        ' The dialog result is not read. A cancelled dialog gives no existing file, so every check
        ' below is skipped and nothing is uploaded.
        dialog.ShowDialog()


        If File.Exists(dialog.FileName) Then
            ' check extension
            If Path.GetExtension(dialog.FileName).ToLower = ".jpg" Or Path.GetExtension(dialog.FileName).ToLower = ".png" Then

                Try
                    Dim fi As New IO.FileInfo(dialog.FileName)
                    iLen = fi.Length()
                    fi = Nothing
                Catch ex As Exception

                End Try


                ' Dimensions are read only when the file length could be read. If the image cannot
                ' be loaded, width and height stay 0 and the upload is skipped without a message.
                If iLen > 0 Then
                    ' checked size filesize, now check width/height
                    Try
                        Dim img As System.Drawing.Image = System.Drawing.Image.FromFile(dialog.FileName)
                        iWidth = img.Width
                        iHeight = img.Height
                        img.Dispose()
                        img = Nothing


                    Catch ex As Exception

                    End Try


                End If

            End If

        End If

        If iLen > 0 Then
            ' The limit is 1024000 bytes. A 1,100,000-byte file is rejected before its dimensions
            ' are considered.
            If iLen > 1024000 Then
                ' more than 1Mb
                MsgBox("File must be smaller then 1Mb", vbExclamation, "Image too large.")
            ElseIf iHeight > 0 And iWidth > 0 Then
                ' Both limits apply separately: 800x400 fails on width, 700x500 passes, and
                ' 700x501 fails on height.
                If iHeight > 500 Or iWidth > 700 Then
                    MsgBox("The image must be within the 700x500 px size.", vbExclamation, "Height or width too high.")
                Else
                    Cont = True
                End If
            End If
        End If

        If Cont Then
            Dim FWWeb As New wsWebsiteImageService.MyImageFileServiceClient
            ' The stream length is read again so that the length sent matches the stream being
            ' uploaded.
            Dim strStr As FileStream = File.OpenRead(dialog.FileName)
            iLen = strStr.Length

            Try
                ' At the Await the method returns to its caller, and the rest of the method
                ' continues on the UI thread once the upload ends. The Finally block disposes the
                ' stream after success or failure.
                Dim result = Await FWWeb.UploadEventImageAsync(dialog.FileName, "YOUR_IMAGE_SERVICE_KEY", SelectedEvent.EventGUID, iLen, strStr)

                FWWeb.Close()
                MyParent.SetMessage("Image has been uploaded.", MessageIcons.icInformation)

            Catch ex As Exception
                MyParent.SetMessage("Unable to save image!", MessageIcons.icError)
                FWWeb.Abort()
            Finally
                strStr.Dispose()
            End Try

            Try
                FWWeb = Nothing
            Catch ex As Exception

            End Try

        End If

        ' The image lookup runs after every path, including a rejected or cancelled pick, so the
        ' display always reflects what the server holds.
        GetDisplayEventImage()

    End Sub

    Private _DoUploadEventImage As DoUploadEventImageCommand
    Public Property DoUploadEventImage() As DoUploadEventImageCommand
        Get
            Return _DoUploadEventImage
        End Get
        Set(ByVal value As DoUploadEventImageCommand)
            _DoUploadEventImage = value
        End Set
    End Property

#If False Then ' Repeat of the copy in mPanelRemoteEdit.Commands.vb, which is the one built: it requeries through mBaseCommand and carries these CanExecute checks.
    Public Class DoUploadEventImageCommand
        Implements ICommand

        Private _CommandManager As mPanelRemoteEdit

        Public Sub New(ByVal CommandManager As mPanelRemoteEdit)
            _CommandManager = CommandManager
        End Sub
        Public Sub DoExecute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            _CommandManager.UploadEventImage()
        End Sub
        Public Function DoCanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return _CommandManager.SelectedEvent IsNot Nothing
        End Function

        Public Event CanExecuteChanged As System.EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged

        Private Sub myCommand_CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.CanExecuteChanged
            'WPF Internally handles that event
            RaiseEvent CanExecuteChanged(Me, e)
        End Sub
    End Class
#End If


    Private _DoSaveEvent As DoSaveEventCommand
    Public Property DoSaveEvent() As DoSaveEventCommand
        Get
            Return _DoSaveEvent
        End Get
        Set(ByVal value As DoSaveEventCommand)
            _DoSaveEvent = value
        End Set
    End Property

#If False Then ' Repeat of the copy in mPanelRemoteEdit.Commands.vb, which is the one built: it requeries through mBaseCommand and carries these CanExecute checks.
    Public Class DoSaveEventCommand
        Implements ICommand

        Private _CommandManager As mPanelRemoteEdit

        Public Sub New(ByVal CommandManager As mPanelRemoteEdit)
            _CommandManager = CommandManager
        End Sub
        Public Sub DoExecute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            _CommandManager.SaveNewEvent()
        End Sub
        Public Function DoCanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return Not _CommandManager.SelectedEvent Is Nothing
        End Function

        Public Event CanExecuteChanged As System.EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged

        Private Sub myCommand_CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.CanExecuteChanged
            'WPF Internally handles that event
            RaiseEvent CanExecuteChanged(Me, e)
        End Sub
    End Class
#End If

    Private _DoSetActive As DoSetActiveCommand
    Public Property DoSetActive() As DoSetActiveCommand
        Get
            Return _DoSetActive
        End Get
        Set(ByVal value As DoSetActiveCommand)
            _DoSetActive = value
        End Set
    End Property

#If False Then ' Repeat of the copy in mPanelRemoteEdit.Commands.vb, which is the one built: it requeries through mBaseCommand and carries these CanExecute checks.
    Public Class DoSetActiveCommand
        Implements ICommand

        Private _CommandManager As mPanelRemoteEdit

        Public Sub New(ByVal CommandManager As mPanelRemoteEdit)
            _CommandManager = CommandManager
        End Sub
        Public Sub DoExecute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            _CommandManager.SetCurrentActive()
        End Sub
        Public Function DoCanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return Not _CommandManager.SelectedEvent Is Nothing
        End Function

        Public Event CanExecuteChanged As System.EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged

        Private Sub myCommand_CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.CanExecuteChanged
            'WPF Internally handles that event
            RaiseEvent CanExecuteChanged(Me, e)
        End Sub
    End Class
#End If


    Private _DoUploadContestants As DoUploadContestantsCommand
    Public Property DoUploadContestants() As DoUploadContestantsCommand
        Get
            Return _DoUploadContestants
        End Get
        Set(ByVal value As DoUploadContestantsCommand)
            _DoUploadContestants = value
        End Set
    End Property

#If False Then ' Repeat of the copy in mPanelRemoteEdit.Commands.vb, which is the one built: it requeries through mBaseCommand and carries these CanExecute checks.
    Public Class DoUploadContestantsCommand
        Implements ICommand

        Private _CommandManager As mPanelRemoteEdit

        Public Sub New(ByVal CommandManager As mPanelRemoteEdit)
            _CommandManager = CommandManager
        End Sub
        Public Sub DoExecute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            _CommandManager.UploadContestantsToWeb()
        End Sub
        Public Function DoCanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return Not _CommandManager.isUploading
        End Function

        Public Event CanExecuteChanged As System.EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged

        Private Sub myCommand_CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.CanExecuteChanged
            'WPF Internally handles that event
            RaiseEvent CanExecuteChanged(Me, e)
        End Sub
    End Class
#End If

    Private _AddRemoteStation As AddRemoteStationCommand
    Public Property AddRemoteStation() As AddRemoteStationCommand
        Get
            Return _AddRemoteStation
        End Get
        Set(ByVal value As AddRemoteStationCommand)
            _AddRemoteStation = value
        End Set
    End Property

#If False Then ' Repeat of the copy in mPanelRemoteEdit.Commands.vb, which is the one built: it requeries through mBaseCommand and carries these CanExecute checks.
    Public Class AddRemoteStationCommand
        Implements ICommand

        Private _CommandManager As mPanelRemoteEdit

        Public Sub New(ByVal CommandManager As mPanelRemoteEdit)
            _CommandManager = CommandManager
        End Sub
        Public Sub DoExecute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            _CommandManager.AddStationToConfig()
        End Sub
        Public Function DoCanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return Not _CommandManager.SelectedStation Is Nothing
        End Function

        Public Event CanExecuteChanged As System.EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged

        Private Sub myCommand_CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.CanExecuteChanged
            'WPF Internally handles that event
            RaiseEvent CanExecuteChanged(Me, e)
        End Sub
    End Class
#End If

    Private _DoClearConfig As DoClearConfigCommand
    Public Property DoClearConfig() As DoClearConfigCommand
        Get
            Return _DoClearConfig
        End Get
        Set(ByVal value As DoClearConfigCommand)
            _DoClearConfig = value
        End Set
    End Property

#If False Then ' Repeat of the copy in mPanelRemoteEdit.Commands.vb, which is the one built: it requeries through mBaseCommand and carries these CanExecute checks.
    Public Class DoClearConfigCommand
        Implements ICommand

        Private _CommandManager As mPanelRemoteEdit

        Public Sub New(ByVal CommandManager As mPanelRemoteEdit)
            _CommandManager = CommandManager
        End Sub
        Public Sub DoExecute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            _CommandManager.ClearConfig()
        End Sub
        Public Function DoCanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return Not _CommandManager.MyParent.ReaderConfig Is Nothing
        End Function

        Public Event CanExecuteChanged As System.EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged

        Private Sub myCommand_CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.CanExecuteChanged
            'WPF Internally handles that event
            RaiseEvent CanExecuteChanged(Me, e)
        End Sub
    End Class
#End If

    Private _DoUploadConfig As DoUploadConfigcommand
    Public Property DoUploadConfig() As DoUploadConfigcommand
        Get
            Return _DoUploadConfig
        End Get
        Set(ByVal value As DoUploadConfigcommand)
            _DoUploadConfig = value
        End Set
    End Property

#If False Then ' Repeat of the copy in mPanelRemoteEdit.Commands.vb, which is the one built: it requeries through mBaseCommand and carries these CanExecute checks.
    Public Class DoUploadConfigcommand
        Implements ICommand

        Private _CommandManager As mPanelRemoteEdit

        Public Sub New(ByVal CommandManager As mPanelRemoteEdit)
            _CommandManager = CommandManager
        End Sub
        Public Sub DoExecute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            _CommandManager.UploadConfigToWeb()
        End Sub
        Public Function DoCanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return Not _CommandManager.MyParent.ReaderConfig Is Nothing
        End Function

        Public Event CanExecuteChanged As System.EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged

        Private Sub myCommand_CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.CanExecuteChanged
            'WPF Internally handles that event
            RaiseEvent CanExecuteChanged(Me, e)
        End Sub
    End Class
#End If

    Private _DoDownloadConfig As DoDownloadConfigCommand
    Public Property DoDownloadConfig() As DoDownloadConfigCommand
        Get
            Return _DoDownloadConfig
        End Get
        Set(ByVal value As DoDownloadConfigCommand)
            _DoDownloadConfig = value
        End Set
    End Property

#If False Then ' Repeat of the copy in mPanelRemoteEdit.Commands.vb, which is the one built: it requeries through mBaseCommand and carries these CanExecute checks.
    Public Class DoDownloadConfigCommand
        Implements ICommand

        Private _CommandManager As mPanelRemoteEdit

        Public Sub New(ByVal CommandManager As mPanelRemoteEdit)
            _CommandManager = CommandManager
        End Sub
        Public Sub DoExecute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            _CommandManager.DownloadConfigFromWeb()
        End Sub
        Public Function DoCanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return True
        End Function

        Public Event CanExecuteChanged As System.EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged

        Private Sub myCommand_CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.CanExecuteChanged
            'WPF Internally handles that event
            RaiseEvent CanExecuteChanged(Me, e)
        End Sub
    End Class
#End If

    Private _DoAddReader As DoAddReaderCommand
    Public Property DoAddReader() As DoAddReaderCommand
        Get
            Return _DoAddReader
        End Get
        Set(ByVal value As DoAddReaderCommand)
            _DoAddReader = value
        End Set
    End Property

#If False Then ' Repeat of the copy in mPanelRemoteEdit.Commands.vb, which is the one built: it requeries through mBaseCommand and carries these CanExecute checks.
    Public Class DoAddReaderCommand
        Implements ICommand

        Private _CommandManager As mPanelRemoteEdit

        Public Sub New(ByVal CommandManager As mPanelRemoteEdit)
            _CommandManager = CommandManager
        End Sub
        Public Sub DoExecute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            _CommandManager.AddReader()
        End Sub
        Public Function DoCanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return Not _CommandManager.SelectedEvent Is Nothing
        End Function

        Public Event CanExecuteChanged As System.EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged

        Private Sub myCommand_CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.CanExecuteChanged
            'WPF Internally handles that event
            RaiseEvent CanExecuteChanged(Me, e)
        End Sub
    End Class
#End If

    Private _DoSaveReader As DoSaveReaderCommand
    Public Property DoSaveReader() As DoSaveReaderCommand
        Get
            Return _DoSaveReader
        End Get
        Set(ByVal value As DoSaveReaderCommand)
            _DoSaveReader = value
        End Set
    End Property

#If False Then ' Repeat of the copy in mPanelRemoteEdit.Commands.vb, which is the one built: it requeries through mBaseCommand and carries these CanExecute checks.
    Public Class DoSaveReaderCommand
        Implements ICommand

        Private _CommandManager As mPanelRemoteEdit

        Public Sub New(ByVal CommandManager As mPanelRemoteEdit)
            _CommandManager = CommandManager
        End Sub
        Public Sub DoExecute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            _CommandManager.SaveReader()
        End Sub
        Public Function DoCanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return Not _CommandManager.SelectedEvent Is Nothing
        End Function

        Public Event CanExecuteChanged As System.EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged

        Private Sub myCommand_CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.CanExecuteChanged
            'WPF Internally handles that event
            RaiseEvent CanExecuteChanged(Me, e)
        End Sub
    End Class
#End If

    Private _DoDeleteReader As DoDeleteReaderCommand
    Public Property DoDeleteReader() As DoDeleteReaderCommand
        Get
            Return _DoDeleteReader
        End Get
        Set(ByVal value As DoDeleteReaderCommand)
            _DoDeleteReader = value
        End Set
    End Property

#If False Then ' Repeat of the copy in mPanelRemoteEdit.Commands.vb, which is the one built: it requeries through mBaseCommand and carries these CanExecute checks.
    Public Class DoDeleteReaderCommand
        Implements ICommand

        Private _CommandManager As mPanelRemoteEdit

        Public Sub New(ByVal CommandManager As mPanelRemoteEdit)
            _CommandManager = CommandManager
        End Sub
        Public Sub DoExecute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            _CommandManager.DeleteReader()
        End Sub
        Public Function DoCanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return Not _CommandManager.SelectedReader Is Nothing AndAlso Not _CommandManager.SelectedEvent Is Nothing
        End Function

        Public Event CanExecuteChanged As System.EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged

        Private Sub myCommand_CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.CanExecuteChanged
            'WPF Internally handles that event
            RaiseEvent CanExecuteChanged(Me, e)
        End Sub
    End Class
#End If

    Private _DoDeleteStation As DoDeleteStationCommand
    Public Property DoDeleteStation() As DoDeleteStationCommand
        Get
            Return _DoDeleteStation
        End Get
        Set(ByVal value As DoDeleteStationCommand)
            _DoDeleteStation = value
        End Set
    End Property

#If False Then ' Repeat of the copy in mPanelRemoteEdit.Commands.vb, which is the one built: it requeries through mBaseCommand and carries these CanExecute checks.
    Public Class DoDeleteStationCommand
        Implements ICommand

        Private _CommandManager As mPanelRemoteEdit

        Public Sub New(ByVal CommandManager As mPanelRemoteEdit)
            _CommandManager = CommandManager
        End Sub
        Public Sub DoExecute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            _CommandManager.DeleteStation()
        End Sub
        Public Function DoCanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return Not _CommandManager.SelectedStation Is Nothing AndAlso Not _CommandManager.SelectedEvent Is Nothing
        End Function

        Public Event CanExecuteChanged As System.EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged

        Private Sub myCommand_CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.CanExecuteChanged
            'WPF Internally handles that event
            RaiseEvent CanExecuteChanged(Me, e)
        End Sub
    End Class
#End If


    Private _DoOpenWebPage As DoOpenWebPageCommand
    Public Property DoOpenWebPage() As DoOpenWebPageCommand
        Get
            Return _DoOpenWebPage
        End Get
        Set(ByVal value As DoOpenWebPageCommand)
            _DoOpenWebPage = value
        End Set
    End Property

#If False Then ' Repeat of the copy in mPanelRemoteEdit.Commands.vb, which is the one built: it requeries through mBaseCommand and carries these CanExecute checks.
    Public Class DoOpenWebPageCommand
        Implements ICommand

        Private _CommandManager As mPanelRemoteEdit

        Public Sub New(ByVal CommandManager As mPanelRemoteEdit)
            _CommandManager = CommandManager
        End Sub
        Public Sub DoExecute(ByVal parameter As Object) Implements System.Windows.Input.ICommand.Execute
            _CommandManager.OpenWebPage()
        End Sub
        Public Function DoCanExecute(ByVal parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
            Return Not _CommandManager.SelectedEvent Is Nothing AndAlso Not isNothingOrEmptyString(_CommandManager.SelectedEvent.PageURL)
        End Function

        Public Event CanExecuteChanged As System.EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged

        Private Sub myCommand_CanExecuteChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.CanExecuteChanged
            'WPF Internally handles that event
            RaiseEvent CanExecuteChanged(Me, e)
        End Sub
    End Class
#End If

#End Region

#Region "Constructor"

    ''' <summary>
    ''' The order matters: the parent is stored first because the commands and Init read it, and
    ''' EventRegions and AllEvents are created before Init selects an event.
    ''' </summary>
    Public Sub New(ByVal DF As vmRemoteManagement)
        MyParent = DF
        WireupCommands()

        ' SetCombo can match only these two region names. An event whose region has another name
        ' keeps its own RegionObject.
        EventRegions = New List(Of mLanguageObject)
        EventRegions.Add(New mLanguageObject("NL", "", "nl"))
        EventRegions.Add(New mLanguageObject("TR", "", "tr"))

        ' Writing the field directly skips the property notification during construction.
        _NoWebLics = MyParent.LoginObject.NoWebEvents

        AllEvents = New ObjectModel.ObservableCollection(Of mRemoteEventObject)


        ' Init runs last. Selecting the current event there already starts the image lookup on the
        ' constructing thread.
        Init()
    End Sub

    ''' <summary>
    ''' Creates one command object per panel action, each given this instance so that it can call
    ''' the private methods above.
    ''' </summary>
    Private Sub WireupCommands()
        DoUploadEventImage = New DoUploadEventImageCommand(Me)
        DoDownloadImage = New DoDownloadImageCommand(Me)
        DoOpenWebPage = New DoOpenWebPageCommand(Me)
        DoDeleteStation = New DoDeleteStationCommand(Me)
        DoDeleteReader = New DoDeleteReaderCommand(Me)
        DoSaveReader = New DoSaveReaderCommand(Me)
        DoAddReader = New DoAddReaderCommand(Me)
        DoDownloadConfig = New DoDownloadConfigCommand(Me)
        DoUploadConfig = New DoUploadConfigcommand(Me)
        DoClearConfig = New DoClearConfigCommand(Me)

        DoSaveEvent = New DoSaveEventCommand(Me)
        DoSetActive = New DoSetActiveCommand(Me)
        DoUploadContestants = New DoUploadContestantsCommand(Me)

        AddRemoteStation = New AddRemoteStationCommand(Me)

    End Sub

#End Region


End Class

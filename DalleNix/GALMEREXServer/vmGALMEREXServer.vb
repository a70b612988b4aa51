Imports System
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports DalleNix.Common

Namespace GALMEREXServer
''' <summary>
''' Runs a TCP hub for display clients (scoreboards, speaker aids, live streams and clocks) and
''' keeps a shared contestant list in step with them. Socket events from csTCPServer turn framed
''' text into mServerMessage items in a locked queue, and the public methods add to the same queue.
''' A single BackgroundWorker drains the queue in passes and sends replies through the UI
''' dispatcher. The dispatcher also holds every add, rename and removal in the bound GALMEREXClients
''' collection. The dispatcher passed to the constructor must belong to the thread that owns any UI
''' bound to these collections, and StartClientServer must run before any send.
''' </summary>
Public Class vmGALMEREXServer
    Inherits DalleNix.Common.mBase

#Region "Class level Variables"
    ''' <summary>
    ''' Every outgoing frame is header + command word + separator + payload + footer, e.g. "*#%"
    ''' &amp; "TIMESYNC" &amp; "#" &amp; ticks &amp; "%*#". Several literals below embed the header
    ''' and separator directly instead of using these constants, so a change here must also be made
    ''' in those strings.
    ''' </summary>
    Public Const CommandHeader As String = "*#%"
    Public Const CommandFooter As String = "%*#"
    Public Const CommandPayloadSeperator As String = "#"

    ''' <summary>
    ''' Socket sends, edits to GALMEREXClients, log writes and InfoMessage all go through this
    ''' dispatcher with a synchronous Invoke. The calling worker or socket thread therefore waits
    ''' until the action has run on the dispatcher thread.
    ''' </summary>
    Private MyDispatcher As System.Windows.Threading.Dispatcher
    Private _DebugOn As Boolean
    ''' <summary>
    ''' Server4Client carries all client traffic. Server4ConnCheck only listens. The On flags decide
    ''' whether the matching Start routine builds a new instance or returns early.
    ''' </summary>
    Private Server4Client As csTCPServer
    Private Server4ClientOn As Boolean = False
    Private Server4ConnCheck As csTCPServer
    Private Server4ConnCheckOn As Boolean = False
    Public Event InfoMessage(ByVal strMessage As String)

    ''' <summary>
    ''' Queue shared by the socket callbacks, the public methods and the worker. Every access locks
    ''' on the list itself. The worker swaps the items out into a private list so the lock is never
    ''' held while messages are handled.
    ''' </summary>
    Private ServerWorkload As New List(Of mServerMessage)
    Private bgwGALMEREXWorker As BackgroundWorker

    ''' <summary>
    ''' Bound to the UI, which is why the connect, disconnect and identify handlers change it only
    ''' inside dispatcher calls.
    ''' </summary>
    Private _GALMEREXClients As New ObservableCollection(Of GALMEREXConnectionObject)
    ''' <summary>
    ''' Guarded by SyncLock on the list instance itself, both in the worker and in
    ''' ReLoadContestants.
    ''' </summary>
    Private _Contestants As New List(Of mContestantObject)
#End Region

#Region "Class Properties"
    Public Property DebugOn As Boolean
        Get
            Return _DebugOn
        End Get
        Set(ByVal value As Boolean)
            _DebugOn = value
        End Set
    End Property

    ''' <summary>
    ''' The setter raises change notification so bindings pick up a replaced collection. Adding or
    ''' removing items notifies through the ObservableCollection itself.
    ''' </summary>
    Public Property GALMEREXClients As ObservableCollection(Of GALMEREXConnectionObject)
        Get
            Return _GALMEREXClients
        End Get
        Set(ByVal value As ObservableCollection(Of GALMEREXConnectionObject))
            _GALMEREXClients = value
            OnPropertyChanged("GALMEREXClients")
        End Set
    End Property

    Public Property Contestants As List(Of mContestantObject)
        Get
            Return _Contestants
        End Get
        Set(ByVal value As List(Of mContestantObject))
            _Contestants = value
            OnPropertyChanged("Contestants")
        End Set
    End Property

#End Region

#Region "Class Methods"
    ''' <summary>
    ''' Invoke blocks until the send has run, so several calls in a row from one thread reach the
    ''' socket in call order. That ordering is what keeps the STARTSYNC / data / ENDSYNC sequences
    ''' intact. Exceptions from the send or the dispatcher are discarded.
    ''' </summary>
    Private Sub DispSendData(ByVal Socket As Integer, ByVal DataToSend As String)
        Try
            MyDispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, New System.Action(Sub() Server4Client.Send(Socket, DataToSend)))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Updates every entry whose Socket matches, not just the first. The loop runs on the
    ''' dispatcher thread so the bound Name and GALMEREXType change where the UI reads them.
    ''' </summary>
    Private Sub DispUpdateGALMEREXList(ByVal Socket As Integer, ByVal sName As String, ByVal sType As TypeOfConnection)
        Try
            MyDispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, New System.Action(Sub()
                                                                                                           For Each sConn As GALMEREXConnectionObject In GALMEREXClients
                                                                                                               If sConn.Socket = Socket Then
                                                                                                                   sConn.Name = sName
                                                                                                                   sConn.GALMEREXType = sType
                                                                                                               End If
                                                                                                           Next
                                                                                                       End Sub))
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Asks the server to drop each listed socket. Entries leave GALMEREXClients only when the
    ''' server raises Disconnected and handleServerDisconnected runs.
    ''' </summary>
    Public Sub DisconnectAll()
        For Each cl As GALMEREXConnectionObject In GALMEREXClients
            Server4Client.Disconnect(cl.Socket)
        Next
    End Sub

    ''' <summary>
    ''' There are three cases. With no server, one is created. With a stopped server, a fresh
    ''' instance replaces it, so handlers are wired to a new object. With a running server, the
    ''' method returns at once. Creation failures are shown in a message box and execution carries
    ''' on.
    ''' </summary>
    Public Sub StartClientServer()
        If Server4Client Is Nothing Then
            Try
                Server4Client = New csTCPServer
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        ElseIf Server4ClientOn = False Then
            Server4Client = Nothing
            Try
                Server4Client = New csTCPServer
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
        Else
            Exit Sub
        End If
        ' The flag is set before Listen is called. If Listen throws (the error is shown in a
        ' message box), a later call still takes the Else branch and returns without retrying.
        Server4ClientOn = True
        Try
            ' Every csTCPServer event is routed to a handler in this class. IncomingData feeds
            ' ParseClientData, and Connected/Disconnected keep GALMEREXClients in step with open
            ' sockets.
            AddHandler Server4Client.IncomingData, AddressOf handleServerIncomingData
            AddHandler Server4Client.Connected, AddressOf handleServerConnected
            AddHandler Server4Client.ConnectionError, AddressOf handleServerConnectionError
            AddHandler Server4Client.ConnectionRefused, AddressOf handleServerConnectionRefused
            AddHandler Server4Client.Disconnected, AddressOf handleServerDisconnected
            AddHandler Server4Client.DisconnectError, AddressOf handleServerDisconnectError
            AddHandler Server4Client.IncomingDataError, AddressOf handleServerIncomingDataError
            AddHandler Server4Client.ListenError, AddressOf handleServerListenError
            AddHandler Server4Client.SendDataError, AddressOf handleServerSendDataError
            AddHandler Server4Client.DataSend, AddressOf handleServerdataSend
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try


        Try
            ' Listen gets 64 and 22000. The check server below uses the same first argument with
            ' 22001.
            Server4Client.Listen(64, 22000)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        serverLogMessage("The client server has started.")
        ' The second listener is started with no event handlers attached, so sockets accepted
        ' there never appear in GALMEREXClients or reach the worker.
        StartConnCheckServer()
    End Sub

    ''' <summary>
    ''' Both listeners are stopped and both flags cleared, so the next StartClientServer builds
    ''' fresh csTCPServer instances instead of reusing these.
    ''' </summary>
    Public Sub StopClientserver()
        Server4Client.stopListen(True)
        Server4ConnCheck.stopListen(True)
        Server4ClientOn = False
        Server4ConnCheckOn = False
    End Sub

    Private Sub StartConnCheckServer()
        Try
            If Server4ConnCheck Is Nothing Then
                Server4ConnCheck = New csTCPServer
            ElseIf Server4ConnCheckOn = False Then
                Server4ConnCheck = Nothing
                Server4ConnCheck = New csTCPServer
            Else
                Exit Sub
            End If
            Server4ConnCheckOn = True
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Try
            Server4ConnCheck.Listen(64, 22001)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        serverLogMessage("The client server control port has started.")
    End Sub

    ''' <summary>
    ''' mServerMessage parses the raw frame itself. An empty ErrorMsg means the parse succeeded and
    ''' the message is queued; otherwise only the error text is logged. The worker is started either
    ''' way.
    ''' </summary>
    Private Sub ParseClientData(ByVal Socket As Integer, ByVal Payload As String)
        Dim newServerMessage As New mServerMessage(Socket, Payload)
        If newServerMessage.ErrorMsg = "" Then
            SyncLock ServerWorkload
                ServerWorkload.Add(newServerMessage)
            End SyncLock
        Else
            serverLogMessage("Message Parse Error:" & vbNewLine & newServerMessage.ErrorMsg)
        End If

        ' IsBusy can change between this check and RunWorkerAsync. The InvalidOperationException
        ' this raises is swallowed, because a running worker re-reads the queue at the end of each
        ' pass and RunWorkerCompleted re-checks it.
        If bgwGALMEREXWorker.IsBusy = False Then
            Try
                bgwGALMEREXWorker.RunWorkerAsync()
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs in passes until a pass ends with nothing left. Each pass handles its private list, then
    ''' refills it with the follow-up messages the pass produced (ReturnWorkload) and anything
    ''' producers queued meanwhile. Example: one LocalUpdateContestant with two LiveStream clients
    ''' connected creates two UpdateContestantToDisplay messages. The next pass turns each into a
    ''' DISPUPDATECONTESTANT send to its socket, and the third pass finds the list empty and exits.
    ''' </summary>
    Private Sub bgwGALMEREXWorker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Dim ThisWorkLoad As New List(Of mServerMessage)

        Dim ReturnWorkload As New List(Of mServerMessage)
        SyncLock ServerWorkload
            For Each cmsg As mServerMessage In ServerWorkload
                ' Queued messages are cloned before the queue is cleared, so processing works on
                ' copies independent of the queue.
                ThisWorkLoad.Add(cmsg.Clone)
            Next
            ServerWorkload.Clear()
        End SyncLock

        While ThisWorkLoad.Count > 0
            For Each csMess As mServerMessage In ThisWorkLoad
                If csMess Is Nothing Then
                    serverLogMessage("GALMEREX Error: SyncObject is Empty")
                Else
                    Select Case csMess.GALMEREXCommand
                        Case GALMEREXCommandType.FullSync
                            ' Sends STARTSYNC, then one frame per contestant built by ToAddString,
                            ' then ENDSYNC. The strings are collected under the Contestants lock
                            ' and sent after it is released, so the lock is not held while waiting
                            ' on the dispatcher.
                            DispSendData(csMess.Socket, "*#%STARTSYNC#Nodata" & CommandFooter)
                            Dim SyncStrings As New List(Of String)
                            SyncLock Contestants
                                For Each lc As mContestantObject In Contestants
                                    SyncStrings.Add(lc.ToAddString)
                                Next
                            End SyncLock
                            For Each SyncString As String In SyncStrings
                                DispSendData(csMess.Socket, SyncString)
                            Next
                            DispSendData(csMess.Socket, "*#%ENDSYNC#Nodata" & CommandFooter)
                        Case GALMEREXCommandType.Identification
                            Dim PayloadStrings() As String
                            ' The payload is expected as "name;type", where type is a word
                            ' (matched case-insensitively after trimming) or a digit 1 to 6. For
                            ' example "Finish;scoreboard" and "Finish;1" both give Scoreboard.
                            PayloadStrings = csMess.Payload.Split(CChar(";"))
                            Dim sName As String = ""
                            Dim sType As TypeOfConnection = TypeOfConnection.Unknown
                            Try
                                ' If the payload has no ";", e.g. "Finish", index 1 throws and the
                                ' exception is swallowed. sName has already been set to "Finish"
                                ' and sType stays Unknown, so the client is renamed but keeps the
                                ' Unknown type.
                                sName = Trim(PayloadStrings(0))
                                Select Case Trim(PayloadStrings(1)).ToLower
                                    Case "scoreboard"
                                        sType = TypeOfConnection.Scoreboard
                                    Case "speakeraid"
                                        sType = TypeOfConnection.SpeakerAid
                                    Case "livestream"
                                        sType = TypeOfConnection.LiveStream
                                    Case "singleliveclock"
                                        sType = TypeOfConnection.SingleLiveClock
                                    Case "fullliveclock"
                                        sType = TypeOfConnection.FullLiveClock
                                    Case "timeofday"
                                        sType = TypeOfConnection.TimeOfDay
                                    Case "1"
                                        sType = TypeOfConnection.Scoreboard
                                    Case "2"
                                        sType = TypeOfConnection.SpeakerAid
                                    Case "3"
                                        sType = TypeOfConnection.LiveStream
                                    Case "4"
                                        sType = TypeOfConnection.SingleLiveClock
                                    Case "5"
                                        sType = TypeOfConnection.FullLiveClock
                                    Case "6"
                                        sType = TypeOfConnection.TimeOfDay
                                    Case Else
                                        sType = TypeOfConnection.Unknown
                                End Select
                            Catch ex As Exception

                            End Try
                            DispUpdateGALMEREXList(csMess.Socket, sName, sType)
                        Case GALMEREXCommandType.TimeSync
                            ' Replies with the server's current Now.Ticks (100-nanosecond units)
                            ' so the client can align its clock with the server.
                            DispSendData(csMess.Socket, "*#%TIMESYNC#" & Now.Ticks.ToString & CommandFooter)
                        Case GALMEREXCommandType.SetClock
                            ' This branch and the next four relay the stored payload unchanged to
                            ' the message's own socket, each under its own command word.
                            DispSendData(csMess.Socket, "*#%SETRUNNINGTIME#" & csMess.Payload & CommandFooter)
                        Case GALMEREXCommandType.AddClock
                            DispSendData(csMess.Socket, "*#%ADDRUNNINGTIME#" & csMess.Payload & CommandFooter)
                        Case GALMEREXCommandType.RemoveClock
                            DispSendData(csMess.Socket, "*#%REMOVERUNNINGTIME#" & csMess.Payload & CommandFooter)
                        Case GALMEREXCommandType.SetDisplayType
                            DispSendData(csMess.Socket, "*#%SETDISPLAYTYPE#" & csMess.Payload & CommandFooter)
                        Case GALMEREXCommandType.UpdateContestantToDisplay
                            DispSendData(csMess.Socket, "*#%DISPUPDATECONTESTANT#" & csMess.Payload & CommandFooter)
                        ' Uses the Contestant already on the message when present; otherwise one
                        ' is built from the payload text.
                        Case GALMEREXCommandType.LocalUpdateContestant
                            Dim ContFound As Boolean = False
                            If csMess.Contestant Is Nothing Then
                                csMess.Contestant = New mContestantObject(csMess.Payload)
                            End If
                            If Not csMess.Contestant Is Nothing Then
                                Dim ClientSnapshot As New List(Of GALMEREXConnectionObject)
                                Try
                                    ' GALMEREXClients is copied on the dispatcher thread, and the
                                    ' loops below read only this snapshot. That way the collection
                                    ' is never enumerated here while the UI thread may be changing
                                    ' it.
                                    MyDispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, New System.Action(Sub() ClientSnapshot.AddRange(GALMEREXClients)))
                                Catch ex As Exception

                                End Try
                                Dim LivestreamSends As Integer = 0
                                SyncLock Contestants
                                    For Each scCont As mContestantObject In Contestants
                                        ' Matching is by BibNumber. The first hit absorbs the
                                        ' incoming data through Merge, and only clients typed
                                        ' LiveStream or Unknown get the merged record.
                                        If scCont.BibNumber = csMess.Contestant.BibNumber Then
                                            scCont.Merge(csMess.Contestant)
                                            For Each sConn As GALMEREXConnectionObject In ClientSnapshot
                                                If sConn.GALMEREXType = TypeOfConnection.LiveStream Or sConn.GALMEREXType = TypeOfConnection.Unknown Then
                                                    LivestreamSends += 1
                                                    ' Follow-ups go to ReturnWorkload rather than
                                                    ' ServerWorkload, so the next pass of this same loop
                                                    ' sends them without touching the shared queue lock.
                                                    Dim newServerMessage As New mServerMessage(sConn.Socket(), scCont.ToSyncString)
                                                    newServerMessage.GALMEREXCommand = GALMEREXCommandType.UpdateContestantToDisplay
                                                    ReturnWorkload.Add(newServerMessage)
                                                End If
                                            Next
                                            ContFound = True
                                            ' Stops at the first matching bib, so any later
                                            ' duplicates of the same bib in the list are not
                                            ' merged.
                                            Exit For
                                        End If
                                    Next
                                    ' A contestant with an unseen bib is appended and announced to
                                    ' Scoreboard, LiveStream, SpeakerAid and Unknown clients.
                                    ' Clock-type clients are skipped.
                                    If ContFound = False Then
                                        Contestants.Add(csMess.Contestant)
                                        For Each sConn As GALMEREXConnectionObject In ClientSnapshot
                                            If sConn.GALMEREXType = TypeOfConnection.Scoreboard Or
                            sConn.GALMEREXType = TypeOfConnection.LiveStream Or
                            sConn.GALMEREXType = TypeOfConnection.SpeakerAid Or
                            sConn.GALMEREXType = TypeOfConnection.Unknown Then
                                                Dim newServerMessage As New mServerMessage(sConn.Socket(), csMess.Contestant.ToSyncString)
                                                newServerMessage.GALMEREXCommand = GALMEREXCommandType.UpdateContestantToDisplay
                                                ReturnWorkload.Add(newServerMessage)
                                            End If
                                        Next
                                    End If
                                End SyncLock
                                ' The count includes Unknown-type clients as well as LiveStream
                                ' ones. Logging happens after the Contestants lock is released,
                                ' since each log entry waits on the dispatcher.
                                For i As Integer = 1 To LivestreamSends
                                    serverLogMessage(vbTab & "Send to Livestream.")
                                Next
                            Else
                                serverLogMessage("GALMEREX Error: ContestantObject is Empty")
                            End If
                        Case Else
                            serverLogMessage("GALMEREX Warning: Unknown command")
                    End Select
                End If
            Next
            ' Prepares the next pass: this pass's follow-ups come first, then messages producers
            ' queued while this pass ran. The While condition ends the worker once both are empty.
            ThisWorkLoad.Clear()
            If ReturnWorkload.Count > 0 Then
                ThisWorkLoad.AddRange(ReturnWorkload)
            End If
            ReturnWorkload.Clear()
            SyncLock ServerWorkload
                For Each cmsg As mServerMessage In ServerWorkload
                    ThisWorkLoad.Add(cmsg.Clone)
                Next
                ServerWorkload.Clear()
            End SyncLock
        End While
    End Sub

    ''' <summary>
    ''' A message queued after DoWork's final empty check, but while IsBusy was still True, would
    ''' not have started the worker. Re-checking the queue here restarts it so such messages are not
    ''' left waiting for the next unrelated enqueue.
    ''' </summary>
    Private Sub bgwGALMEREXWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        Dim Pending As Boolean
        SyncLock ServerWorkload
            Pending = ServerWorkload.Count > 0
        End SyncLock
        If Pending AndAlso bgwGALMEREXWorker.IsBusy = False Then
            Try
                bgwGALMEREXWorker.RunWorkerAsync()
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Logs each outgoing frame only when DebugOn is set.
    ''' </summary>
    Private Sub handleServerdataSend(ByVal Socks As Integer, ByVal Message As String)
        If DebugOn Then
            serverLogMessage("[" & Socks & "] - Data send: " & Message & ".")
        End If
    End Sub

    ''' <summary>
    ''' Input made only of whitespace, CR and LF is dropped. Everything else goes to
    ''' ParseClientData, which logs any parse error.
    ''' </summary>
    Private Sub handleServerIncomingData(ByVal Socks As Integer, ByRef strData As String)
        If DebugOn Then
            serverLogMessage("[" & Socks & "] - " & strData)
        End If
        If Trim(Replace(Replace(strData, vbCr, ""), vbLf, "")) = "" Then
            'Empty message
        Else
            ParseClientData(Socks, strData)
        End If
    End Sub

    ''' <summary>
    ''' Each accepted socket is listed as an Unknown-type "New Connection" until the client sends an
    ''' Identification message, which DispUpdateGALMEREXList applies.
    ''' </summary>
    Private Sub handleServerConnected(ByVal Socks As Integer, ByVal Remote As String)
        Dim newConn As New GALMEREXConnectionObject(Socks, Me)
        newConn.IPAdres = Remote
        newConn.GALMEREXType = TypeOfConnection.Unknown
        newConn.Name = "New Connection"
        Try
            MyDispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, New System.Action(Sub() GALMEREXClients.Add(newConn)))
        Catch ex As Exception

        End Try
        serverLogMessage("Client [" & Socks & "] - " & Remote & ", connected.")
    End Sub

    ''' <summary>
    ''' The index of the first entry with this socket is found and removed by position. Both steps
    ''' run in one dispatcher action, so the index cannot shift between finding and removing.
    ''' </summary>
    Private Sub handleServerDisconnected(ByVal Socks As Integer)
        Try
            MyDispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, New System.Action(Sub()
                                                                                                           Dim ConnectionIndex As Integer = 0
                                                                                                           Dim ConnFound As Boolean = False
                                                                                                           For Each GALMEREXConn As GALMEREXConnectionObject In GALMEREXClients
                                                                                                               If GALMEREXConn.Socket = Socks Then
                                                                                                                   ConnFound = True
                                                                                                                   Exit For
                                                                                                               End If
                                                                                                               ConnectionIndex += 1
                                                                                                           Next
                                                                                                           If ConnFound Then
                                                                                                               GALMEREXClients.RemoveAt(ConnectionIndex)
                                                                                                           End If
                                                                                                       End Sub))
        Catch ex As Exception

        End Try
        serverLogMessage("Client [" & Socks & "] - Disconnected.")
    End Sub

    Private Sub handleServerIncomingDataError(ByVal Socks As Integer, ByVal Message As String)
        serverLogMessage("Client [" & Socks & "] - ERROR: " & Message)
    End Sub

    Private Sub handleServerListenError(ByVal Message As String)
        serverLogMessage("Client Server Error: " & Message)
    End Sub

    Private Sub handleServerSendDataError(ByVal Socks As Integer, ByVal Message As String)
        serverLogMessage("Client [" & Socks & "] - SEND ERROR: " & Message)
    End Sub

    Private Sub handleServerDisconnectError(ByVal Socks As Integer, ByVal Message As String)
        serverLogMessage("Client [" & Socks & "] - DISCONNECT ERROR: " & Message)
    End Sub

    Private Sub handleServerConnectionRefused(ByVal Message As String)
        serverLogMessage("Client Connection refused: " & Message)
    End Sub

    Private Sub handleServerConnectionError(ByVal Socks As Integer, ByVal Message As String)
        serverLogMessage("Client [" & Socks & "] - Server Connection Error: " & Message)
    End Sub

    ''' <summary>
    ''' Replaces the contestant list contents under its lock, then queues a FULLSYNC for each
    ''' Scoreboard client. Other connection types are not resynced here.
    ''' </summary>
    Public Sub ReLoadContestants(ByVal AllCont As List(Of mContestantObject))
        SyncLock Contestants
            Contestants.Clear()
            Contestants.AddRange(AllCont)
        End SyncLock

        Dim toReLoad As New List(Of mServerMessage)
        For Each galmerexConn As GALMEREXConnectionObject In GALMEREXClients
            If galmerexConn.GALMEREXType = TypeOfConnection.Scoreboard Then
                ' The full framed text is parsed by mServerMessage, and its parsed command,
                ' payload and socket are then used to build the message that is actually queued.
                toReLoad.Add(New mServerMessage(galmerexConn.Socket, "*#%FULLSYNC#nodata%*#"))
            End If
        Next
        SyncLock ServerWorkload
            For Each srMess As mServerMessage In toReLoad
                ServerWorkload.Add(New mServerMessage(srMess.GALMEREXCommand, srMess.Payload, srMess.Socket))
            Next
        End SyncLock
        If bgwGALMEREXWorker.IsBusy = False Then
            Try
                bgwGALMEREXWorker.RunWorkerAsync()
            Catch ex As Exception

            End Try
        End If
        toReLoad.Clear()
    End Sub

    ''' <summary>
    ''' The message is queued even when Cont is Nothing; the worker logs the empty case when it
    ''' reaches it. The LocalUpdateContestant branch uses a message's Contestant when one is set.
    ''' </summary>
    Public Sub UpdateCont(ByVal Cont As mContestantObject)
        'Update contestant
        SyncLock ServerWorkload
            If Cont Is Nothing Then
                serverLogMessage("PRE UPDATE:Contestant is Nothing")
            End If
            ServerWorkload.Add(New mServerMessage(Cont))
        End SyncLock
        Try
            If bgwGALMEREXWorker.IsBusy = False Then
                bgwGALMEREXWorker.RunWorkerAsync()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Queues a SetClock frame for iSocket with payload "ClockName;Offset". The local step then
    ''' restarts every SingleLiveClock connection's clock object, whatever its socket or name.
    ''' Offset is added to Now.Ticks, so an Offset of -600000000 sets StartTime 60 seconds in the
    ''' past.
    ''' </summary>
    Public Sub SetClock(ByVal iSocket As Integer, ByVal ClockName As String, ByVal Offset As Long)
        'Set Single Clock
        SyncLock ServerWorkload
            ServerWorkload.Add(New mServerMessage(GALMEREXCommandType.SetClock, ClockName & ";" & CStr(Offset), iSocket))
        End SyncLock

        'Action locally
        For Each csSock As GALMEREXConnectionObject In GALMEREXClients
            If csSock.GALMEREXType = TypeOfConnection.SingleLiveClock Then
                ' TypeObject is assigned without a cast, so this relies on late binding and on the
                ' object actually being an mClockObject.
                Dim csClock As mClockObject = csSock.TypeObject
                csClock.isRunning = True
                csClock.Offset = Offset
                csClock.StartTime = New Date(Now.Ticks + Offset)
                csClock.UpdateTime()
            End If
        Next
        'Action on connections
        Try
            If bgwGALMEREXWorker.IsBusy = False Then
                bgwGALMEREXWorker.RunWorkerAsync()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Queues an AddClock frame with payload "ClockName;Offset". Each FullLiveClock connection's
    ''' clock container gets a running clock of that name only if none with the same name exists, so
    ''' repeated calls do not add duplicates.
    ''' </summary>
    Public Sub AddClock(ByVal iSocket As Integer, ByVal ClockName As String, ByVal Offset As Long)
        SyncLock ServerWorkload
            ServerWorkload.Add(New mServerMessage(GALMEREXCommandType.AddClock, ClockName & ";" & CStr(Offset), iSocket))
        End SyncLock
        For Each csSock As GALMEREXConnectionObject In GALMEREXClients
            If csSock.GALMEREXType = TypeOfConnection.FullLiveClock Then
                Dim csClockCont As mClockTypeMultiClock = csSock.TypeObject
                Dim ClockFound As Boolean = False
                For Each csClock As mClockObject In csClockCont.Clocks
                    If csClock.ClockName = ClockName Then
                        ClockFound = True
                        Exit For
                    End If
                Next
                If ClockFound = False Then
                    Dim newMobjC As New mClockObject(ClockName, Offset)
                    newMobjC.isRunning = True
                    csClockCont.Clocks.Add(newMobjC)
                End If
            End If
        Next
        Try
            If bgwGALMEREXWorker.IsBusy = False Then
                bgwGALMEREXWorker.RunWorkerAsync()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Only queues the RemoveClock frame. Unlike SetClock and AddClock, no local clock object is
    ''' changed.
    ''' </summary>
    Public Sub RemoveClock(ByVal iSocket As Integer, ByVal ClockName As String)
        SyncLock ServerWorkload
            ServerWorkload.Add(New mServerMessage(GALMEREXCommandType.RemoveClock, ClockName, iSocket))
        End SyncLock
        Try
            If bgwGALMEREXWorker.IsBusy = False Then
                bgwGALMEREXWorker.RunWorkerAsync()
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' For each Scoreboard client, records the result count for the distance (updating the existing
    ''' entry or adding a new one), then streams the results. The stream is STARTSYNC,
    ''' ADDCONTESTANTS frames of up to five payloads joined by "~", then ENDSYNC. Sends run
    ''' synchronously on the caller's thread through the dispatcher.
    ''' </summary>
    Public Sub AddResults(ByVal DistanceName As String, ByVal Results As List(Of mContestantObject))
        For Each conn As GALMEREXConnectionObject In GALMEREXClients
            If conn.GALMEREXType = TypeOfConnection.Scoreboard Then
                Dim multiclock As DalleNix.Common.mClockTypeResultDisplay = conn.TypeObject
                ' The index is counted alongside the loop so the matching entry can be updated by
                ' position after Exit For.
                Dim DistFoundIndex As Integer = 0
                Dim DistFound As Boolean = False
                For Each rs As DalleNix.Common.mResultMetaData In multiclock.mResultMetaData
                    If rs.DistanceName = DistanceName Then
                        DistFound = True
                        Exit For
                    End If
                    DistFoundIndex = DistFoundIndex + 1
                Next
                If DistFound = True Then
                    multiclock.mResultMetaData(DistFoundIndex).NoContestants = Results.Count
                Else
                    multiclock.mResultMetaData.Add(New DalleNix.Common.mResultMetaData(DistanceName, Results.Count))
                End If
                DispSendData(conn.Socket, "*#%STARTSYNC#" & DistanceName & CommandFooter)
                Dim CommandString As String = "ADDCONTESTANTS"
                Dim PayloadString As String = ""
                ' A batch is flushed at the top of the iteration that finds it full. With 12
                ' results, the 6th and 11th iterations flush five payloads each, and the last two
                ' go out after the loop. With no results, only STARTSYNC and ENDSYNC are sent.
                Dim CloseCount As Integer = 5
                For Each cont As mContestantObject In Results
                    If CloseCount = 0 Then
                        CloseCount = 5
                        DispSendData(conn.Socket, CommandHeader & CommandString & CommandPayloadSeperator & PayloadString & CommandFooter)
                        PayloadString = ""
                    End If
                    If PayloadString = "" Then
                        PayloadString = cont.CreatePayload
                    Else
                        PayloadString = PayloadString & "~" & cont.CreatePayload
                    End If
                    CloseCount = CloseCount - 1
                Next
                If Not PayloadString = "" Then
                    DispSendData(conn.Socket, CommandHeader & CommandString & CommandPayloadSeperator & PayloadString & CommandFooter)
                End If
                DispSendData(conn.Socket, "*#%ENDSYNC#" & DistanceName & CommandFooter)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Sends straight through the dispatcher instead of the worker queue, so it does not wait
    ''' behind queued messages.
    ''' </summary>
    Public Sub ChangeDisplay(ByVal Socket As Integer, ByVal SetTo As String)
        DispSendData(Socket, "*#%SETDISPLAYTYPE#" & SetTo & CommandFooter)
    End Sub

    ''' <summary>
    ''' Logging happens only when the GALMEREXServer folder under CommonApplicationData exists. Each
    ''' call appends one timestamped line to Gen4Log.txt and raises InfoMessage. Both run on the
    ''' dispatcher thread, so writers from different threads do not overlap and InfoMessage handlers
    ''' can touch the UI directly.
    ''' </summary>
    Public Sub serverLogMessage(ByVal LogMessage As String)
        If IO.Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\GALMEREXServer") Then
            'Log message
            Try
                MyDispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Normal, New System.Action(Sub()
                                                                                                               Dim FileName As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\GALMEREXServer\Gen4Log.txt"
                                                                                                               Using sw As IO.StreamWriter = New IO.StreamWriter(FileName, True)
                                                                                                                   sw.WriteLine(Now.ToShortDateString & " " & Now.ToLongTimeString & " - " & LogMessage)
                                                                                                                   sw.Flush()
                                                                                                                   sw.Close()
                                                                                                               End Using
                                                                                                               RaiseEvent InfoMessage(LogMessage)
                                                                                                           End Sub))
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Stores the UI dispatcher, tries to create the log folder (a failure here just means later
    ''' log calls do nothing) and wires the worker's handlers. No listener starts until
    ''' StartClientServer is called.
    ''' </summary>
    Public Sub New(ByVal FormDispatcher As System.Windows.Threading.Dispatcher)
        MyDispatcher = FormDispatcher
        If Not IO.Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\GALMEREXServer") Then
            Try
                IO.Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\GALMEREXServer")
            Catch ex As Exception

            End Try
        End If
        bgwGALMEREXWorker = New BackgroundWorker
        AddHandler bgwGALMEREXWorker.DoWork, AddressOf bgwGALMEREXWorker_DoWork
        AddHandler bgwGALMEREXWorker.RunWorkerCompleted, AddressOf bgwGALMEREXWorker_RunWorkerCompleted
    End Sub
#End Region

End Class
End Namespace

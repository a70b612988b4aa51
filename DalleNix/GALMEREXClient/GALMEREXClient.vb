' Connects a WPF display to a results server over TCP and keeps observable collections of
' contestants, clocks and three result columns in step with the server's commands. A background
' probe, started by tmrUpdate about every ten seconds, marks which configured addresses accept a
' connection on the control port, and Connect then uses the first address marked Available. Socket
' reads arrive in doRead, FixBuffers cuts the text into header/footer-delimited frames and queues
' them in RecieveBuffer, and bgwWorker drains that queue through ParseMessage, which hands every
' collection change to the supplied Dispatcher. For scoreboards, tmrResultChange cycles through
' each distance, filling the columns and then scrolling them one place per tick. Collections
' shared between threads are guarded with SyncLock on the collection itself.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.ComponentModel
Imports System.Text
Imports System.Collections.ObjectModel
Imports System.Windows.Threading

Namespace GALMEREXClient

''' <summary>
''' Inherits mBase, which supplies the OnPropertyChanged used by every bindable property below.
''' </summary>
Public Class GALMEREXClient
    Inherits DalleNix.Common.mBase

    ''' <summary>
    ''' Number of 250 ms tmrUpdate ticks between address probes. The countdown fires only once it
    ''' drops below zero, so 40 gives a probe every 41 ticks, about 10.25 s.
    ''' </summary>
    Private Const constCheckIPsTimer As Integer = 40

    ''' <summary>
    ''' Every frame starts with CommandHeader and ends with CommandFooter, and FixBuffers splits the
    ''' incoming text on these markers. The identification frame, for example, reads
    ''' "*#%IDENTIFICATION#Monitor1;" followed by the numeric value of ClientType and then "%*#".
    ''' </summary>
    Public Const CommandHeader As String = "*#%"
    Public Const CommandFooter As String = "%*#"
    Public Const CommandPayloadSeperator As String = "#"

    Private MyDispatcher As System.Windows.Threading.Dispatcher

    'Reciving part
    Private client As TcpClient
    ''' <summary>
    ''' Maximum bytes requested per BeginRead.
    ''' </summary>
    Const BYTES_TO_READ As Integer = 1024
    ''' <summary>
    ''' A VB array declaration gives the upper bound, so this buffer holds BYTES_TO_READ + 1 bytes;
    ''' the reads only ever fill the first 1024.
    ''' </summary>
    Private myreadBuffer(BYTES_TO_READ) As Byte
    Private mywriteBuffer(1024) As Byte
    ''' <summary>
    ''' Text after the last complete frame, starting at a header. The next FixBuffers call puts it
    ''' in front of the newly read text.
    ''' </summary>
    Private RestBuffer As String = ""
    ''' <summary>
    ''' Decodes the reads as one UTF-8 stream, so a character whose bytes straddle two reads is
    ''' kept whole.
    ''' </summary>
    Private ReadDecoder As Decoder = Encoding.UTF8.GetDecoder()


    ''' <summary>
    ''' Raised from the caller's thread; during a read that is the socket callback thread, so
    ''' handlers that touch UI must not assume the dispatcher thread.
    ''' </summary>
    Public Event ConnectionStateChanged(ByVal NewState As ConnectionState)
    Public Event ClientTypeChanged(ByVal NewType As DalleNix.GALMEREXServer.TypeOfConnection)
    ''' <summary>
    ''' Raised both directly from the socket callback (doRead, Disconnect) and on the UI thread
    ''' through SendMessageDispatcher, so handlers see both threads.
    ''' </summary>
    Public Event DebugInfo(ByVal DebugMessage As String)

    ''' <summary>
    ''' Complete frames queued by FixBuffers on the socket thread and drained by bgwWorker_DoWork;
    ''' both sides lock the list itself.
    ''' </summary>
    Public Property RecieveBuffer As New List(Of String)
    Public bgwWorker As BackgroundWorker
    Public bgwCheckIPS As BackgroundWorker

    Public tmrUpdate As DispatcherTimer

    Public Property FullSyncOn As Boolean = False
    ''' <summary>
    ''' Copied into DisplayLapcounter of each LiveStream item as it is inserted.
    ''' </summary>
    Public Property ShowLapcount As Boolean = False

    ''' <summary>
    ''' Countdown of tmrUpdate ticks until the next address probe; reset to constCheckIPsTimer each
    ''' time a probe is started.
    ''' </summary>
    Private Property CheckIPTimer As Integer = constCheckIPsTimer

    ''' <summary>
    ''' The three on-screen result columns. Items are always separate objects rebuilt from
    ''' CreatePayload, never the instances held in Contestants.
    ''' </summary>
    Public Property ResultDisplayCol1 As ObservableCollection(Of DalleNix.Common.mContestantObject)
        Get
            Return _ResultDisplayCol1
        End Get
        Set(value As ObservableCollection(Of DalleNix.Common.mContestantObject))
            _ResultDisplayCol1 = value
            OnPropertyChanged("ResultDisplayCol1")
        End Set
    End Property
    Public Property ResultDisplayCol2 As ObservableCollection(Of DalleNix.Common.mContestantObject)
        Get
            Return _ResultDisplayCol2
        End Get
        Set(value As ObservableCollection(Of DalleNix.Common.mContestantObject))
            _ResultDisplayCol2 = value
            OnPropertyChanged("ResultDisplayCol2")
        End Set
    End Property
    Public Property ResultDisplayCol3 As ObservableCollection(Of DalleNix.Common.mContestantObject)
        Get
            Return _ResultDisplayCol3
        End Get
        Set(value As ObservableCollection(Of DalleNix.Common.mContestantObject))
            _ResultDisplayCol3 = value
            OnPropertyChanged("ResultDisplayCol3")
        End Set
    End Property
    Private _ResultDisplayCol1 As New ObservableCollection(Of DalleNix.Common.mContestantObject)
    Private _ResultDisplayCol2 As New ObservableCollection(Of DalleNix.Common.mContestantObject)
    Private _ResultDisplayCol3 As New ObservableCollection(Of DalleNix.Common.mContestantObject)
    ''' <summary>
    ''' Rows per column. FirstLoad fills up to three times this many places, and LiveStream keeps
    ''' each column at this size plus one flagged row.
    ''' </summary>
    Private _NoItemsToDisplay As Integer = 16
    Public Property NoItemsToDisplay As Integer
        Get
            Return _NoItemsToDisplay
        End Get
        Set(value As Integer)
            _NoItemsToDisplay = value
            OnPropertyChanged("NoItemsToDisplay")
        End Set
    End Property
    ''' <summary>
    ''' Running place number given to each LiveStream arrival; SetDisplayType resets it to 1.
    ''' </summary>
    Public Property ItemCount As Integer = 1

    ''' <summary>
    ''' Next Place that the NormalRun scroll fetches. FirstLoad advances it once per item loaded,
    ''' and only EndOfList puts it back to 1.
    ''' </summary>
    Private CurrIndex As Integer = 1


    ''' <summary>
    ''' Rotation state for the scoreboard: FirstLoad, then NormalRun until no contestant has place
    ''' CurrIndex, then EndOfList, which selects the next distance and returns to FirstLoad.
    ''' </summary>
    Dim RunMode As ResultLoadState = ResultLoadState.FirstLoad
    Dim tmrResultChange As DispatcherTimer
    ''' <summary>
    ''' The distance currently rotated on the scoreboard, compared against each contestant's
    ''' Distance.
    ''' </summary>
    Dim ResultToDisplay As String = "" 'result to Display
    ''' <summary>
    ''' True only for the first NormalRun tick after a FirstLoad. On that tick the columns still
    ''' hold exactly NoItemsToDisplay rows, so nothing is removed.
    ''' </summary>
    Dim bFirstNormalRun As Boolean = True

    Private _EventHeader As String
    Public Property EventHeader As String
        Get
            Return _EventHeader
        End Get
        Set(value As String)
            _EventHeader = value
            OnPropertyChanged("EventHeader")
        End Set
    End Property

    Private _ErrorMessage As String = ""
    ''' <summary>
    ''' Set by Connect to the chosen address; the default is only a placeholder until then.
    ''' </summary>
    Private _ServerIP As String = "127.0.0.1"
    ''' <summary>
    ''' Data port used by Connect; the probe uses ServerControlPort instead.
    ''' </summary>
    Private ServerPort As Integer = 22000
    Private ServerControlPort As Integer = 22001

    Public ReadOnly Property ServerIP As String
        Get
            Return _ServerIP
        End Get
    End Property

    Public ReadOnly Property IsConnected As Boolean
        Get
            If ServerState = ConnectionState.Connected Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Dim _ServerState As ConnectionState = ConnectionState.Disconnected
    Public Property ServerState As ConnectionState
        Get
            Return _ServerState
        End Get
        Set(value As ConnectionState)
            ' On a change into Connected, the field is set first so that SendMessage sees
            ' Connected and actually writes the identification frame. Repeated assignments of
            ' Connected, which doRead makes on every read, send nothing but still raise
            ' ConnectionStateChanged and both property notifications.
            If _ServerState <> ConnectionState.Connected And value = ConnectionState.Connected Then
                _ServerState = value
                SendMessage("*#%IDENTIFICATION#" + ClientName + ";" + CStr(ClientType) + CommandFooter)
            End If
            _ServerState = value
            RaiseEvent ConnectionStateChanged(value)
            OnPropertyChanged("ServerState")
            OnPropertyChanged("IsConnected")
        End Set
    End Property

    Public Property ErrorMessage As String
        Get
            Return _ErrorMessage
        End Get
        Set(value As String)
            ' Assignments accumulate. Once the message is non-empty, each new value, even an empty
            ' one, is appended after a CRLF, so only the backing field can clear it.
            If _ErrorMessage = "" Then
                _ErrorMessage = value
            Else
                _ErrorMessage = _ErrorMessage + vbCrLf + value
            End If
            OnPropertyChanged("ErrorMessage")
        End Set
    End Property

    Dim _ClientType As DalleNix.GALMEREXServer.TypeOfConnection = DalleNix.GALMEREXServer.TypeOfConnection.Unknown
    Public Property ClientType As DalleNix.GALMEREXServer.TypeOfConnection
        Get
            Return _ClientType
        End Get
        Set(value As DalleNix.GALMEREXServer.TypeOfConnection)
            ' Each assignment re-identifies to the server (written only while Connected) and
            ' empties all three columns, even when the type is unchanged.
            _ClientType = value
            OnPropertyChanged("ClientType")
            SendMessage("*#%IDENTIFICATION#" + ClientName + ";" + CStr(_ClientType) + CommandFooter)

            ResultDisplayCol1.Clear()
            ResultDisplayCol2.Clear()
            ResultDisplayCol3.Clear()

            If _ClientType = DalleNix.GALMEREXServer.TypeOfConnection.TimeOfDay Then
                SingleClock.ClockName = "Time of Day"
                ' Moves the clock start back to today's midnight: at 14:23:05.3 it subtracts 14 h,
                ' 23 min and 5 s, leaving 00:00:00.3.
                SingleClock.StartTime = Now.AddHours(0 - Now.Hour).AddMinutes(0 - Now.Minute).AddSeconds(0 - Now.Second)
                SingleClock.isRunning = True
            End If
        End Set
    End Property

    Dim _ClientName As String = "Monitor1"
    Public Property ClientName As String
        Get
            Return _ClientName
        End Get
        Set(value As String)
            _ClientName = value
            OnPropertyChanged("ClientName")
        End Set
    End Property

    Private _Contestants As New ObservableCollection(Of DalleNix.Common.mContestantObject)
    Public Property Contestants As ObservableCollection(Of DalleNix.Common.mContestantObject)
        Get
            Return _Contestants
        End Get
        Set(value As ObservableCollection(Of DalleNix.Common.mContestantObject))
            _Contestants = value
            OnPropertyChanged("Contestants")
        End Set
    End Property
    Private _Clocks As New ObservableCollection(Of DalleNix.Common.mClockObject)
    Public Property Clocks As ObservableCollection(Of DalleNix.Common.mClockObject)
        Get
            Return _Clocks
        End Get
        Set(value As ObservableCollection(Of DalleNix.Common.mClockObject))
            _Clocks = value
            OnPropertyChanged("Clocks")
        End Set
    End Property
    Private _SingleClock As New DalleNix.Common.mClockObject
    Public Property SingleClock As DalleNix.Common.mClockObject
        Get
            Return _SingleClock
        End Get
        Set(value As DalleNix.Common.mClockObject)
            _SingleClock = value
            OnPropertyChanged("SingleClock")
        End Set
    End Property

    ''' <summary>
    ''' Candidate servers in priority order. bgwCheckIPS_DoWork sets each IPState, and Connect and
    ''' Disconnect set each ConnectionState.
    ''' </summary>
    Private _IPAddressesList As ObservableCollection(Of DalleNix.Common.mIPAdresObject) = New ObservableCollection(Of DalleNix.Common.mIPAdresObject)
    Public ReadOnly Property IPAddressesList As ObservableCollection(Of DalleNix.Common.mIPAdresObject)
        Get
            Return _IPAddressesList
        End Get
    End Property

    ''' <summary>
    ''' Adds an address unless it is already listed, comparing case-insensitively, which matters for
    ''' IPv6 hex digits. Only text that IPAddress.TryParse accepts is added; other text raises
    ''' DebugInfo instead. New entries start as Unavailable, so Connect skips them until a probe
    ''' marks them Available.
    ''' </summary>
    Public Sub AddIP(ByVal sIP As String)
        Dim bFound As Boolean = False
        For Each IPObj As DalleNix.Common.mIPAdresObject In IPAddressesList
            If IPObj.IPAddress.ToUpper = sIP.ToUpper Then
                bFound = True
                Exit For
            End If
        Next
        If bFound = False Then
            Dim bValid As Boolean
            Dim myIPAddress As IPAddress = Nothing
            Try
                bValid = IPAddress.TryParse(sIP, myIPAddress)
            Catch ex As Exception
                RaiseEvent DebugInfo("AddIP:Error" + vbCrLf + ex.Message)
            End Try
            If bValid = True Then
                IPAddressesList.Add(New DalleNix.Common.mIPAdresObject(sIP, DalleNix.Common.enumIpState.Unavailable))
            Else
                RaiseEvent DebugInfo("AddIP:invalidIP on [" + sIP + "].")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes the first entry that matches case-insensitively. iCounter counts the entries passed
    ''' before the match, so it is that entry's index; no match leaves the list unchanged.
    ''' </summary>
    Public Sub RemoveIP(ByVal sIp As String)
        Dim iCounter As Integer
        Dim bFound As Boolean = False
        For Each IPObj As DalleNix.Common.mIPAdresObject In IPAddressesList
            If IPObj.IPAddress.ToUpper = sIp.ToUpper Then
                bFound = True
                Exit For
            End If
            iCounter += 1
        Next
        If bFound Then
            IPAddressesList.RemoveAt(iCounter)
        End If
    End Sub

    Public Sub ClearIPList()
        IPAddressesList.Clear()
    End Sub

    ''' <summary>
    ''' Synchronous connect. Any live connection is dropped first, then the first Available address
    ''' in list order becomes ServerIP. TcpClient.Connect blocks the caller, and SendTimeout bounds
    ''' only writes, not the connect itself.
    ''' </summary>
    Public Sub Connect()

        If ServerState = ConnectionState.Connected Then Disconnect()

        Dim bFound As Boolean = False
        Dim iCounter As Integer
        Dim myIPObject As DalleNix.Common.mIPAdresObject
        ' Resets ConnectionState only on the entries visited up to and including the chosen one;
        ' the loop stops at the first Available address.
        For Each myIPObject In IPAddressesList
            myIPObject.ConnectionState = DalleNix.Common.enumConnState.Disconnected
            If myIPObject.IPState = DalleNix.Common.enumIpState.Available And bFound = False Then
                _ServerIP = myIPObject.IPAddress
                OnPropertyChanged("ServerIP")
                bFound = True
                Exit For
            End If
            iCounter += 1
        Next
        If bFound = True Then
            ' A call while already Connecting does nothing. HasError is allowed through so a
            ' failed attempt can be retried.
            If ServerState = ConnectionState.Disconnected Or ServerState = ConnectionState.HasError Then
                ServerState = ConnectionState.Connecting

                Try
                    client = New TcpClient
                    client.SendTimeout = 2000
                    client.Connect(System.Net.IPAddress.Parse(ServerIP), ServerPort)
                    If client.Connected Then
                        ' Setting Connected here triggers the identification frame through the
                        ' ServerState setter before the read loop is armed.
                        ServerState = ConnectionState.Connected
                        IPAddressesList.Item(iCounter).ConnectionState = DalleNix.Common.enumConnState.Connected
                        ErrorMessage = ""
                        ' Starts the read loop; each doRead call arms the next read itself.
                        client.GetStream().BeginRead(myreadBuffer, 0, BYTES_TO_READ, New AsyncCallback(AddressOf doRead), Nothing)
                    Else
                        RaiseEvent DebugInfo("Connect:Unable to connect to server, no clue why not realy.")
                    End If
                Catch ex As Exception
                    If ErrorMessage = "" Then
                        ErrorMessage = ex.Message
                    Else
                        ErrorMessage = ex.Message
                    End If
                    ' HasError is kept by Disconnect rather than overwritten, so the failure stays
                    ' visible until the next successful Connect.
                    ServerState = ConnectionState.HasError
                    RaiseEvent DebugInfo("Connect:Error" + vbCrLf + ex.Message)
                End Try
            End If
        Else
            RaiseEvent DebugInfo("Connect:Unable to connect, no available servers detected.")
        End If
    End Sub

    ''' <summary>
    ''' Closes the socket and marks every address entry Disconnected. A prior HasError state is
    ''' kept; otherwise the state becomes Disconnected. Exceptions go to DebugInfo instead of the
    ''' caller.
    ''' </summary>
    Public Sub Disconnect()
        Try
            If client.Connected Then
                client.Close()
            End If
            If Not ServerState = ConnectionState.HasError Then
                ServerState = ConnectionState.Disconnected
                RaiseEvent DebugInfo("TCP connection Closed.")
            Else
                RaiseEvent DebugInfo("TCP connection closed with errors.")
            End If
        Catch ex As Exception
            RaiseEvent DebugInfo("Disconnect: Error" + vbCrLf + ex.Message)
        End Try
        Dim myIPObject As DalleNix.Common.mIPAdresObject
        For Each myIPObject In IPAddressesList
            myIPObject.ConnectionState = DalleNix.Common.enumConnState.Disconnected
        Next
    End Sub

    ''' <summary>
    ''' Logs every message, even while not connected, and writes only when Connected. The text is
    ''' encoded as ASCII and written with BeginWrite without a completion callback, so only
    ''' exceptions raised while starting the write reach ErrorMessage.
    ''' </summary>
    Public Sub SendMessage(ByVal strMessage As String)
        Try
            SendMessageDispatcher("SEND [" + strMessage + "].")

            If ServerState = ConnectionState.Connected Then
                ' This local array hides the field of the same name, and GetBytes replaces it with
                ' an array sized exactly to the message.
                Dim mywriteBuffer(1024) As Byte
                mywriteBuffer = System.Text.Encoding.ASCII.GetBytes(strMessage)

                client.GetStream().BeginWrite(mywriteBuffer, 0, mywriteBuffer.Length, Nothing, client.GetStream())
            End If
        Catch ex As Exception
            ErrorMessage = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Returns the index in Contestants of the first contestant with the given bib number, or -1
    ''' when none matches.
    ''' </summary>
    Private Function FindContestant(ByVal BibNo As Integer) As Integer
        Dim iCounter As Integer
        Dim iFoundIndex As Integer = -1
        For Each Contestant As DalleNix.Common.mContestantObject In Contestants
            If Contestant.BibNumber = BibNo Then
                iFoundIndex = iCounter
                Exit For
            End If
            iCounter += 1
        Next
        Return iFoundIndex
    End Function

    ''' <summary>
    ''' Returns the index of the first clock whose name matches exactly (case-sensitive), or -1 when
    ''' none matches.
    ''' </summary>
    Private Function FindClock(ByVal clockName As String) As Integer
        Dim iCounter As Integer
        Dim iFoundIndex As Integer = -1
        For Each Clock As DalleNix.Common.mClockObject In Clocks
            If Clock.ClockName = clockName Then
                iFoundIndex = iCounter
                Exit For
            End If
            iCounter += 1
        Next
        Return iFoundIndex
    End Function

    ''' <summary>
    ''' Runs on the bgwWorker thread, one frame at a time. mServerMessage decodes the command and
    ''' payload, and a non-empty ErrorMsg marks a frame it could not decode. Collection changes go
    ''' through MyDispatcher.Invoke, which blocks this worker until the UI thread is done, so frames
    ''' take effect in arrival order. A frame that is blank once CR and LF are removed only logs
    ''' "Format error.".
    ''' </summary>
    Private Sub ParseMessage(ByVal theMessage As String)
        Try
            If Trim(Replace(Replace(theMessage, vbCr, ""), vbLf, "")) <> "" Then
                Dim myServerMessage As New DalleNix.GALMEREXServer.mServerMessage(0, theMessage)
                If myServerMessage.ErrorMsg = "" Then
                    Select Case myServerMessage.GALMEREXCommand
                        Case GALMEREXServer.GALMEREXCommandType.RemoveDistance
                            ' Indices are gathered off the UI thread and removed highest first, so
                            ' earlier indices stay valid: matches at 1, 3 and 4 are removed as 4,
                            ' 3, 1.
                            Dim iIndex As Integer
                            Dim mylIST As New List(Of Integer)
                            For Each Contestant As DalleNix.Common.mContestantObject In Contestants
                                If Contestant.Distance = myServerMessage.Payload Then
                                    mylIST.Add(iIndex)
                                End If
                                iIndex += 1
                            Next
                            mylIST.Reverse()
                            Try
                                MyDispatcher.Invoke(New Action(Sub()
                                                                   ' Pauses the scoreboard rotation during the removal
                                                                   ' and then restores its prior enabled state;
                                                                   ' re-enabling restarts the interval count.
                                                                   Dim bWasRunning As Boolean = tmrResultChange.IsEnabled
                                                                   If tmrResultChange.IsEnabled Then
                                                                       tmrResultChange.Stop()
                                                                   End If
                                                                   SyncLock Contestants
                                                                       For Each index As Integer In mylIST
                                                                           Contestants.RemoveAt(index)
                                                                       Next
                                                                   End SyncLock

                                                                   tmrResultChange.IsEnabled = bWasRunning

                                                               End Sub), DispatcherPriority.Normal, {})
                            Catch ex As Exception

                            End Try

                        ' Clears every contestant of the named distance before the server sends
                        ' that distance again.
                        Case GALMEREXServer.GALMEREXCommandType.StartSync
                            SendMessageDispatcher("START SYNC [" + myServerMessage.Payload + "]")
                            Dim lstIndex As New List(Of Integer)
                            Dim cIndex As Integer
                            For Each Contestant As DalleNix.Common.mContestantObject In Contestants
                                If Contestant.Distance = myServerMessage.Payload Then
                                    lstIndex.Add(cIndex)
                                End If
                                cIndex += 1
                            Next
                            lstIndex.Reverse()

                            Try
                                MyDispatcher.Invoke(New Action(Sub()
                                                                   Dim bWasRunning As Boolean = tmrResultChange.IsEnabled
                                                                   If tmrResultChange.IsEnabled Then
                                                                       tmrResultChange.Stop()
                                                                   End If
                                                                   SyncLock Contestants
                                                                       For Each index As Integer In lstIndex
                                                                           Contestants.RemoveAt(index)
                                                                       Next
                                                                   End SyncLock

                                                                   tmrResultChange.IsEnabled = bWasRunning
                                                               End Sub), DispatcherPriority.Normal, {})
                            Catch ex As Exception

                            End Try

                            ' Records that a full sync has begun.
                            FullSyncOn = True

                        ' The first distance synced while EventHeader is empty becomes both the
                        ' header and the rotated distance, and the columns are cleared. Later
                        ' syncs leave the current rotation alone.
                        Case GALMEREXServer.GALMEREXCommandType.EndSync
                            SendMessageDispatcher("END SYNC [" + myServerMessage.Payload + "]")

                            Dim bNewRun As Boolean = False
                            Try
                                If EventHeader = "" Then
                                    EventHeader = myServerMessage.Payload
                                    ResultToDisplay = myServerMessage.Payload
                                    bNewRun = True
                                End If
                            Catch ex As Exception
                                SendMessageDispatcher("Error Starting timer | " + ex.Message)
                            End Try

                            Try
                                MyDispatcher.Invoke(New Action(Sub()
                                                                   'Set all places
                                                                   Dim iCounter As Integer = 1
                                                                   For Each Contestant As DalleNix.Common.mContestantObject In Contestants
                                                                       If Contestant.Distance = myServerMessage.Payload Then
                                                                           Contestant.Place = iCounter
                                                                           iCounter += 1
                                                                       End If
                                                                   Next
                                                                   If bNewRun Then
                                                                       ResultDisplayCol1.Clear()
                                                                       ResultDisplayCol2.Clear()
                                                                       ResultDisplayCol3.Clear()
                                                                   End If

                                                                   ' Starts the rotation if it is idle, beginning in
                                                                   ' whatever RunMode it was left in; initially that is
                                                                   ' FirstLoad after the 2 s interval.
                                                                   If Not tmrResultChange.IsEnabled Then
                                                                       tmrResultChange.Start()
                                                                   End If

                                                               End Sub), DispatcherPriority.Normal, {})
                            Catch ex As Exception
                                SendMessageDispatcher("Error Starting Action | " + ex.Message)
                            End Try

                        Case GALMEREXServer.GALMEREXCommandType.AddContestant
                            ' Only Scoreboard clients store contestants; for other types the frame
                            ' is ignored.
                            If ClientType = GALMEREXServer.TypeOfConnection.Scoreboard Then
                                Dim myContestant As New DalleNix.Common.mContestantObject(myServerMessage.Payload)
                                Try
                                    MyDispatcher.Invoke(New Action(Sub()
                                                                       SyncLock Contestants
                                                                           Contestants.Add(myContestant)
                                                                       End SyncLock
                                                                   End Sub), DispatcherPriority.Normal, {})
                                Catch ex As Exception

                                End Try
                            End If
                        Case GALMEREXServer.GALMEREXCommandType.AddContestants
                            If ClientType = GALMEREXServer.TypeOfConnection.Scoreboard Then
                                Try
                                    MyDispatcher.Invoke(New Action(Sub()
                                                                       SyncLock Contestants
                                                                           ' The payload carries several contestant payloads
                                                                           ' joined by "~", each parsed into a new contestant.
                                                                           For Each sContestant As String In myServerMessage.Payload.Split("~"c)
                                                                               Contestants.Add(New DalleNix.Common.mContestantObject(sContestant))
                                                                           Next
                                                                       End SyncLock
                                                                   End Sub), DispatcherPriority.Normal, {})
                                Catch ex As Exception

                                End Try
                            End If

                        Case GALMEREXServer.GALMEREXCommandType.UpdateContestantToDisplay
                            ' LiveStream shows arrivals newest first in ItemCount order.
                            ' Contestants itself is locked but never changed here.
                            If ClientType = GALMEREXServer.TypeOfConnection.LiveStream Then
                                Try
                                    MyDispatcher.Invoke(New Action(Sub()
                                                                       SyncLock Contestants
                                                                           Dim myCon As New DalleNix.Common.mContestantObject(myServerMessage.Payload)
                                                                           myCon.Place = ItemCount
                                                                           ItemCount += 1
                                                                           ' Trims each column to NoItemsToDisplay before
                                                                           ' inserting. This removes the row flagged with
                                                                           ' bRemove on the previous call: with 16 rows
                                                                           ' allowed, column 1 comes in at 17, drops to 16, and
                                                                           ' is back at 17 after the insert.
                                                                           While ResultDisplayCol1.Count > NoItemsToDisplay
                                                                               ResultDisplayCol1.RemoveAt(ResultDisplayCol1.Count - 1)
                                                                           End While
                                                                           While ResultDisplayCol2.Count > NoItemsToDisplay
                                                                               ResultDisplayCol2.RemoveAt(ResultDisplayCol2.Count - 1)
                                                                           End While

                                                                           ' Builds the header from the bib, the name and a
                                                                           ' result. With no gun result, it takes the last
                                                                           ' checkpoint before the first empty one: checkpoints
                                                                           ' "0:10", "0:21", "" for bib 12 give "12 - Name -
                                                                           ' 0:21".
                                                                           Dim sHeader As String = CType(myCon.BibNumber, String) + " - " + myCon.FullName + " - "
                                                                           If myCon.GunResult <> "" Then
                                                                               sHeader += myCon.GunResult
                                                                           Else
                                                                               Dim sCP As String = ""
                                                                               For Each checkpoint As DalleNix.Common.mCheckpointObject In myCon.Checkpoints
                                                                                   If checkpoint.CheckpointResult = "" Then Exit For
                                                                                   sCP = checkpoint.CheckpointResult
                                                                               Next
                                                                               sHeader += sCP
                                                                           End If

                                                                           EventHeader = sHeader
                                                                           myCon.DisplayLapcounter = ShowLapcount
                                                                           ResultDisplayCol1.Insert(0, myCon)
                                                                           If ResultDisplayCol1.Count > NoItemsToDisplay + 1 Then
                                                                               While ResultDisplayCol1.Count > NoItemsToDisplay
                                                                                   Dim ConTmp1 As New DalleNix.Common.mContestantObject(ResultDisplayCol1(ResultDisplayCol1.Count - 1).CreatePayload())
                                                                                   ConTmp1.Place = ResultDisplayCol1(ResultDisplayCol1.Count - 1).Place
                                                                                   ResultDisplayCol2.Insert(0, ConTmp1)
                                                                                   ResultDisplayCol1.RemoveAt(ResultDisplayCol1.Count - 1)
                                                                               End While
                                                                               While ResultDisplayCol2.Count > NoItemsToDisplay
                                                                                   ResultDisplayCol2.RemoveAt(ResultDisplayCol2.Count - 1)
                                                                               End While
                                                                           End If
                                                                           ' When column 1 reaches NoItemsToDisplay + 1, a copy
                                                                           ' of its bottom row, keeping its place, goes to the
                                                                           ' top of column 2. The original is only flagged with
                                                                           ' bRemove and is removed by the trim on the next
                                                                           ' arrival.
                                                                           If ResultDisplayCol1.Count > NoItemsToDisplay Then
                                                                               Dim ConTmp1 As New DalleNix.Common.mContestantObject(ResultDisplayCol1(ResultDisplayCol1.Count - 1).CreatePayload())
                                                                               ConTmp1.Place = ResultDisplayCol1(ResultDisplayCol1.Count - 1).Place
                                                                               ResultDisplayCol2.Insert(0, ConTmp1)

                                                                               ResultDisplayCol1.Item(ResultDisplayCol1.Count - 1).bRemove = True
                                                                           End If
                                                                           ' Column 2's overflow row is flagged the same way
                                                                           ' and trimmed on the next arrival.
                                                                           If ResultDisplayCol2.Count > NoItemsToDisplay Then
                                                                               ResultDisplayCol2.Item(ResultDisplayCol2.Count - 1).bRemove = True
                                                                           End If
                                                                       End SyncLock

                                                                   End Sub), DispatcherPriority.Normal, {})
                                Catch ex As Exception

                                End Try
                            End If
                        ' The payload is "name;offset"; a non-numeric offset becomes 0. A payload
                        ' without ";" makes PayLoad(1) in the log line raise, so the outer handler
                        ' logs a parse error and no clock is set.
                        Case GALMEREXServer.GALMEREXCommandType.SetClock
                            SendMessageDispatcher("SET SINGLE CLOCK START")
                            Dim PayLoad() As String = myServerMessage.Payload.Split(";"c)

                            Dim myClockOffSet As Long
                            Dim myClockName As String = ""

                            SendMessageDispatcher("Name [" + PayLoad(0) + "], Time [" + PayLoad(1) + "]")
                            Try
                                myClockName = PayLoad(0)
                                If IsNumeric(PayLoad(1)) Then
                                    myClockOffSet = CLng(PayLoad(1))
                                Else
                                    myClockOffSet = 0
                                End If
                            Catch ex As Exception

                            End Try


                            Try
                                MyDispatcher.Invoke(New Action(Sub()
                                                                   SyncLock SingleClock
                                                                       ' SingleClock is replaced by a new instance, which
                                                                       ' raises its property change for bindings; the lock
                                                                       ' is taken on the instance being replaced.
                                                                       SingleClock = New DalleNix.Common.mClockObject(myClockName, myClockOffSet)
                                                                   End SyncLock

                                                               End Sub), DispatcherPriority.Normal, {})
                            Catch ex As Exception

                            End Try
                            SendMessageDispatcher("SET SINGLE CLOCK END")
                        ' Same "name;offset" payload. An existing clock with that name is replaced
                        ' by a new one appended at the end, so it moves to the last position. A
                        ' new name is added and also becomes the SingleClock.
                        Case GALMEREXServer.GALMEREXCommandType.AddClock
                            SendMessageDispatcher("SET RUNNING TIME START")
                            Dim PayLoad() As String = myServerMessage.Payload.Split(";"c)
                            Dim myClockName As String = ""
                            Dim myClockOffSet As Long
                            Dim myClockFound As Integer
                            SendMessageDispatcher("Name [" + PayLoad(0) + "], Time [" + PayLoad(1) + "]")
                            Try
                                myClockName = PayLoad(0)
                                If IsNumeric(PayLoad(1)) Then
                                    myClockOffSet = CLng(PayLoad(1))
                                Else
                                    myClockOffSet = 0
                                End If
                            Catch ex As Exception

                            End Try

                            ' The index is looked up on this worker thread, before the UI thread
                            ' removes it.
                            myClockFound = FindClock(myClockName)
                            If myClockFound >= 0 Then
                                SendMessageDispatcher("Clock found [" + CType(myClockFound, String) + "].")
                                Try
                                    MyDispatcher.Invoke(New Action(Sub()
                                                                       SyncLock Clocks
                                                                           Clocks.RemoveAt(myClockFound)
                                                                           Clocks.Add(New DalleNix.Common.mClockObject(myClockName, myClockOffSet))
                                                                       End SyncLock

                                                                   End Sub), DispatcherPriority.Normal, {})
                                Catch ex As Exception

                                End Try
                            Else
                                SendMessageDispatcher("Adding Clock.")
                                Try
                                    MyDispatcher.Invoke(New Action(Sub()
                                                                       SyncLock Clocks
                                                                           Clocks.Add(New DalleNix.Common.mClockObject(myClockName, myClockOffSet))
                                                                       End SyncLock
                                                                       SyncLock SingleClock
                                                                           SingleClock = New DalleNix.Common.mClockObject(myClockName, myClockOffSet)
                                                                       End SyncLock

                                                                   End Sub), DispatcherPriority.Normal, {})
                                Catch ex As Exception

                                End Try
                            End If

                            SendMessageDispatcher("SET RUNNING TIME END")
                        Case GALMEREXServer.GALMEREXCommandType.RemoveClock

                            ' The payload is the clock name, matched exactly; an unknown name is
                            ' ignored.
                            Dim iClockToRemove As Integer = FindClock(myServerMessage.Payload)
                            If iClockToRemove >= 0 Then
                                Try
                                    MyDispatcher.Invoke(New Action(Sub()
                                                                       SyncLock Clocks
                                                                           Clocks.RemoveAt(iClockToRemove)
                                                                       End SyncLock
                                                                   End Sub), DispatcherPriority.Normal, {})
                                Catch ex As Exception

                                End Try
                            End If
                        Case GALMEREXServer.GALMEREXCommandType.SetDisplayType
                            Dim myTypeOfConnection As DalleNix.GALMEREXServer.TypeOfConnection
                            ' Matched case-insensitively; any unrecognised name maps to Unknown.
                            Select Case myServerMessage.Payload.ToLower
                                Case "unknown"
                                    myTypeOfConnection = DalleNix.GALMEREXServer.TypeOfConnection.Unknown
                                Case "scoreboard"
                                    myTypeOfConnection = DalleNix.GALMEREXServer.TypeOfConnection.Scoreboard
                                Case "speakeraid"
                                    myTypeOfConnection = DalleNix.GALMEREXServer.TypeOfConnection.SpeakerAid
                                Case "livestream"
                                    myTypeOfConnection = DalleNix.GALMEREXServer.TypeOfConnection.LiveStream
                                Case "singleliveclock"
                                    myTypeOfConnection = DalleNix.GALMEREXServer.TypeOfConnection.SingleLiveClock
                                Case "fullliveclock"
                                    myTypeOfConnection = DalleNix.GALMEREXServer.TypeOfConnection.FullLiveClock
                                Case "timeofday"
                                    myTypeOfConnection = DalleNix.GALMEREXServer.TypeOfConnection.TimeOfDay
                                Case Else
                                    myTypeOfConnection = DalleNix.GALMEREXServer.TypeOfConnection.Unknown
                            End Select

                            Try
                                MyDispatcher.Invoke(New Action(Sub()
                                                                   ' The ClientType setter already re-identifies and
                                                                   ' clears the columns. ItemCount is reset so
                                                                   ' LiveStream places restart at 1.
                                                                   ClientType = myTypeOfConnection
                                                                   ItemCount = 1
                                                                   ResultDisplayCol1.Clear()
                                                                   ResultDisplayCol2.Clear()
                                                                   ResultDisplayCol3.Clear()

                                                                   RaiseEvent ClientTypeChanged(myTypeOfConnection)
                                                               End Sub), DispatcherPriority.Normal, {})
                            Catch ex As Exception

                            End Try
                        Case Else
                            SendMessageDispatcher("Unknown message format or header.")
                    End Select
                Else
                    SendMessageDispatcher(myServerMessage.ErrorMsg)
                    ErrorMessage = myServerMessage.ErrorMsg
                End If
            Else
                SendMessageDispatcher("Format error.")

            End If
        Catch ex As Exception
            SendMessageDispatcher("Error parsing message:" + vbCrLf + ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' FixBuffers skips RunWorkerAsync while the worker is busy, so frames queued during a run are
    ''' picked up by this restart.
    ''' </summary>
    Private Sub bgw_Completed(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        If RecieveBuffer.Count > 0 Then
            Try
                If bgwWorker.IsBusy = False Then
                    bgwWorker.RunWorkerAsync()
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Raises DebugInfo on the UI thread. Invoke blocks the caller until the handlers return, and a
    ''' failure is shown in a message box.
    ''' </summary>
    Private Sub SendMessageDispatcher(ByVal Message As String)
        Try
            MyDispatcher.Invoke(New Action(Sub()
                                               RaiseEvent DebugInfo(Message)
                                           End Sub), DispatcherPriority.Normal, {})
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Prefixes the saved remainder, then cuts out every complete frame. For "xx*#%A#1%*#*#%B": the
    ''' text is cut to start at the header, "*#%A#1%*#" is queued, and "*#%B" is kept in RestBuffer
    ''' for the next read.
    ''' </summary>
    Private Sub FixBuffers(ByVal strData As String)

        Dim strTemp As String = RestBuffer & strData
        Dim strPayLoad As String = ""
        RestBuffer = ""
        ' Text with neither marker is dropped, because RestBuffer has already been cleared.
        If (InStr(strTemp, CommandFooter, CompareMethod.Text) <> 0) Or (InStr(strTemp, CommandHeader, CompareMethod.Text) <> 0) Then

            Try
                ' Discards anything before the first header. With a footer but no header, InStr
                ' returns 0 and Mid raises for a start of 0, so the text is left whole and the
                ' first frame keeps its leading text.
                strTemp = Mid(strTemp, InStr(strTemp, CommandHeader, CompareMethod.Text))
            Catch ex As Exception

            End Try

            Do While (InStr(strTemp, CommandFooter, CompareMethod.Text) <> 0)

                Try
                    ' The frame runs up to and including the footer: a footer found at position 7
                    ' gives a length of 7 + 2 = 9.
                    strPayLoad = Mid(strTemp, 1, (InStr(strTemp, CommandFooter, CompareMethod.Text)) + (Len(CommandFooter) - 1))
                Catch ex As Exception

                End Try

                Try
                    ' The rest starts just after the footer, at position 7 + 3 = 10 in that
                    ' example.
                    strTemp = Mid(strTemp, (InStr(strTemp, CommandFooter, CompareMethod.Text)) + Len(CommandFooter))
                Catch ex As Exception

                End Try

                Try
                    SyncLock RecieveBuffer
                        RecieveBuffer.Add(strPayLoad)
                    End SyncLock

                    Try
                        ' Starts the worker for each frame unless it is already running;
                        ' bgw_Completed covers frames queued while it runs.
                        If bgwWorker.IsBusy = False Then
                            bgwWorker.RunWorkerAsync()
                        End If
                    Catch ex As Exception

                    End Try
                Catch ex As Exception

                End Try


            Loop

            Try
                ' A remainder made only of whitespace is discarded rather than kept.
                If Trim(strTemp) <> "" Then
                    RestBuffer = strTemp

                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Socket read callback. It queues received text for parsing and re-arms the next read. A read
    ''' of zero bytes (server closed) or an IOException from the stream disconnects.
    ''' </summary>
    Private Sub doRead(ByVal ar As IAsyncResult)
        RaiseEvent DebugInfo("doRead Called")
        Dim numberOfByteRead As Integer
        Dim strData As String

        Try
            If client.Connected Then
                RaiseEvent DebugInfo("Connected?????")
            Else
                RaiseEvent DebugInfo("Disconnected????")
            End If
            ' EndRead returns the byte count; an IOException skips the rest of the block and
            ' leaves the count at 0.
            numberOfByteRead = client.GetStream().EndRead(ar)
            ' Reasserted on every successful read; the setter only re-identifies on a change into
            ' Connected.
            ServerState = ConnectionState.Connected
            RaiseEvent DebugInfo("Connected!")

        Catch ex As IOException
            ' After Disconnect the count is still 0, so the zero-byte branch below runs Disconnect
            ' again and stops the loop.
            Disconnect()
        Catch ex As Exception

        End Try

        If numberOfByteRead > 0 Then
            ' The stateful decoder keeps the trailing bytes of a split character for the next
            ' read. The array is sized by GetCharCount (VB adds one slot), and the string uses
            ' only the count that GetChars actually wrote.
            Dim chars(ReadDecoder.GetCharCount(myreadBuffer, 0, numberOfByteRead)) As Char
            strData = New String(chars, 0, ReadDecoder.GetChars(myreadBuffer, 0, numberOfByteRead, chars, 0))
            FixBuffers(strData)
        Else
            ' Nothing read: the server closed the stream (or the read failed), so no new read.
            Disconnect()
            Exit Sub
        End If
        Try
            ' Arms the next read into the same buffer; FixBuffers has already consumed the
            ' previous contents.
            client.GetStream().BeginRead(myreadBuffer, 0, BYTES_TO_READ, New AsyncCallback(AddressOf doRead), Nothing)
        Catch ex As IOException
            Disconnect()
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Advances ResultToDisplay and EventHeader to the next distance in sorted order, wrapping
    ''' around. With sorted distances A, B, C: current B gives C, current C gives A, and a current
    ''' value not in the list gives A.
    ''' </summary>
    Private Sub SetResultToDisplay()
        Dim ResultIndex As Integer
        ' Collects the distinct distances of all contestants, ordered by Distance.
        Dim Events As Object = (From n In Contestants Order By n.Distance Select n.Distance).Distinct
        Dim List As New List(Of String)
        For Each sEvent As Object In Events
            List.Add(CType(sEvent, String))
        Next

        If Not List Is Nothing Then

            Dim bFound As Boolean = False
            For Each item As String In List
                If item = ResultToDisplay Then
                    bFound = True
                    Exit For
                End If
                ResultIndex += 1
            Next

            ' With no contestants the list is empty and Item(0) raises. The tick's handler absorbs
            ' that, RunMode stays EndOfList, and the selection is retried on each tick.
            If bFound = False Then
                EventHeader = List.Item(0)
                ResultToDisplay = List.Item(0)

            Else
                If ResultIndex = List.Count - 1 Then
                    EventHeader = List.Item(0)
                    ResultToDisplay = List.Item(0)
                Else
                    EventHeader = List.Item(ResultIndex + 1)
                    ResultToDisplay = List.Item(ResultIndex + 1)
                End If
            End If
        Else
            EventHeader = ""
            ResultToDisplay = ""
        End If
    End Sub

    ''' <summary>
    ''' Runs on the timer's dispatcher thread. The timer is stopped on entry and restarted at the
    ''' end only for Scoreboard clients, so ticks never overlap and other client types stop the
    ''' rotation. Any exception is swallowed, leaving RunMode as it was.
    ''' </summary>
    Private Sub tmrResultChange_Tick(ByVal sender As Object, ByVal e As EventArgs)
        tmrResultChange.Stop()
        Try
            If RunMode = ResultLoadState.FirstLoad Then
                ' Takes the first NoItemsToDisplay * 3 places of the current distance in place
                ' order: with 16 rows, places 1 to 48.
                Dim MyContestantlist = (From n In Contestants Where n.Distance = ResultToDisplay And n.Place < ((NoItemsToDisplay * 3) + 1) Order By n.Place)
                Dim iItemCounter As Integer = NoItemsToDisplay

                Dim iCounter As Integer = 1
                For Each Contestant As DalleNix.Common.mContestantObject In MyContestantlist
                    ' After NoItemsToDisplay items it moves to the next column and stops after the
                    ' third. With 16 rows and consecutive places, places 1-16 go to column 1,
                    ' 17-32 to column 2 and 33-48 to column 3.
                    If iItemCounter = 0 Then
                        iCounter += 1
                        If iCounter > 3 Then Exit For
                        iItemCounter = NoItemsToDisplay
                    End If
                    Try
                        Dim myCon As New DalleNix.Common.mContestantObject(Contestant.CreatePayload())
                        myCon.Place = Contestant.Place

                        Select Case iCounter
                            Case 1
                                ResultDisplayCol1.Add(myCon)
                            Case 2
                                ResultDisplayCol2.Add(myCon)
                            Case 3
                                ResultDisplayCol3.Add(myCon)
                        End Select
                    Catch ex As Exception
                        SendMessageDispatcher(vbTab + "Error: " + ex.Message)
                    End Try

                    iItemCounter -= 1
                    ' Leaves CurrIndex at the first place not shown; after loading 48 items from 1
                    ' it is 49.
                    CurrIndex += 1
                Next
                ' Holds the full first screen for 5 s before scrolling begins.
                tmrResultChange.Interval = New TimeSpan(0, 0, 5)
                bFirstNormalRun = True
                RunMode = ResultLoadState.NormalRun
            ElseIf RunMode = ResultLoadState.NormalRun Then
                tmrResultChange.Interval = New TimeSpan(0, 0, 2)

                ' Looks up the contestant holding place CurrIndex in the current distance.
                Dim MyContestantlist = (From n In Contestants Where n.Distance = ResultToDisplay And n.Place = CurrIndex)
                If MyContestantlist Is Nothing Then
                    tmrResultChange.Interval = New TimeSpan(0, 0, 5)
                    RunMode = ResultLoadState.EndOfList
                    CurrIndex = 1
                Else
                    ' No contestant has that place, so the list has ended; the last screen is held
                    ' for 5 s.
                    If MyContestantlist.Count = 0 Then
                        tmrResultChange.Interval = New TimeSpan(0, 0, 5)
                        RunMode = ResultLoadState.EndOfList
                        CurrIndex = 1
                    Else
                        Dim ConTmp1 As New DalleNix.Common.mContestantObject(MyContestantlist(0).CreatePayload())
                        ConTmp1.Place = MyContestantlist(0).Place
                        ' Scrolls by one row. The new place is appended to column 3, each column's
                        ' top row is copied to the bottom of the column before it, and each top
                        ' row is flagged with bRemove. After the first tick removes nothing, each
                        ' column keeps NoItemsToDisplay + 1 rows, with the top row removed on the
                        ' next tick.
                        ResultDisplayCol3.Add(ConTmp1)

                        If bFirstNormalRun = False Then
                            ResultDisplayCol3.RemoveAt(0)
                        End If

                        Dim ConTmp2 As New DalleNix.Common.mContestantObject(ResultDisplayCol3.Item(0).CreatePayload())
                        ConTmp2.Place = ResultDisplayCol3.Item(0).Place
                        ResultDisplayCol2.Add(ConTmp2)

                        ResultDisplayCol3.Item(0).bRemove = True
                        If bFirstNormalRun = False Then
                            ResultDisplayCol2.RemoveAt(0)
                        End If

                        Dim ConTmp3 As New DalleNix.Common.mContestantObject(ResultDisplayCol2.Item(0).CreatePayload())
                        ConTmp3.Place = ResultDisplayCol2.Item(0).Place
                        ResultDisplayCol1.Add(ConTmp3)

                        ResultDisplayCol2.Item(0).bRemove = True
                        If bFirstNormalRun = False Then
                            ResultDisplayCol1.RemoveAt(0)
                        End If

                        ResultDisplayCol1.Item(0).bRemove = True
                        CurrIndex += 1
                    End If
                End If

                bFirstNormalRun = False

            ElseIf RunMode = ResultLoadState.EndOfList Then
                ' Clears the columns, moves to the next distance and reloads it on the next tick,
                ' 2 s later.
                tmrResultChange.Interval = New TimeSpan(0, 0, 2)

                ResultDisplayCol1.Clear()
                ResultDisplayCol2.Clear()
                ResultDisplayCol3.Clear()

                SetResultToDisplay()
                RunMode = ResultLoadState.FirstLoad
            End If

        Catch ex As Exception

        End Try

        If ClientType = GALMEREXServer.TypeOfConnection.Scoreboard Then tmrResultChange.Start()
    End Sub

    ''' <summary>
    ''' Takes a snapshot of the queue and clears it under the lock, then parses outside the lock so
    ''' FixBuffers can keep queueing during a slow parse.
    ''' </summary>
    Private Sub bgwWorker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        If RecieveBuffer.Count > 0 Then
            Dim myRecList As New List(Of String)
            SyncLock RecieveBuffer
                For Each item As String In RecieveBuffer
                    myRecList.Add(item)
                Next
                RecieveBuffer.Clear()
            End SyncLock

            For Each item As String In myRecList
                If Trim(item) <> "" Then ParseMessage(item)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Every 250 ms it refreshes each clock and a running SingleClock on the UI thread, and counts
    ''' down to the next address probe. The timer is stopped during the work and restarted at the
    ''' end.
    ''' </summary>
    Private Sub tmrUpdate_Tick(ByVal sender As Object, ByVal e As EventArgs)
        tmrUpdate.Stop()
        Try
            Dim iCounter As Integer = 0
            For Each Clock As DalleNix.Common.mClockObject In Clocks
                Try
                    ' Invoke runs synchronously, so the lambda sees the current value of iCounter.
                    MyDispatcher.Invoke(New Action(Sub()
                                                       SyncLock Clocks
                                                           Clocks.Item(iCounter).UpdateTime()
                                                       End SyncLock
                                                   End Sub), DispatcherPriority.Normal, {})
                Catch ex As Exception

                End Try
                iCounter += 1
            Next

            If SingleClock.isRunning Then
                Try
                    MyDispatcher.Invoke(New Action(Sub()
                                                       SingleClock.UpdateTime()
                                                   End Sub), DispatcherPriority.Normal, {})
                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception

        End Try

        CheckIPTimer -= 1
        If CheckIPTimer < 0 Then
            Try
                ' A probe still running keeps its place; the countdown is reset either way.
                If bgwCheckIPS.IsBusy = False Then
                    bgwCheckIPS.RunWorkerAsync()
                End If
                CheckIPTimer = constCheckIPsTimer
            Catch ex As Exception

            End Try
        End If

        tmrUpdate.Start()
    End Sub

    ''' <summary>
    ''' Probes each address with a short-lived TCP connection to the control port and records the
    ''' outcome in IPState for Connect to read. Each connect blocks until it succeeds or fails, so
    ''' an unreachable address can make a pass long; tmrUpdate starts no second pass while this one
    ''' is busy.
    ''' </summary>
    Private Sub bgwCheckIPS_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Dim checkClient As TcpClient = Nothing

        For Each IPs As DalleNix.Common.mIPAdresObject In IPAddressesList
            Try
                checkClient = New TcpClient
                checkClient.SendTimeout = 2000
                Dim bValid As Boolean
                Dim myIPAddress As IPAddress = Nothing
                bValid = IPAddress.TryParse(IPs.IPAddress, myIPAddress)
                If bValid = True Then
                    checkClient.Connect(New System.Net.IPEndPoint(myIPAddress, ServerControlPort))
                    If checkClient.Connected Then
                        IPs.IPState = DalleNix.Common.enumIpState.Available
                    Else
                        IPs.IPState = DalleNix.Common.enumIpState.Unavailable
                    End If

                Else
                    ' Text that does not parse is marked NotAValidIPAddress without any connection
                    ' attempt.
                    IPs.IPState = DalleNix.Common.enumIpState.NotAValidIPAddress
                End If
            Catch ex As System.Net.Sockets.SocketException

                ' Socket error 10061 is recorded as PortClosed and 10060 as Unreachable; any other
                ' code is recorded as Unavailable.
                Select Case ex.ErrorCode
                    Case 10061
                        IPs.IPState = DalleNix.Common.enumIpState.PortClosed
                    Case 10060
                        IPs.IPState = DalleNix.Common.enumIpState.Unreachable
                    Case Else
                        IPs.IPState = DalleNix.Common.enumIpState.Unavailable
                End Select
            Catch ex As Exception
                IPs.IPState = DalleNix.Common.enumIpState.Unavailable
                RaiseEvent DebugInfo(vbTab + "bgwCheckIPS_DoWork:Error" + vbCrLf + ex.Message)
            End Try
            ' The probe connection is closed whether or not it succeeded.
            If checkClient Is Nothing = False Then
                Try
                    checkClient.Close()
                Catch ex As Exception

                End Try
                Try
                    checkClient = Nothing
                Catch ex As Exception

                End Try
            End If
        Next
    End Sub

    Private Sub bgwCheckIPS_Completed(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
    End Sub

    ''' <summary>
    ''' The dispatcher is stored first, because SendMessageDispatcher and every collection change
    ''' depend on it. Addresses that fail validation are skipped. The update timer and an initial
    ''' probe are started, while the rotation timer waits for the first EndSync. Connect has to be
    ''' called separately once a probe has marked an address Available.
    ''' </summary>
    Public Sub New(ByVal Disp As System.Windows.Threading.Dispatcher, ByVal IPList As List(Of String))
        Me.MyDispatcher = Disp
        Try
            For Each IP As String In IPList
                Me.AddIP(IP)
            Next
        Catch ex As Exception
            MsgBox("GALMEREXClient:Contructor:Error" + vbCrLf + ex.Message)
        End Try
        bgwCheckIPS = New BackgroundWorker
        AddHandler bgwCheckIPS.DoWork, AddressOf bgwCheckIPS_DoWork
        AddHandler bgwCheckIPS.RunWorkerCompleted, AddressOf bgwCheckIPS_Completed

        bgwWorker = New BackgroundWorker
        AddHandler bgwWorker.DoWork, AddressOf bgwWorker_DoWork
        AddHandler bgwWorker.RunWorkerCompleted, AddressOf bgw_Completed

        tmrResultChange = New System.Windows.Threading.DispatcherTimer()
        tmrResultChange.Interval = New TimeSpan(0, 0, 0, 2)
        AddHandler tmrResultChange.Tick, AddressOf tmrResultChange_Tick

        tmrUpdate = New DispatcherTimer()
        tmrUpdate.Interval = New TimeSpan(0, 0, 0, 0, 250)
        AddHandler tmrUpdate.Tick, AddressOf tmrUpdate_Tick

        tmrUpdate.Start()
        Try
            bgwCheckIPS.RunWorkerAsync()
        Catch ex As Exception

        End Try
    End Sub
End Class

End Namespace

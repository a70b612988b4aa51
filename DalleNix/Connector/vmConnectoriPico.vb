' Connects to a tag reader over TCP, turns the text stream it sends into tag records, and hands
' them to the UI thread. A second, short-lived connection to port 9999 of the same host carries
' control commands and their replies. Received bytes are appended to one of two string caches. A
' BackgroundWorker drains the cache not being written, splits it into lines, keeps lines of
' accepted lengths and passes them to SendDataViaDispatcher, which filters them, logs them to file
' and raises the tag events through the Dispatcher given to the constructor. doRead, AddManualTag
' and the idle tick flip the cache flag just before starting the parser, and the parser drains the
' cache opposite to the flag, so the flag, the carried-over partial line and the idle timer must
' stay in step.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Threading
Imports System.Net.Sockets
Imports System.Text
Namespace Connector
''' <summary>
''' Property setters notify through OnPropertyChanged, and several of them, such as
''' ReaderConnectionState and ErrorLog, are also assigned from worker or socket threads, not only
''' from the UI thread.
''' </summary>
Public Class vmConnectoriPico
    Inherits Common.mBase


#Region "Declarations"
    ''' <summary>
    ''' Raised on the dispatcher thread by ParseTimeSyncResponse: True when the device clock is
    ''' within two seconds of SendTime, False otherwise.
    ''' </summary>
    Event TimeSyncOk(isOk As Boolean)

    ''' <summary>
    ''' Recent finish tags used by SendDataViaDispatcher to suppress repeated tag IDs; the oldest
    ''' entries are removed first once the count passes FilterMaxCount.
    ''' </summary>
    Private _FilterList As New List(Of Common.mBaseTag)

    ''' <summary>
    ''' RunWorkerAsync throws when a worker is already busy, so every start checks IsBusy, checks it
    ''' again inside a Try and swallows the exception.
    ''' </summary>
    Private bgwConnect As BackgroundWorker
    Private bgwParse As BackgroundWorker

    ''' <summary>
    ''' Data connection to ServerIP:ServerPort; it is replaced on each connect and read
    ''' asynchronously by doRead.
    ''' </summary>
    Private client As TcpClient
    Private Const BYTES_TO_READ As Integer = 1024
    ''' <summary>
    ''' Receive buffer for the data stream, reused by every read. VB gives it bounds 0..1024, but
    ''' reads request only BYTES_TO_READ bytes.
    ''' </summary>
    Private readBuffer(1024) As Byte


    ''' <summary>
    ''' Control connection to port 9999 of ServerIP, opened anew for each command;
    ''' ParseTimeSyncResponse closes its stream after a reply.
    ''' </summary>
    Private ClientControl As TcpClient
    ''' <summary>
    ''' Local time when the last control command was sent; ParseTimeSyncResponse measures the device
    ''' clock against it.
    ''' </summary>
    Private SendTime As DateTime
    ''' <summary>
    ''' Receives the control reply that SendDataToPelviria reads.
    ''' </summary>
    Private myWriteBuffer(BYTES_TO_READ) As Byte
    Private bgwControl As BackgroundWorker
    ''' <summary>
    ''' Identifies the command in flight. It stays Connecting for the initial getdate probe, so only
    ''' that probe's connection failures are reported or clear the elite-reader flags.
    ''' </summary>
    Private ControlMessage As ControlMessage = Connector.ControlMessage.Connecting
    ''' <summary>
    ''' Text of the next control command, ending in CRLF, set before bgwControl starts.
    ''' </summary>
    Private SyncMessage As String = ""

    Private strBuffer As String = ""

    ''' <summary>
    ''' Trailing partial line from the previous parse run, put in front of the next drained cache.
    ''' </summary>
    Private strRestbuffer As String = ""

    ''' <summary>
    ''' Dispatcher of the UI thread; events and most property updates coming from socket callbacks
    ''' are marshalled through its Invoke.
    ''' </summary>
    Private MyDispatcher As Dispatcher

    ''' <summary>
    ''' Picks the cache that reads and manual tags append to, while the parser drains the other.
    ''' Example: while True, data goes to strBuffer1; flipping to False and starting the parser
    ''' makes it drain strBuffer1 while new data lands in strBuffer2.
    ''' </summary>
    Private bWriteToFirstCache As Boolean = True
    Private strBuffer1 As String = ""
    Private strBuffer2 As String = ""
    ''' <summary>
    ''' Lock for both caches; the cache strings themselves are reassigned on every append and drain.
    ''' </summary>
    Private ReadOnly CacheLock As New Object

    ''' <summary>
    ''' Fires 50 ms after a parse run ends, so text that arrived while the parser was busy is
    ''' drained even if no further read comes.
    ''' </summary>
    Private tmrIdle As DispatcherTimer

    ''' <summary>
    ''' Chunk queue filled by doRead2 and emptied by bgwParse_DoWork2.
    ''' </summary>
    Private BuffReceive As New List(Of String)

#End Region

#Region "Events"
    ''' <summary>
    ''' Raised by the ReaderConnectionState setter on whichever thread assigns the state.
    ''' </summary>
    Event ConnectionStateChanged(State As ReaderConnectionStates)
    ''' <summary>
    ''' Raised once per accepted line when UseRawData is True.
    ''' </summary>
    Event ReceiveRAWData(DataLine As String)
    ''' <summary>
    ''' Raised once per batch with the tags that passed the date-range check and the duplicate
    ''' filter.
    ''' </summary>
    Event ReceiveTagData(Tag As List(Of Common.mBaseTag))

#End Region
#Region "Properties"

    Private _ServerIP As String = "127.0.0.1"
    Public Property ServerIP() As String
        Get
            Return _ServerIP
        End Get
        Set(ByVal value As String)
            _ServerIP = value
            OnPropertyChanged("ServerIP")
        End Set
    End Property

    Private _ServerPort As Integer = 10000
    Public Property ServerPort() As Integer
        Get
            Return _ServerPort
        End Get
        Set(ByVal value As Integer)
            _ServerPort = value
            OnPropertyChanged("ServerPort")
        End Set
    End Property

    Private _ServerLabel As String = "pelviRia 1"
    Public Property ServerLabel() As String
        Get
            Return _ServerLabel
        End Get
        Set(ByVal value As String)
            _ServerLabel = value
            OnPropertyChanged("ServerLabel")
        End Set
    End Property

    ''' <summary>
    ''' Set True when the control port accepted a connection during connect, and False when that
    ''' probe failed.
    ''' </summary>
    Private _isEliteReader As Boolean
    Public Property isEliteReader() As Boolean
        Get
            Return _isEliteReader
        End Get
        Set(ByVal value As Boolean)
            _isEliteReader = value
            OnPropertyChanged("isEliteReader")
        End Set
    End Property

    ''' <summary>
    ''' Set from the last control reply: True when the device clock differed from SendTime by more
    ''' than two seconds.
    ''' </summary>
    Private _TimeOutOfSync As Boolean
    Public Property TimeOutOfSync() As Boolean
        Get
            Return _TimeOutOfSync
        End Get
        Set(ByVal value As Boolean)
            _TimeOutOfSync = value
            OnPropertyChanged("TimeOutOfSync")
        End Set
    End Property

    ''' <summary>
    ''' When non-empty, it is copied into each tag and appended as ";" plus its value to the line
    ''' saved to file.
    ''' </summary>
    Private _Checkpoint As String = ""
    Public Property Checkpoint() As String
        Get
            Return _Checkpoint
        End Get
        Set(ByVal value As String)
            _Checkpoint = value
            OnPropertyChanged("Checkpoint")
        End Set
    End Property

    Private _ReaderConnectionState As ReaderConnectionStates = ReaderConnectionStates.Disconnected
    Public Property ReaderConnectionState() As ReaderConnectionStates
        Get
            Return _ReaderConnectionState
        End Get
        Set(ByVal value As ReaderConnectionStates)
            ' Also refreshes EliteReaderVisibility, whose getter depends on this state, and raises
            ' ConnectionStateChanged on the calling thread, which may be a socket or worker
            ' thread.
            _ReaderConnectionState = value
            OnPropertyChanged("ReaderConnectionState")
            OnPropertyChanged("EliteReaderVisibility")
            RaiseEvent ConnectionStateChanged(_ReaderConnectionState)
        End Set
    End Property

    ''' <summary>
    ''' Counts delivered lines: one per raw line, or the size of each tag batch.
    ''' </summary>
    Private _TagCount As Integer
    Public Property TagCount() As Integer
        Get
            Return _TagCount
        End Get
        Set(ByVal value As Integer)
            _TagCount = value
            OnPropertyChanged("TagCount")
        End Set
    End Property

    Private _ErrorLog As String
    Public Property ErrorLog() As String
        Get
            Return _ErrorLog
        End Get
        Set(ByVal value As String)
            _ErrorLog = value
            OnPropertyChanged("ErrorLog")
            ' Each assignment counts toward ErrorCount, so setting a message can clear it. The
            ' assignment that raises the count to 101 empties the log at once, including that same
            ' message.
            ErrorCount += 1
        End Set
    End Property

    Private _ErrorCount As Integer

    Public Property ErrorCount() As Integer
        Get
            Return _ErrorCount
        End Get
        Set(ByVal value As Integer)
            _ErrorCount = value
            ' Past 100, the log text is emptied and the count restarts at 0. For example, an
            ' increment from 100 gives 101, clears ErrorLog and stores 0.
            If _ErrorCount > 100 Then
                _ErrorLog = ""
                OnPropertyChanged("ErrorLog")
                _ErrorCount = 0
            End If
            OnPropertyChanged("ErrorCount")
        End Set
    End Property

    Private _UseFilter As Boolean = True
    Public Property UseFilter() As Boolean
        Get
            Return _UseFilter
        End Get
        Set(ByVal value As Boolean)
            _UseFilter = value
            OnPropertyChanged("UseFilter")
        End Set
    End Property


    ''' <summary>
    ''' Upper limit for FilterList; each accepted tag removes at most one entry once the count
    ''' exceeds it.
    ''' </summary>
    Private _FilterMaxCount As Integer = 10
    Public Property FilterMaxCount() As Integer
        Get
            Return _FilterMaxCount
        End Get
        Set(ByVal value As Integer)
            _FilterMaxCount = value
            OnPropertyChanged("FilterMaxCount")
        End Set
    End Property


    ''' <summary>
    ''' True forwards each line as raw text and skips tag parsing, the date check and the filter.
    ''' </summary>
    Private _UseRawData As Boolean = False
    Public Property UseRawData() As Boolean
        Get
            Return _UseRawData
        End Get
        Set(ByVal value As Boolean)
            _UseRawData = value
            OnPropertyChanged("UseRawData")
        End Set
    End Property

    Private _LogPath As String
    Public Property LogPath() As String
        Get
            Return _LogPath
        End Get
        Set(ByVal value As String)
            _LogPath = value
            OnPropertyChanged("LogPath")
        End Set
    End Property

    ''' <summary>
    ''' Controls SaveTagToFile only; LogStartError1 writes whatever this is set to.
    ''' </summary>
    Private _LogToFile As Boolean = True
    Public Property LogToFile() As Boolean
        Get
            Return _LogToFile
        End Get
        Set(ByVal value As Boolean)
            _LogToFile = value
            OnPropertyChanged("LogToFile")
        End Set
    End Property

    Private _LogFileName As String = "Tags.txt"
    Public Property LogFileName() As String
        Get
            Return _LogFileName
        End Get
        Set(ByVal value As String)
            _LogFileName = value
            OnPropertyChanged("LogFileName")
        End Set
    End Property

    ''' <summary>
    ''' The setter replaces the list without notification; the parser reads this property on its
    ''' worker thread.
    ''' </summary>
    Public Property FilterList() As List(Of Common.mBaseTag)
        Get
            Return _FilterList
        End Get
        Set(ByVal value As List(Of Common.mBaseTag))
            _FilterList = value
        End Set
    End Property

    Private _EliteReaderVisibility As Visibility = Visibility.Collapsed
    Public Property EliteReaderVisibility() As Visibility
        Get
            ' Collapsed whenever the reader is not Connected, whatever value was set.
            If ReaderConnectionState = Connector.ReaderConnectionStates.Connected Then
                Return _EliteReaderVisibility
            Else
                Return Visibility.Collapsed
            End If

        End Get
        Set(ByVal value As Visibility)
            _EliteReaderVisibility = value
            OnPropertyChanged("EliteReaderVisibility")
        End Set
    End Property

#End Region

#Region "Initialize"
    ''' <summary>
    ''' FormDispatcher is used for every Invoke back to the UI. The workers are only wired here, and
    ''' nothing connects until Connect is called.
    ''' </summary>
    Public Sub New(ByVal FormDispatcher As Dispatcher)
        MyDispatcher = FormDispatcher

        bgwConnect = New BackgroundWorker()
        AddHandler bgwConnect.DoWork, AddressOf bgwConnect_DoWork
        AddHandler bgwConnect.RunWorkerCompleted, AddressOf bgwConnect_Closed
        bgwConnect.WorkerSupportsCancellation = True

        bgwControl = New BackgroundWorker
        AddHandler bgwControl.DoWork, AddressOf bgwControl_DoWork

        bgwParse = New BackgroundWorker()
        AddHandler bgwParse.DoWork, AddressOf bgwParse_DoWork
        AddHandler bgwParse.RunWorkerCompleted, AddressOf bgwParse_Completed
        bgwParse.WorkerReportsProgress = False

        tmrIdle = New DispatcherTimer()
        ' 50 ms idle delay; the timer's ticks run on the dispatcher of the thread that created it.
        tmrIdle.Interval = New TimeSpan(0, 0, 0, 0, 50)
        AddHandler tmrIdle.Tick, AddressOf evtTmrIdle_Tick

    End Sub

#End Region

#Region "Connectoin Methods"

    ''' <summary>
    ''' Writes the backing fields directly, so no property-change notification is raised for the new
    ''' address, label or port.
    ''' </summary>
    Public Sub Connect(ByVal ServerIP As String, ByVal ServerPort As Integer, ByVal ServerLabel As String)
        _ServerIP = ServerIP
        _ServerLabel = ServerLabel
        _ServerPort = ServerPort
        Me.Connect()
    End Sub

    Public Sub Connect(ByVal ServerIP As String, ByVal ServerLabel As String)
        _ServerIP = ServerIP
        _ServerLabel = ServerLabel
        'ServerPort keeps the default value
        Me.Connect()
    End Sub

    Public Sub Connect()
        ConnectToServer()
    End Sub

    Public Sub Disconnect()
        Try
            ' Cancellation is only requested here; it does not stop a connect that is already
            ' running.
            bgwConnect.CancelAsync()
        Catch ex As Exception

        End Try
        Try
            ' If client was never created, Close throws, the exception is swallowed and the state
            ' is left unchanged.
            client.Close()
            ReaderConnectionState = Connector.ReaderConnectionStates.Disconnected
        Catch ex As Exception

        End Try

    End Sub

#End Region

#Region "Reader Methods"

    Public Sub ResetTagCount()
        TagCount = 0
    End Sub


    ''' <summary>
    ''' Synchronizes Time between device and pc (only for elite readers)
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub SyncTime()
        ' Refused while a control command runs, because SyncMessage, SendTime and ControlMessage
        ' are shared with bgwControl.
        If Not bgwControl.IsBusy Then
            ErrorLog = "Syncing time..."
            SendTime = Now
            Dim stime As DateTime = SendTime
            ' Rounds to the nearest second because the command carries no fractions; for example,
            ' 10:20:30.700 is sent as 10:20:31.
            If stime.Millisecond > 500 Then
                stime = stime.AddSeconds(1)
            End If
            ' The year minus 2000 is followed by the Make2-padded month, day and hour, then
            ' :minute:second. For example, year 12, month 3, day 5, hour 10 give 12030510:20:31.
            SyncMessage = "setdate." & stime.Year - 2000 & Make2(stime.Month) & Make2(stime.Day) & Make2(stime.Hour) & ":" & Make2(stime.Minute) & ":" & Make2(stime.Second) & vbCrLf
            Me.ControlMessage = Connector.ControlMessage.SyncTime
            Try
                If Not bgwControl.IsBusy Then
                    bgwControl.RunWorkerAsync()
                End If
            Catch ex As Exception

            End Try
        Else
            ErrorLog = "Connection busy!"
        End If

    End Sub

    ''' <summary>
    ''' Sends clear_history over the control port; success appears only as the "History cleared"
    ''' message from ParseTimeSyncResponse.
    ''' </summary>
    Public Sub ClearReader()
        If Not bgwControl.IsBusy Then
            ErrorLog = "Clearing reader..."
            SyncMessage = "clear_history" & vbCrLf
            Me.ControlMessage = Connector.ControlMessage.ClearReader
            Try
                If Not bgwControl.IsBusy Then
                    bgwControl.RunWorkerAsync()
                End If
            Catch ex As Exception

            End Try
        Else
            ErrorLog = "Connection busy!"
        End If
    End Sub

    ''' <summary>
    ''' Adding the CRLF makes the manual entry a complete line. The parser forwards it only if it is
    ''' 36 characters long, or 30 starting with "ab".
    ''' </summary>
    Public Sub AddManualTag(ByVal TAG As String)
        ' The manual line joins the same cache as network data, so if that cache ends in a partial
        ' network line, the manual text continues it.
        If bWriteToFirstCache Then
            SyncLock CacheLock
                strBuffer1 &= TAG & vbCrLf
            End SyncLock
        Else
            SyncLock CacheLock
                strBuffer2 &= TAG & vbCrLf
            End SyncLock
        End If
        ' Same handoff as doRead: when the parser is idle, the timer is stopped, the flag flipped
        ' and the parser started, so it drains the cache just written. Otherwise the idle timer
        ' picks the text up after the current run.
        If Not bgwParse.IsBusy Then
            If tmrIdle.IsEnabled Then
                tmrIdle.Stop()
            End If
            bWriteToFirstCache = Not bWriteToFirstCache
            Try
                If Not bgwParse.IsBusy Then
                    bgwParse.RunWorkerAsync()
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

#End Region

#Region "Code"

#Region "Connect to Server"

    ''' <summary>
    ''' Only one connect attempt runs at a time; a call while bgwConnect is busy is ignored.
    ''' </summary>
    Private Sub ConnectToServer()
        If Not bgwConnect.IsBusy Then
            Try
                If Not bgwConnect.IsBusy Then
                    bgwConnect.RunWorkerAsync()
                End If
            Catch ex As Exception
                ReaderConnectionState = Connector.ReaderConnectionStates.ConnectionError
                ErrorLog = "Error Connecting:" & vbCrLf & _
                    ex.Message()
            End Try
        End If
    End Sub

    Private Sub bgwConnect_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        '(1) Try to create a TcpClient and connect to a host.
        Try

            ' Set on the worker thread, so ConnectionStateChanged is raised there too.
            ReaderConnectionState = Connector.ReaderConnectionStates.Connecting

            ' This constructor connects synchronously and throws on failure, which jumps to the
            ' catch that sets ConnectionError.
            client = New TcpClient(ServerIP, ServerPort)

            ' Arms the first read; doRead re-arms itself after each chunk.
            client.GetStream.BeginRead(readBuffer, 0, BYTES_TO_READ, AddressOf doRead, Nothing)

            ReaderConnectionState = Connector.ReaderConnectionStates.Connected


        Catch ex As Exception

            ErrorLog = ex.Message()
            ReaderConnectionState = Connector.ReaderConnectionStates.ConnectionError
        End Try

        ' The control probe runs even when the data connection failed.
        If Not bgwControl.IsBusy Then
            '(2) Sync Time (elite reader)
            Try
                Dim sendBuffer(1024) As Byte
                Me.ControlMessage = Connector.ControlMessage.Connecting
                ' A successful connect to this port is what marks the reader as elite. The getdate
                ' reply then passes through SendDataToPelviria and ParseTimeSyncResponse, which
                ' checks the clock.
                ClientControl = New TcpClient(ServerIP, 9999)
                SendTime = Now
                SyncMessage = "getdate" & vbCrLf
                sendBuffer = System.Text.Encoding.ASCII.GetBytes(SyncMessage)
                ClientControl.GetStream.BeginWrite(sendBuffer, 0, sendBuffer.Length, New AsyncCallback(AddressOf SendDataToPelviria), ClientControl.GetStream)


                Try
                    MyDispatcher.Invoke(DispatcherPriority.Normal, _
                    Sub()
                        EliteReaderVisibility = Visibility.Visible
                        isEliteReader = True
                    End Sub)
                Catch ex As Exception

                End Try
            Catch ex As Exception
                ' Only a failure of the probe itself clears the elite flags; this check matters if
                ' SyncTime or ClearReader changed ControlMessage in the meantime.
                If Me.ControlMessage = Connector.ControlMessage.Connecting Then
                    Try
                        MyDispatcher.Invoke(DispatcherPriority.Normal, _
                        Sub()
                            isEliteReader = False
                            EliteReaderVisibility = Visibility.Collapsed
                        End Sub)
                    Catch ex2 As Exception

                    End Try
                End If


            End Try
        End If
    End Sub


    Private Sub bgwConnect_Closed(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)

    End Sub

    ''' <summary>
    ''' Queues each decoded chunk in BuffReceive and starts the parser without flipping the cache
    ''' flag. The read it re-arms completes in doRead, not here.
    ''' </summary>
    Private Sub doRead2(ByVal ar As IAsyncResult)
        Dim numberOfBytesRead As Integer
        Try
            numberOfBytesRead = client.GetStream.EndRead(ar)
        Catch ex As Exception
            ReaderConnectionState = Connector.ReaderConnectionStates.Disconnected
        End Try

        If numberOfBytesRead > 0 Then


            Dim strReceived As String = System.Text.Encoding.UTF8.GetString(readBuffer, 0, numberOfBytesRead)

            SyncLock BuffReceive
                BuffReceive.Add(strReceived)
            End SyncLock
            If Not bgwParse.IsBusy Then
                If tmrIdle.IsEnabled Then
                    tmrIdle.Stop()
                End If
                Try
                    If Not bgwParse.IsBusy Then
                        bgwParse.RunWorkerAsync()
                    End If
                Catch ex As Exception

                End Try
            End If
        End If

        'Continue Reading...
        Try
            client.GetStream.BeginRead(readBuffer, 0, BYTES_TO_READ, AddressOf doRead, Nothing)
        Catch ex As Exception
            ReaderConnectionState = Connector.ReaderConnectionStates.Disconnected
        End Try
    End Sub

    ''' <summary>
    ''' Callback for each data-stream read: decodes the chunk as UTF-8, appends it to the active
    ''' cache, starts the parser if it is idle, then re-arms the read.
    ''' </summary>
    Private Sub doRead(ByVal ar As IAsyncResult)
        Dim numberOfBytesRead As Integer
        Try
            numberOfBytesRead = client.GetStream.EndRead(ar)
        Catch ex As Exception
            ReaderConnectionState = Connector.ReaderConnectionStates.Disconnected
        End Try

        ' Zero bytes means the peer closed or EndRead threw: the connection is down and no new
        ' read is armed.
        If numberOfBytesRead = 0 Then
            ReaderConnectionState = Connector.ReaderConnectionStates.Disconnected
            Exit Sub
        End If
        If numberOfBytesRead > 0 Then

            Dim strReceived As String = System.Text.Encoding.UTF8.GetString(readBuffer, 0, numberOfBytesRead)
            ' The append happens before any flip, so this chunk lands in the cache the parser is
            ' about to drain.
            If bWriteToFirstCache Then
                SyncLock CacheLock
                    strBuffer1 &= strReceived
                End SyncLock

            Else
                SyncLock CacheLock
                    strBuffer2 &= strReceived
                End SyncLock
            End If
            If Not bgwParse.IsBusy Then
                If tmrIdle.IsEnabled Then
                    tmrIdle.Stop()
                End If
                ' Flipped before starting, because bgwParse_DoWork reads the flag first and takes
                ' the cache opposite to it, which is the one just written.
                bWriteToFirstCache = Not bWriteToFirstCache
                Try
                    If Not bgwParse.IsBusy Then
                        bgwParse.RunWorkerAsync()
                    End If
                Catch ex As Exception

                End Try
            End If
        End If

        'Continue Reading...
        Try
            ' Re-armed only after the chunk was decoded into a string, because the next read
            ' overwrites readBuffer.
            client.GetStream.BeginRead(readBuffer, 0, BYTES_TO_READ, AddressOf doRead, Nothing)
        Catch ex As Exception
            ReaderConnectionState = Connector.ReaderConnectionStates.Disconnected
        End Try
    End Sub

    ''' <summary>
    ''' Completes a control write, then reads the reply into myWriteBuffer and passes the stream on
    ''' as state. Errors are swallowed, so a failed write or read produces no reply handling.
    ''' </summary>
    Private Sub SendDataToPelviria(ByVal ar As IAsyncResult)
        Try
            Dim stream As NetworkStream = DirectCast(ar.AsyncState, NetworkStream)
            stream.EndWrite(ar)
            stream.BeginRead(myWriteBuffer, 0, BYTES_TO_READ, AddressOf ParseTimeSyncResponse, ClientControl.GetStream)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Respones: [ab0002Sep311606472011]
    ''' </summary>
    ''' <param name="ar"></param>
    ''' <remarks></remarks>
    Private Sub ParseTimeSyncResponse(ByVal ar As IAsyncResult)
        ' Handles one reply read of at most BYTES_TO_READ bytes. A reply containing
        ' history_cleared, in any case, is reported as such; any other reply is parsed as the
        ' device date.
        Dim stream As NetworkStream
        Dim numberOfBytesRead As Integer
        Try
            stream = DirectCast(ar.AsyncState, NetworkStream)
            numberOfBytesRead = stream.EndRead(ar)

        Catch ex As Exception
        End Try

        ' If EndRead failed, the count stays 0, so nothing is handled and the stream is not closed
        ' here.
        If numberOfBytesRead > 0 Then
            Try
                Dim strReceived As String = System.Text.Encoding.UTF8.GetString(myWriteBuffer, 0, numberOfBytesRead)
                If InStr(strReceived.ToLower(), "history_cleared", CompareMethod.Text) Then
                    MyDispatcher.Invoke(DispatcherPriority.Normal, _
                       Sub()
                           ErrorLog = "History cleared"
                       End Sub)
                Else
                    Dim deviceTime As DateTime = ConvertiPicoDateToDate(strReceived)
                    Dim pcTime As DateTime = Now
                    Dim tDiff As TimeSpan
                    ' Absolute difference between SendTime and the parsed device time.
                    If SendTime > deviceTime Then
                        tDiff = SendTime - deviceTime
                    Else
                        tDiff = deviceTime - SendTime
                    End If

                    Dim strErrorLog As String = "Time Diff ~" & tDiff.ToString & vbCrLf
                    Try
                        MyDispatcher.Invoke(DispatcherPriority.Normal, _
                           Sub()
                               ErrorLog = strErrorLog
                               ' More than two seconds apart counts as out of sync. For example,
                               ' sent at 10:20:30 with the device at 10:20:33 gives 3 s,
                               ' TimeOutOfSync True and TimeSyncOk(False).
                               If tDiff.Duration > New TimeSpan(0, 0, 2) Then
                                   TimeOutOfSync = True
                                   RaiseEvent TimeSyncOk(False)
                               Else
                                   TimeOutOfSync = False
                                   RaiseEvent TimeSyncOk(True)
                               End If

                           End Sub)
                    Catch ex As Exception
                        ErrorLog = ex.Message
                    End Try

                End If
                ' The control stream is closed after one reply, so every command needs a new
                ' connection.
                stream.Close()
            Catch ex As Exception


            End Try
        End If

    End Sub

    ''' <summary>
    ''' Response: ab0002Sep311606472011
    ''' </summary>
    ''' <param name="receivedString"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ConvertiPicoDateToDate(ByVal receivedString As String) As DateTime
        ' Fields are cut by position after the first space. The month is the next 3 letters and
        ' the day the next 2 characters. Hours, minutes and seconds are 2 characters each, with
        ' one separator skipped between them. The year is the text after the last space, with or
        ' without a time zone before it. A non-numeric field is skipped and stays at its minimum.
        receivedString = Trim(Mid(receivedString, InStr(receivedString, " ", CompareMethod.Text)))
        ' Starts from 1 January of year 1 and adds offsets. Trace for "x Mar 05 10:20:30 12": Mar
        ' adds 2 months, 05 adds 4 days, then 10 h, 20 min and 30 s, and 12 adds 11 years, giving
        ' 5 March of year 12 at 10:20:30.
        Dim myDate As New DateTime
        ' An unrecognised month adds nothing, so the result stays in January.
        myDate = myDate.AddMonths(StringToMonth(Trim(Mid(receivedString, 1, 3)), True))
        receivedString = Trim(Mid(receivedString, 4))
        Dim DatePart As String = Trim(Mid(receivedString, 1, 2)) 'Date
        If IsNumeric(DatePart) Then
            Dim DateTemp As Integer = CInt(DatePart) - 1
            myDate = myDate.AddDays(DateTemp)
        End If

        receivedString = Trim(Mid(receivedString, 3))
        DatePart = Trim(Mid(receivedString, 1, 2)) 'Hours
        If IsNumeric(DatePart) Then
            Dim DateTemp As Integer = CInt(DatePart)
            myDate = myDate.AddHours(DateTemp)
        End If

        receivedString = Trim(Mid(receivedString, 4))
        DatePart = Trim(Mid(receivedString, 1, 2)) 'Minutes
        If IsNumeric(DatePart) Then
            Dim DateTemp As Integer = CInt(DatePart)
            myDate = myDate.AddMinutes(DateTemp)
        End If

        receivedString = Trim(Mid(receivedString, 4))
        DatePart = Trim(Mid(receivedString, 1, 2)) 'seconds
        If IsNumeric(DatePart) Then
            Dim DateTemp As Integer = CInt(DatePart)
            myDate = myDate.AddSeconds(DateTemp)
        End If

        receivedString = Trim(Mid(receivedString, InStrRev(receivedString, " ", -1, CompareMethod.Text) + 1))
        DatePart = Trim(receivedString)
        If IsNumeric(DatePart) Then
            Dim DateTemp As Integer = CInt(DatePart) - 1
            myDate = myDate.AddYears(DateTemp)
        End If
        Return myDate
    End Function

    ''' <summary>
    ''' Unrecognised text keeps the default 1, which is January. With isUsedToAdd the result is
    ''' 0..11, the number of months to add to 1 January.
    ''' </summary>
    Private Function StringToMonth(ByVal Month As String, Optional ByVal isUsedToAdd As Boolean = True) As Integer
        Dim iMonth As Integer = 1
        Select Case Month.ToUpper
            Case "JAN"
                iMonth = 1
            Case "FEB"
                iMonth = 2
            Case "MAR"
                iMonth = 3
            Case "APR"
                iMonth = 4
            Case "MAY"
                iMonth = 5
            Case "JUN"
                iMonth = 6
            Case "JUL"
                iMonth = 7
            Case "AUG"
                iMonth = 8
            Case "SEP"
                iMonth = 9
            Case "OCT"
                iMonth = 10
            Case "NOV"
                iMonth = 11
            Case "DEC"
                iMonth = 12
        End Select
        If isUsedToAdd Then
            iMonth -= 1 'Minus 1 to add correct months in DateTime (Months start with 0 lol)
        End If
        Return iMonth
    End Function

    ''' <summary>
    ''' Pads to two characters with a single leading zero: 7 gives 07 and empty input gives 0, while
    ''' longer input is unchanged.
    ''' </summary>
    Private Function Make2(ByVal strIn As String) As String
        Dim strOut As String = strIn
        If Len(strOut) < 2 Then
            strOut = "0" & strOut
        End If
        Return strOut
    End Function

    ''' <summary>
    ''' Left-pads with zeros to at least three characters: 7 gives 007, and longer input is
    ''' unchanged.
    ''' </summary>
    Private Function Make3(ByVal sIn As String) As String
        Dim sOUT As String = sIn
        While Len(sOUT) < 3
            sOUT = "0" & sOUT
        End While
        Return sOUT
    End Function


    ''' <summary>
    ''' Sets ErrorLog on the UI thread; if Invoke fails, the error goes to Log.txt instead.
    ''' </summary>
    Private Sub LogDataViaDispatcher(LogData As String)
        Try
            MyDispatcher.Invoke(DispatcherPriority.Normal, _
               Sub()
                   ErrorLog = LogData
               End Sub)
        Catch ex As Exception
            LogIt("LogDataViaDispatcher:DispatcherError" & vbCrLf & ex.Message)
        End Try
    End Sub

    Private Sub SendDataViaDispatcher(SendList As List(Of String))
        ' Raw mode makes one Invoke per line: TagCount rises by one and each line is saved
        ' separately.
        If UseRawData Then
            For Each mString In SendList
                Try
                    MyDispatcher.Invoke(DispatcherPriority.Normal, _
                       Sub()
                           TagCount += 1
                           RaiseEvent ReceiveRAWData(mString)
                           SaveTagToFile(mString)
                       End Sub)
                Catch ex As Exception
                    LogIt("SendDataViaDispatcher:DispatcherError" & vbCrLf & ex.Message)
                End Try
            Next
        Else
            Dim Sendlist2 As New List(Of Common.mBaseTag)
            Dim SendStr As String = ""
            For Each mString In SendList
                ' Each line starting with ab is also copied to StartTimes.txt before it is parsed.
                If Mid(mString, 1, 2) = "ab" Then
                    LogStartError1(mString)
                End If
                Dim tmpTag As New Common.mBaseTag(mString)
                ' Keeps tags whose time lies strictly between five years ago and two years ahead;
                ' for example, a tag seven years old is dropped without any log entry.
                If tmpTag.TagTime > Now.AddYears(-5) And tmpTag.TagTime < Now.AddYears(2) Then
                    Dim strTag As String = mString
                    If Checkpoint <> "" Then
                        tmpTag.Checkpoint = Checkpoint
                        strTag &= ";" & tmpTag.Checkpoint
                    End If

                    ' With the filter off, every tag in the date range is forwarded, including
                    ' repeats.
                    If Not UseFilter Then
                        'Deaktivierungs fall
                        If SendStr = "" Then
                            SendStr = strTag
                        Else
                            SendStr = SendStr & vbCrLf & strTag
                        End If

                        Sendlist2.Add(tmpTag)
                    Else
                        ' A tag is dropped when any FilterList entry has the same TagID. Only
                        ' finish tags are added to the list here, so only IDs already seen on a
                        ' finish tag are suppressed.
                        Dim tempList1 As IEnumerable(Of Common.mBaseTag) = FilterList.Where(Function(csQ) csQ.TagID = tmpTag.TagID)
                        If tempList1.Count = 0 Then
                            If SendStr = "" Then
                                SendStr = strTag
                            Else
                                SendStr = SendStr & vbCrLf & strTag
                            End If

                            Sendlist2.Add(tmpTag)
                            If tmpTag.TagType = Common.enumTagType.FinishTag Then
                                FilterList.Add(tmpTag.Clone)
                            End If

                            ' One removal per accepted tag keeps the list at FilterMaxCount if it
                            ' started at or below it; with 10, the 11th finish tag evicts the
                            ' oldest.
                            If FilterList.Count > FilterMaxCount Then
                                FilterList.RemoveAt(0)
                            End If
                        Else
                            'Goes in here when tag is a duplicate
                        End If
                    End If
                End If
            Next
            ' All accepted tags of the batch go out in one Invoke: TagCount rises by the batch
            ' size, the CRLF-joined lines are saved, then ReceiveTagData is raised.
            If Sendlist2.Count > 0 Then
                Try
                    MyDispatcher.Invoke(DispatcherPriority.Normal, _
                       Sub()
                           TagCount += Sendlist2.Count
                           SaveTagToFile(SendStr)
                           RaiseEvent ReceiveTagData(Sendlist2)
                       End Sub)
                Catch ex As Exception
                    LogIt("SendDataViaDispatcher:DispatcherError" & vbCrLf & ex.Message)
                End Try
            End If


            SendStr = ""
        End If
    End Sub

    ''' <summary>
    ''' Appends the text plus CRLF to LogFileName inside LogPath. Nothing is written if LogToFile is
    ''' off or the folder does not exist, and the folder is never created here.
    ''' </summary>
    Public Sub SaveTagToFile(ByVal Tag As String)
        If LogToFile Then
            If IO.Directory.Exists(LogPath) Then
                Try
                    Using sw As New IO.StreamWriter(LogPath & "\" & LogFileName, True)
                        sw.Write(Tag & vbCrLf)
                        sw.Flush()
                        sw.Close()
                    End Using
                Catch ex As Exception
                    LogIt("SaveTagToFile:SaveError:" & vbCrLf & ex.Message)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Appends to StartTimes.txt in LogPath whenever that folder exists, whatever LogToFile is set
    ''' to.
    ''' </summary>
    Public Sub LogStartError1(ByVal Tag As String)
        '  Logging False Tagcodes to analyze Errors
        If IO.Directory.Exists(LogPath) Then
            Try
                Using sw As New IO.StreamWriter(LogPath & "\StartTimes.txt", True)
                    sw.Write(Tag & vbCrLf)
                    sw.Flush()
                    sw.Close()
                End Using
            Catch ex As Exception
                LogIt("LogStartError:SaveError:" & vbCrLf & ex.Message)
            End Try
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Opens a fresh control connection, records SendTime and writes SyncMessage; the reply is
    ''' handled later by SendDataToPelviria and ParseTimeSyncResponse. Failures are shown only when
    ''' ControlMessage is Connecting, a value SyncTime and ClearReader never set.
    ''' </summary>
    Private Sub bgwControl_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

        Try
            ' This local buffer holds the outgoing command. The field of the same name receives
            ' the reply in SendDataToPelviria.
            Dim myWriteBuffer(1024) As Byte
            ClientControl = New TcpClient(ServerIP, 9999)
            SendTime = Now
            myWriteBuffer = System.Text.Encoding.ASCII.GetBytes(SyncMessage)
            ClientControl.GetStream.BeginWrite(myWriteBuffer, 0, myWriteBuffer.Length, New AsyncCallback(AddressOf SendDataToPelviria), ClientControl.GetStream)
            EliteReaderVisibility = Visibility.Visible
        Catch ex As Exception
            If ControlMessage = Connector.ControlMessage.Connecting Then
                Try
                    MyDispatcher.Invoke(DispatcherPriority.Normal, _
                 Sub()
                     ErrorLog = ex.Message
                 End Sub)
                Catch ex2 As Exception

                End Try
            End If
        End Try

    End Sub

    ''' <summary>
    ''' This is not used anymore!!!
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub bgwParse_DoWork2(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

        ' Same split and remainder logic as bgwParse_DoWork, but the input is every chunk queued
        ' in BuffReceive, joined under that list's lock.
        Dim isWriteToFirstCache As Boolean = True
        Dim _RestBuffer = strRestbuffer
        strRestbuffer = ""


        SyncLock BuffReceive
            For Each strRec In BuffReceive
                _RestBuffer &= strRec
            Next
            BuffReceive.Clear()
        End SyncLock


        If _RestBuffer <> "" Then
            _RestBuffer = Replace(_RestBuffer, vbCrLf, "#")
            Dim ar() As String = _RestBuffer.Split("#")
            Dim strRest As String = ""

            Dim sendList As New List(Of String)
            Dim intSendCount As Integer = 0

            For Each m In ar
                strRest = m
                If m <> "" Then
                    'It's more deleving cause delevingcode is added twice!!! Zeitform: label;time;vg/aG? [qrcode]; [biocode]
                    If Len(m) = 36 Then
                        sendList.Add(m)
                    ElseIf Len(m) = 30 Then
                        ' As in bgwParse_DoWork, a 30-character line is forwarded only if it
                        ' starts with "ab". Unlike there, any other goes to StartTimes.txt marked
                        ' with "****".
                        If Mid(m, 1, 2) = "ab" Then
                            sendList.Add(m)
                        Else
                            LogStartError1("**** " & m)
                        End If
                    End If
                End If
                intSendCount += 1
                If intSendCount = 1000 Then 'Send Data every 1000 tags to avoid memory allocation
                    SendDataViaDispatcher(sendList)
                    sendList.Clear()
                    intSendCount = 0
                End If
            Next

            If sendList.Count > 0 Then
                SendDataViaDispatcher(sendList) 'Resending not sent data after foreach loop
            End If

            'Falls das letzte element, des gelesenen text stückes, keine ganze Zeile entspricht...
            If Not (Len(strRest) = 36 Or Len(strRest) = 30) Then
                If Len(strRest) = 30 And Not Mid(strRest, 1, 2) = "ab" Then
                    LogIt("Wow you are unlucky!" & vbCrLf & "--> " & strRest)
                    strRestbuffer = Trim(strRest)
                ElseIf Len(strRest) <> 36 Then
                    strRestbuffer = Trim(strRest)
                End If

            End If
            strRest = ""
            _RestBuffer = ""
            ar = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Drains the cache that is no longer being written and puts the leftover partial line from the
    ''' previous run in front of it. It then splits on CRLF and keeps only lines of exactly 36
    ''' characters or of 30 starting with "ab". Anything else is dropped, except the last piece,
    ''' which is held back as the remainder: a 36-character line cut after 30 characters is held.
    ''' </summary>
    Private Sub bgwParse_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

        Dim isWriteToFirstCache As Boolean = True
        ' The flag is read once: the cache it does not point to is the one just finished, so False
        ' means strBuffer1 is drained.
        isWriteToFirstCache = bWriteToFirstCache
        Dim _RestBuffer As String
        If isWriteToFirstCache Then
            SyncLock CacheLock
                _RestBuffer = strRestbuffer & strBuffer2
                strBuffer2 = ""
            End SyncLock
        Else
            SyncLock CacheLock
                _RestBuffer = strRestbuffer & strBuffer1
                strBuffer1 = ""
            End SyncLock
        End If
        ' Cleared here and set again below only when the last piece is held back.
        strRestbuffer = ""


        If _RestBuffer <> "" Then
            ' Any "#" already in the text also becomes a line break.
            _RestBuffer = Replace(_RestBuffer, vbCrLf, "#")
            Dim ar() As String = _RestBuffer.Split("#")
            Dim strRest As String = ""

            Dim sendList As New List(Of String)
            Dim intSendCount As Integer = 0

            ' Example: a 36-character line, CRLF, then "part" splits into the line, which is sent,
            ' and "part", which becomes the remainder. Text ending in CRLF leaves an empty last
            ' piece, so no remainder is kept.
            For Each m In ar
                strRest = m
                If m <> "" Then
                    'It's more deleving cause delevingcode is added twice!!! Zeitform: label;time;vg/aG? [qrcode]; [biocode]
                    If Len(m) = 36 Or (Len(m) = 30 And Mid(m, 1, 2) = "ab") Then
                        sendList.Add(m)
                    End If
                End If
                ' Counts every piece, including empty or rejected ones, so each 1000 pieces flush
                ' whatever was accepted up to that point.
                intSendCount += 1
                If intSendCount = 1000 Then 'Send Data every 1000 tags to avoid memory allocation
                    SendDataViaDispatcher(sendList)
                    sendList.Clear()
                    intSendCount = 0
                End If
            Next

            If sendList.Count > 0 Then
                SendDataViaDispatcher(sendList) 'Resending not sent data after foreach loop
            End If

            'Falls das letzte element, des gelesenen text stückes, keine ganze Zeile entspricht...
            If Not (Len(strRest) = 36 Or (Len(strRest) = 30 And Mid(strRest, 1, 2) = "ab")) Then
                ' A 30-character piece that does not start with ab is also written to Log.txt
                ' before it is held.
                If Len(strRest) = 30 And Not Mid(strRest, 1, 2) = "ab" Then
                    LogIt("Wow you are unlucky!" & vbCrLf & "--> " & strRest)
                    strRestbuffer = Trim(strRest)
                ElseIf Len(strRest) <> 36 Then
                    ' Trim removes surrounding spaces, so the held text can be shorter than the
                    ' piece it came from.
                    strRestbuffer = Trim(strRest)
                End If

            End If
            strRest = ""
            _RestBuffer = ""
            ar = Nothing
        End If

    End Sub

    ''' <summary>
    ''' One-shot: the timer stops itself, and if either cache holds text and the parser is idle, it
    ''' flips the flag and starts the parser. The parser's completion restarts the timer; if both
    ''' caches are empty, it stays stopped until the next run ends.
    ''' </summary>
    Private Sub evtTmrIdle_Tick(sender As Object, e As EventArgs)
        tmrIdle.Stop()
        If Not bgwParse.IsBusy And (strBuffer1 <> "" Or strBuffer2 <> "") Then
            bWriteToFirstCache = Not bWriteToFirstCache
            Try
                If Not bgwParse.IsBusy Then
                    bgwParse.RunWorkerAsync()
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Runs after every parse and restarts the idle timer, so text that arrived during the run gets
    ''' drained.
    ''' </summary>
    Private Sub bgwParse_Completed(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        If Not tmrIdle.IsEnabled Then
            tmrIdle.Start()
        End If
    End Sub

#Region "LogFile"


    ''' <summary>
    ''' Appends a line to Buffer.txt in the same CommonApplicationData\DalleNix folder that LogIt
    ''' uses, creating the folder if it is missing; IO errors are swallowed.
    ''' </summary>
    Private Sub LogBuffer(strLog As String)
        Try
            If IO.Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\DalleNix") = False Then
                IO.Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\DalleNix")
            End If
        Catch ex As Exception

        End Try
        Try
            Using sw As System.IO.StreamWriter = New System.IO.StreamWriter(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\DalleNix\Buffer.txt", True)
                sw.WriteLine(strLog)
                sw.Flush()
                sw.Close()
            End Using

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Appends to Log.txt under CommonApplicationData\DalleNix, creating the folder if
    ''' needed. All IO errors are swallowed, so logging never throws to the caller.
    ''' </summary>
    Private Sub LogIt(ByVal strLog As String)
        Try
            If IO.Directory.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\DalleNix") = False Then
                IO.Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\DalleNix")
            End If
        Catch ex As Exception

        End Try

        Try
            Using sw As System.IO.StreamWriter = New System.IO.StreamWriter(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\DalleNix\Log.txt", True)
                sw.WriteLine(strLog)
                sw.Flush()
                sw.Close()
            End Using

        Catch ex As Exception

        End Try
    End Sub

#End Region

#End Region

End Class
End Namespace

' Manages one tag reader over TCP. Connect starts a background worker that opens a TcpClient to
' IPAddress:Port and arms an asynchronous read. doRead decodes each chunk as UTF-8, queues it in
' buffTag and starts the parse worker. ParseProc drains that queue in batches, splits the text at
' CRLF, keeps 30-character reads starting "ab" and 36-character reads starting "aa", appends them
' to a per-reader file and passes them to the parent's tag handler, carrying a trailing partial
' line into the next batch. A 50 ms idle timer re-runs parsing for chunks that arrive after a
' parse ends, and ping results feed counters and a connection icon. Worker and I/O threads change
' Log, ConnectionState and TagCount through Dispatcher.Invoke, so bound properties update on the
' UI thread.
Imports System
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Net.Sockets
Imports System.Windows
Imports System.Windows.Threading
Imports DalleNix
Imports DalleNix.Common

Partial Public Class mNewiPicoBase
    Inherits mBase

    ''' <summary>
    ''' Parent view model; ParseProc hands each accepted tag to its TagHandler, and Clone passes it
    ''' on to the copy.
    ''' </summary>
    Public MyParent As vmMainWindow

#Region "Events"

    Public Event evtReceiveTag(ByVal Tag As List(Of mBaseTag))
    Public Event IPChanged()
    ''' <summary>
    ''' Raised by DeleteMe with this instance as the argument; the handler does the removal.
    ''' </summary>
    Public Event RemoveMe(ByVal cs As mNewiPicoBase)
    ''' <summary>
    ''' Raised by DoEditMe, likewise passing this instance.
    ''' </summary>
    Public Event EditMe(ByVal cs As mNewiPicoBase)

#End Region

#Region "Icons"

    ''' <summary>
    ''' Connection-quality icons, exposed through IconConnection. Connect, Disconnect and
    ''' Ping_Completed choose among them; they are separate from the orb icons, which follow
    ''' ConnectionState.
    ''' </summary>
    Public Const iconConnOk As String = "/obroLor;component/Images/PhoneBarOk.png"
    Public Const iconConnOkIsh As String = "/obroLor;component/Images/PhoneBarOkIsh.png"
    Public Const iconConnWarning As String = "/obroLor;component/Images/PhoneBarWarning.png"
    Public Const iconConnError As String = "/obroLor;component/Images/PhoneBarError.png"
    Public Const iconConnOff As String = "/obroLor;component/Images/PhoneBarOff.png"

    ''' <summary>
    ''' Orb icons that SetIcon picks from ConnectionState. Gray also seeds Icon_, which works
    ''' because this field is declared, and so initialized, before Icon_.
    ''' </summary>
    Private _iconGrey As String = "/obroLor;component/Images/Orbgray.png"
    Public Property iconGrey As String
        Get
            Return _iconGrey
        End Get
        Set(ByVal value As String)
            _iconGrey = value
        End Set
    End Property

    Private _iconRed As String = "/obroLor;component/Images/OrbRed.png"
    Public Property iconRed As String
        Get
            Return _iconRed
        End Get
        Set(ByVal value As String)
            _iconRed = value
        End Set
    End Property

    Private _iconGreen As String = "/obroLor;component/Images/OrbGreen.png"
    Public Property iconGreen As String
        Get
            Return _iconGreen
        End Get
        Set(ByVal value As String)
            _iconGreen = value
        End Set
    End Property

    Private _iconYellow As String = "/obroLor;component/Images/OrbYellow.png"
    Public Property iconYellow As String
        Get
            Return _iconYellow
        End Get
        Set(ByVal value As String)
            _iconYellow = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Created on the first PingReader call and reused, so its PingCompleted handler is attached
    ''' once.
    ''' </summary>
    Private MyPing As Ping
    ''' <summary>
    ''' Set by bgwConnect_DoWork and used from other threads by doRead and Disconnect.
    ''' </summary>
    Private client As TcpClient
    Private Const BYTES_TO_READ As Integer = 1024
    ''' <summary>
    ''' VB array bounds are inclusive, so this holds 1025 bytes while each read asks for at most
    ''' BYTES_TO_READ. The one buffer is reused for every read.
    ''' </summary>
    Private readBuffer() As Byte = New Byte(BYTES_TO_READ) {}
    ''' <summary>
    ''' Runs bgwConnect_DoWork, so the blocking TcpClient connect stays off the caller's thread.
    ''' </summary>
    Private bgwConnect As BackgroundWorker
    ''' <summary>
    ''' Runs ParseProc. doRead and the idle timer start it only when it is not busy, so one parse
    ''' runs at a time.
    ''' </summary>
    Private bgwParse As BackgroundWorker
    ''' <summary>
    ''' A 50 ms DispatcherTimer started when a parse finishes; its tick parses again if chunks are
    ''' still queued.
    ''' </summary>
    Private tmrIdle As DispatcherTimer
    ''' <summary>
    ''' Set to True while bgwConnect_DoWork runs and back to False when that worker completes.
    ''' </summary>
    Private FLAG_ISCONNECTING As Object = False
    Private TagBuffer As String
    ''' <summary>
    ''' Trailing text of the last batch that did not form a whole read; ParseProc puts it in front
    ''' of the next batch.
    ''' </summary>
    Private RestBuffer As String
    ''' <summary>
    ''' Raw decoded chunks from doRead that wait for ParseProc. This is the hand-off between the I/O
    ''' callback thread and the parse worker.
    ''' </summary>
    Private buffTag As BlockingCollection(Of String) = New BlockingCollection(Of String)

    ''' <summary>
    ''' Tag file writer. SaveTagToFile opens it on demand, ParseProc flushes it after each batch and
    ''' closes it when the queue is empty.
    ''' </summary>
    Public sw As StreamWriter

    Private Name_ As String = "New pelviRia"
    Private IPAddress_ As String = "127.0.0.1"
    Private Port_ As Int32 = 10000
    Private CheckPoint_ As String
    Private Icon_ As String = iconGrey
    ''' <summary>
    ''' A new GUID for each instance. Clone copies it and Merge leaves it alone, so it identifies
    ''' the reader across edits.
    ''' </summary>
    Private pelviRiaGUID_ As String = Guid.NewGuid.ToString
    Private TagCount_ As Int32 = 0

    Private LogPath_ As String
    Private LogFileName_ As String = "Tags.txt"
    Private Log_ As String

    Private ConnectionState_ As ReaderConnectionStates = ReaderConnectionStates.Disconnected
    Private ReaderType_ As ReaderTypes = ReaderTypes.Unknown

    ''' <summary>
    ''' Ping counters, all reset by Connect. The PingFailedInRow setter raises PingMaxFailedInARow
    ''' whenever a streak exceeds it.
    ''' </summary>
    Private PingOk_ As Int32
    Private PingOkInARow_ As Int32
    Private PingNOK_ As Int32
    Private PingFailedInRow_ As Int32
    Private PingMaxFailedInARow_ As Int32
    Private IconConnection_ As String = iconConnOff
    Private ReaderMode_ As ReaderModes = ReaderModes.All

#Region "Properties"

    Public Property Name As String
        Get
            Return Name_
        End Get
        Set(value As String)
            ' Also sets LogFileName_ to the name plus ".txt". DisplayName and ToolTip depend on
            ' Name, so their change is raised too.
            Name_ = value
            LogFileName = Name & ".txt"
            OnPropertyChanged("Name")
            OnPropertyChanged("DisplayName")
            OnPropertyChanged("ToolTip")
        End Set
    End Property

    Public Property IPAddress As String
        Get
            Return IPAddress_
        End Get
        Set(ByVal value As String)
            IPAddress_ = value
            OnPropertyChanged("IPAddress")
            OnPropertyChanged("ToolTip")

            ' VB string comparison treats Nothing as empty, so an empty address, a Nothing address
            ' and the default loopback address do not raise IPChanged.
            If IPAddress_ <> "" And IPAddress_ <> "127.0.0.1" Then RaiseEvent IPChanged()

        End Set
    End Property


    Public Property Port As Int32
        Get
            Return Port_
        End Get
        Set(value As Int32)
            Port_ = value
            OnPropertyChanged("Port")
            OnPropertyChanged("ToolTip")
        End Set
    End Property

    Public Property CheckPoint As String
        Get
            Return CheckPoint_
        End Get
        Set(value As String)
            CheckPoint_ = value
            OnPropertyChanged("CheckPoint")
            OnPropertyChanged("ToolTip")
            OnPropertyChanged("DisplayName")
        End Set
    End Property

    Public Property ConnectionState As ReaderConnectionStates
        Get
            Return ConnectionState_
        End Get
        Set(value As ReaderConnectionStates)
            ConnectionState_ = value
            OnPropertyChanged("ConnectionState")
            OnPropertyChanged("IsConnected")
            OnPropertyChanged("ToolTip")
            ' Keeps the orb icon in step with every state change, including those made through
            ' SetState on the UI thread.
            SetIcon()
        End Set
    End Property

    Public Property ReaderMode As ReaderModes
        Get
            Return ReaderMode_
        End Get
        Set(value As ReaderModes)
            ReaderMode_ = value
            OnPropertyChanged("ReaderMode")

            ' The mode also picks the port: All uses 10000, while FS, LS and FS_LS use 10200. The
            ' Port setter raises its own change notifications.
            Select Case ReaderMode_
                Case ReaderModes.All
                    Port = 10000
                Case ReaderModes.FS
                    Port = 10200
                Case ReaderModes.LS
                    Port = 10200
                Case ReaderModes.FS_LS
                    Port = 10200
            End Select
            OnPropertyChanged("ToolTip")

        End Set
    End Property


    Public ReadOnly Property DisplayName As String
        Get
            Return GetDisplayName()
        End Get
    End Property

    Public Property ReaderType As ReaderTypes
        Get
            Return ReaderType_
        End Get
        Set(value As ReaderTypes)
            ReaderType_ = value
            OnPropertyChanged("ReaderType")
            OnPropertyChanged("ToolTip")
        End Set
    End Property

    Public Property Icon As String
        Get
            Return Icon_
        End Get
        Set(value As String)
            Icon_ = value
            OnPropertyChanged("Icon")
        End Set
    End Property

    Public Property pelviRiaGUID As String
        Get
            Return pelviRiaGUID_
        End Get
        Set(value As String)
            pelviRiaGUID_ = value
            OnPropertyChanged("pelviRiaGUID")
        End Set
    End Property

    Public Property TagCount As Int32
        Get
            Return TagCount_
        End Get
        Set(value As Int32)
            TagCount_ = value
            OnPropertyChanged("TagCount")
            OnPropertyChanged("ToolTip")
        End Set
    End Property

    Public Property LogPath As String
        Get
            Return LogPath_
        End Get
        Set(value As String)
            LogPath_ = value
            OnPropertyChanged("LogPath")
        End Set
    End Property

    ''' <summary>
    ''' Inside a VB Get, assigning to the property name sets its return value. This returns Name
    ''' whenever Name is non-empty, and LogFileName_ only otherwise. SaveTagToFile then adds ".txt",
    ''' giving for example "New pelviRia.txt".
    ''' </summary>
    Public Property LogFileName As String
        Get
            If Name <> "" Then
                LogFileName = Name
            Else
                LogFileName = LogFileName_
            End If
        End Get
        Set(value As String)
            LogFileName_ = value
            OnPropertyChanged("LogFileName")
        End Set
    End Property

    Public Property Log As String
        Get
            Return Log_
        End Get
        Set(value As String)
            Log_ = value
            OnPropertyChanged("Log")
            ' ShowLog is derived from Log, so its change is raised as well.
            OnPropertyChanged("ShowLog")
        End Set
    End Property

    Public ReadOnly Property ShowLog As Boolean
        Get

            ' VB treats Nothing as equal to an empty string, so a Log that was never set also
            ' gives False.
            If Log = "" Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property


    Public ReadOnly Property IsConnected As Boolean
        Get
            Select Case ConnectionState
                Case ReaderConnectionStates.Connected
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Public Property PingOk As Int32
        Get
            Return PingOk_
        End Get
        Set(value As Int32)
            PingOk_ = value
            OnPropertyChanged("PingOk")
            OnPropertyChanged("TTConnection")
        End Set
    End Property

    Public Property PingOkInARow As Int32
        Get
            Return PingOkInARow_
        End Get
        Set(value As Int32)
            PingOkInARow_ = value
            OnPropertyChanged("PingOkInARow")
        End Set
    End Property

    Public Property PingNOK As Int32
        Get
            Return PingNOK_
        End Get
        Set(value As Int32)
            PingNOK_ = value
            OnPropertyChanged("PingNOK")
            OnPropertyChanged("TTConnection")
        End Set
    End Property

    Public Property PingFailedInRow As Int32
        Get
            Return PingFailedInRow_
        End Get
        Set(value As Int32)
            PingFailedInRow_ = value
            OnPropertyChanged("PingFailedInRow")
            ' Keeps the maximum streak current without a separate update step: a streak of 5
            ' against a stored maximum of 3 raises the maximum to 5.
            If PingFailedInRow_ > PingMaxFailedInARow Then PingMaxFailedInARow = PingFailedInRow_
        End Set
    End Property

    Public Property PingMaxFailedInARow As Int32
        Get
            Return PingMaxFailedInARow_
        End Get
        Set(value As Int32)
            PingMaxFailedInARow_ = value
            OnPropertyChanged("PingMaxFailedInARow")
        End Set
    End Property

    Public Property IconConnection As String
        Get
            Return IconConnection_
        End Get
        Set(value As String)
            IconConnection_ = value
            OnPropertyChanged("IconConnection")
        End Set
    End Property

    Public ReadOnly Property TTConnection As String
        Get
            Return GetTTConnection()
        End Get
    End Property


    Public ReadOnly Property ToolTip As String
        Get
            Return GenerateTT()
        End Get
    End Property


#End Region

    ''' <summary>
    ''' Resets all ping statistics and shows the OK connection icon before the attempt, then starts
    ''' the connect worker unless one is already running.
    ''' </summary>
    Public Overridable Sub Connect()
        PingOk = 0
        PingOkInARow = 0
        PingNOK = 0
        PingFailedInRow = 0
        PingMaxFailedInARow = 0

        IconConnection = iconConnOk

        If Not bgwConnect.IsBusy Then
            Try
                ' Checked again inside the Try because RunWorkerAsync throws when the worker is
                ' busy. Any exception here marks the reader ConnectionError and is logged.
                If Not bgwConnect.IsBusy Then
                    bgwConnect.RunWorkerAsync()
                End If
            Catch ex As Exception
                ConnectionState = ReaderConnectionStates.ConnectionError
                LogIt("Error Connecting:" & vbCrLf & ex.Message)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' If closing throws, for example because no client was ever created, the state stays as it
    ''' was; the connection icon is set to off in every case.
    ''' </summary>
    Public Overridable Sub Disconnect()
        PingOk = 0
        PingFailedInRow = 0

        Try
            client.Close()
            SetState(ReaderConnectionStates.Disconnected)
        Catch ex As Exception

        End Try
        IconConnection = iconConnOff
    End Sub

    Public Sub DeleteMe()
        RaiseEvent RemoveMe(Me)
    End Sub

    Public Sub DoEditMe()
        RaiseEvent EditMe(Me)
    End Sub

    ''' <summary>
    ''' Runs on bgwParse. Each outer pass takes up to 100 queued chunks, waiting at most 2 ms per
    ''' take, and joins them behind RestBuffer. It handles the result line by line before checking
    ''' the queue again.
    ''' </summary>
    Public Overridable Sub ParseProc()
        Dim TN As Int32


        Dim [TO] As Int32
        Dim t As String
        Dim tLine As String

        Do While buffTag.Count > 0

            t = RestBuffer

            ' TN caps a batch at 100 attempted takes; [TO] counts the takes that timed out.
            Do While buffTag.Count > 0 And TN < 100
                Dim strOut As String = ""
                If buffTag.TryTake(strOut, 2) Then
                    t = t & strOut
                Else
                    [TO] = [TO] + 1
                End If
                TN = TN + 1
            Loop
            TN = 0
            [TO] = 0
            RestBuffer = ""

            If Not t = "" Then

                'Tags in
                t = Replace(t, vbCrLf, "#")

                ' After the replacement, splitting on "#" breaks the text at each CRLF. Text
                ' ending in CRLF leaves an empty last element, so nothing is carried over.
                Dim tarr = t.Split("#")
                tLine = ""

                Dim lst As New List(Of mBaseTag)

                Dim c As Int32 = 0
                For Each sLn As String In tarr
                    ' After the loop, tLine holds the piece after the last CRLF, which may be a
                    ' partial read.
                    tLine = sLn 'store last line

                    If Not sLn = "" Then
                        ' ParseString passes only lengths 30 and 36. Pieces of other lengths are
                        ' dropped here and survive only as the carried tail.
                        Dim strStamp = ParseString(sLn)
                        If Not strStamp = "" Then
                            ' Accepted reads are 30 characters starting "ab" or 36 characters
                            ' starting "aa". A piece of the right length with any other start goes
                            ' to BadTagReads.txt instead.
                            If (Mid(strStamp, 1, 2) = "ab" And Len(strStamp) = 30) Or (Mid(strStamp, 1, 2) = "aa" And Len(strStamp) = 36) Then
                                ' The checkpoint is appended to the saved line only for
                                ' 36-character reads. With CheckPoint "Finish" the line is the
                                ' read, then ";Finish"; 30-character reads are saved as they are.
                                If CheckPoint <> "" And Not Len(strStamp) = 30 Then
                                    SaveTagToFile(strStamp & ";" & CheckPoint)
                                Else
                                    SaveTagToFile(strStamp)
                                End If

                                Dim tb As New mBaseTag(strStamp)
                                If Not CheckPoint = "" Then
                                    tb.Checkpoint = CheckPoint
                                End If

                                ' Each accepted tag goes to the parent as soon as it is parsed,
                                ' not at the end of the batch.
                                MyParent.TagHandler.NewAddTag(tb)

                                c = c + 1
                            Else
                                'Very fucked up TAG:
                                SaveFuckedUpTagToFile(strStamp)
                            End If
                        End If
                    End If
                Next
                ' Flushes once per batch rather than per line; errors from the flush are ignored.
                If Not sw Is Nothing Then
                    Try
                        sw.Flush()
                    Catch ex As Exception

                    End Try
                End If

                ' The batch count is added on the UI thread through AddTagCount.
                AddTagCount(c)

                c = 0
                ' When the final piece after the last CRLF is not a whole read (36 chars, or 30
                ' chars starting "ab"), it is kept as RestBuffer and put in front of the next
                ' batch. Example: a 36-char "aa" read, then CRLF, then "aa12" logs the full read
                ' and carries "aa12". A 30-char piece not starting "ab" is the front of a 36-char
                ' read; it was also written to BadTagReads.txt above, but is carried all the same.
                ' A whole final read was already handled above.
                If Not (Len(tLine) = 36 Or (Len(tLine) = 30 And Mid(tLine, 1, 2) = "ab")) Then
                    If Len(tLine) = 30 And Not Mid(tLine, 1, 2) = "ab" Then

                        LogIt("Wow you are unlucky!" & vbCrLf & "--> " & tLine)

                        RestBuffer = Trim(tLine)

                    Else
                        If Not Len(tLine) = 36 Then
                            RestBuffer = Trim(tLine)
                        End If
                    End If
                End If

                tLine = ""
                t = ""
            End If

        Loop

        ' Once the queue is empty the writer is closed and set to Nothing, so the next batch makes
        ' SaveTagToFile reopen the file in append mode.
        Try
            If Not sw Is Nothing Then
                sw.Close()
                sw = Nothing
            End If
        Catch ex As Exception

        End Try

    End Sub

    Public Sub PingReader()
        If IsConnected And ReaderType < 99 Then
            If MyPing Is Nothing Then
                MyPing = New Ping
                AddHandler MyPing.PingCompleted, New PingCompletedEventHandler(AddressOf Ping_Completed)
            End If

            ' Ping.SendAsync throws while a previous ping is still pending. The exception is
            ' swallowed, so that round is skipped.
            Try
                If ReaderType = ReaderTypes.Remote Then
                    MyPing.SendAsync("www.google.com", Nothing)
                Else
                    MyPing.SendAsync(IPAddress, Nothing)
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' BeginRead callback, run on an I/O thread. It queues the decoded chunk, makes sure a parse is
    ''' running and arms the next read.
    ''' </summary>
    Public Sub doRead(ar As IAsyncResult)
        Dim bytes As Int32

        Try
            bytes = client.GetStream.EndRead(ar)
        Catch excp As Exception
            SetState(ReaderConnectionStates.Disconnected)
        End Try

        ' Zero bytes means the reader closed the link or EndRead threw: the connection is down and
        ' no new read is armed.
        If bytes = 0 Then
            SetState(ReaderConnectionStates.Disconnected)
            Exit Sub
        End If
        If bytes > 0 Then
            Dim translated = System.Text.Encoding.UTF8.GetString(readBuffer, 0, bytes)

            Dim bln As Boolean = False

            ' Repeats the 2 ms TryAdd until it succeeds, so the next read is not armed before the
            ' chunk is queued.
            Do While bln = False
                bln = buffTag.TryAdd(translated, 2)
            Loop

            ' Starts parsing only when the parser is idle; a running ParseProc picks up the new
            ' chunk in its outer loop. The idle timer is stopped because this start replaces its
            ' pending check.
            If Not bgwParse.IsBusy Then
                If tmrIdle.IsEnabled Then
                    tmrIdle.Stop()
                End If

                Try
                    ' Rechecked because RunWorkerAsync throws if the worker became busy in
                    ' between; that exception is ignored.
                    If Not bgwParse.IsBusy Then
                        bgwParse.RunWorkerAsync()
                    End If
                Catch ex As Exception

                End Try
            End If

        End If

        ' The next read is armed only after readBuffer has been decoded, so one buffer serves all
        ' reads with one read pending at a time.
        Try
            client.GetStream.BeginRead(readBuffer, 0, BYTES_TO_READ, New AsyncCallback(AddressOf doRead), Nothing)
        Catch exp As Exception
            SetState(ReaderConnectionStates.Disconnected)
        End Try
    End Sub


    ''' <summary>
    ''' Returns the input unchanged when it is 30 or 36 characters long, otherwise an empty string.
    ''' The prefix check is left to ParseProc.
    ''' </summary>
    Public Overridable Function ParseString(ByVal sIn As String) As String
        Dim strout As String = ""
        If Len(sIn) = 36 Or Len(sIn) = 30 Then
            strout = sIn
        End If
        Return strout
    End Function

    ''' <summary>
    ''' A blank or Nothing CheckPoint falls back to Name. CheckPoint "Finish" shows "Finish"; with
    ''' no checkpoint the reader's Name is shown.
    ''' </summary>
    Public Overridable Function GetDisplayName() As String
        If Trim(CheckPoint) = "" Then
            Return Name
        Else
            Return CheckPoint
        End If
    End Function

    ''' <summary>
    ''' Connected shows green, Connecting yellow, ConnectionError red and Disconnected gray; any
    ''' other state leaves Icon unchanged.
    ''' </summary>
    Public Overridable Sub SetIcon()
        Select Case ConnectionState
            Case ReaderConnectionStates.Connected
                Icon = iconGreen
            Case ReaderConnectionStates.Connecting
                Icon = iconYellow
            Case ReaderConnectionStates.ConnectionError
                Icon = iconRed
            Case ReaderConnectionStates.Disconnected
                Icon = iconGrey
        End Select
    End Sub

    ''' <summary>
    ''' Opens a non-modal log window set up with this reader.
    ''' </summary>
    Public Sub PopLog()
        Dim frm As New frmNewiPicoLog
        frm.DoInit(Me)
        frm.Show()
    End Sub

    Public Sub Clearlog()
        Log = ""
    End Sub

    Public Overridable Function ToSaveString() As String
        Return ReaderType.ToString & ";" & Name & ";" & IPAddress & ";" & Port & ";" & CheckPoint
    End Function

    ''' <summary>
    ''' Copies the settings and the GUID into a new instance. LogPath is set explicitly because the
    ''' constructor appends "\ReaderData" to the path it receives, which would otherwise nest that
    ''' folder twice. Connection state, counters, log and ReaderMode are not copied.
    ''' </summary>
    Public Overridable Function Clone() As mNewiPicoBase
        'Return a CLONE of this mNewiPicoBase
        Dim clGI As New mNewiPicoBase(LogPath, MyParent)

        clGI.Name = Name
        clGI.IPAddress = IPAddress
        clGI.Port = Port
        clGI.CheckPoint = CheckPoint
        clGI.ReaderType = ReaderType
        clGI.pelviRiaGUID = pelviRiaGUID
        clGI.LogPath = LogPath

        Return clGI
    End Function


    ''' <summary>
    ''' Drops any live connection, then takes over the settings of cs and clears the tag count and
    ''' log. This instance keeps its own GUID, LogPath and connection objects.
    ''' </summary>
    Public Overridable Sub Merge(ByVal cs As mNewiPicoBase)
        'Merge incoming mNewiPicoBase with this one
        If IsConnected Then
            Disconnect()
        End If
        Name = cs.Name
        IPAddress = cs.IPAddress
        Port = cs.Port
        CheckPoint = cs.CheckPoint
        ReaderType = cs.ReaderType

        TagCount = 0
        Log = ""
    End Sub

    ''' <summary>
    ''' Overridable hook with no default behaviour.
    ''' </summary>
    Public Overridable Sub AfterPing()
    End Sub

    ''' <summary>
    ''' Raises IPChanged without an address change, so listeners react as they do to a new IP.
    ''' </summary>
    Public Overridable Sub StartEdit()
        RaiseEvent IPChanged()
    End Sub

#Region "Hidden Implementations"

    ''' <summary>
    ''' Appends a rejected read to BadTagReads.txt in LogPath, opening and closing the file on each
    ''' call. Nothing is written for an empty tag or a missing folder, and write errors go to the
    ''' log.
    ''' </summary>
    Public Sub SaveFuckedUpTagToFile(ByVal Tag As String)
        If Tag = "" Then
        Else
            If Directory.Exists(LogPath) Then
                Try
                    Using SWBadTagReads = New StreamWriter(LogPath & "\" & "BadTagReads" & ".txt", True)
                        SWBadTagReads.WriteLine(Tag)
                        SWBadTagReads.Flush()
                        SWBadTagReads.Close()
                    End Using
                Catch exp As Exception
                    LogIt("SaveTagToFile : Unable to save tag to BadTagReads.txt" & vbCrLf & exp.Message)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes one line through the shared writer, first opening it if needed as
    ''' "&lt;LogFileName&gt;.txt" in LogPath. If that open throws, a file named from the IP and the
    ''' current hour and minute is tried instead. No writer is opened when the LogPath folder is
    ''' missing.
    ''' </summary>
    Public Sub SaveTagToFile(ByVal Tag As String)
        If Tag = "" Then
        Else

            Dim CanDoSW As Boolean = False

            Try
                If sw Is Nothing Then
                    If Directory.Exists(LogPath) Then
                        sw = New StreamWriter(LogPath & "\" & LogFileName & ".txt", True)
                    End If
                End If
                CanDoSW = True
            Catch ex As Exception

            End Try

            If Not CanDoSW Then
                Try
                    If sw Is Nothing Then
                        If Directory.Exists(LogPath) Then
                            sw = New StreamWriter(LogPath & "\Reader " & IPAddress & " " & Now.Hour & Now.Minute & ".txt", True)
                        End If
                    End If
                    CanDoSW = True
                Catch ex As Exception

                End Try
            End If

            If sw Is Nothing Then
                Try
                    sw.WriteLine(Tag)
                Catch exp0 As Exception
                    LogIt("SaveTagToFile : Unable to save tag to tags.txt. Disk inaccessable." & vbCrLf & exp0.Message)
                End Try

            Else
                Try
                    sw.WriteLine(Tag)
                Catch exp As Exception
                    LogIt("SaveTagToFile : Unable to save tag to tags.txt" & vbCrLf & exp.Message)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Prepends a timestamped line to Log on the UI dispatcher, so the newest entry comes first.
    ''' Invoke blocks the calling worker or I/O thread until the UI thread has made the change.
    ''' </summary>
    Public Sub LogIt(ByVal Message As String)
        My.Application.Dispatcher _
      .Invoke(Sub()
                  Log = Now.ToLongTimeString & vbTab & Message & vbCrLf & Log

              End Sub,
            System.Windows.Threading.DispatcherPriority.Normal)
    End Sub

    ''' <summary>
    ''' Changes ConnectionState on the UI thread, so its notifications and SetIcon run there even
    ''' when called from the connect worker or the read callback.
    ''' </summary>
    Public Sub SetState(ByVal NewState As ReaderConnectionStates)
        My.Application.Dispatcher _
      .Invoke(Sub()
                  ConnectionState = NewState
              End Sub,
            System.Windows.Threading.DispatcherPriority.Normal)
    End Sub

    ''' <summary>
    ''' Does the read-add-write of TagCount on the UI thread, so increments made through this method
    ''' from different threads do not interleave.
    ''' </summary>
    Public Sub AddTagCount(ByVal iToAdd As Int32)
        My.Application.Dispatcher _
       .Invoke(Sub()
                   TagCount = TagCount + iToAdd
               End Sub,
             System.Windows.Threading.DispatcherPriority.Normal)
    End Sub

    ''' <summary>
    ''' Tooltip text with one tab-aligned line per field, rebuilt each time ToolTip is read.
    ''' </summary>
    Public Overridable Function GenerateTT() As String
        Return "Reader:" & vbTab & vbTab & Name & vbCrLf &
               "Type:" & vbTab & vbTab & ReaderType.ToString & vbCrLf &
                "IP:" & vbTab & vbTab & IPAddress & vbCrLf &
                "Checkpoint:" & vbTab & CheckPoint & vbCrLf &
                "State:" & vbTab & vbTab & ConnectionState.ToString & vbCrLf &
                "Tags:" & vbTab & vbTab & TagCount
    End Function

    ''' <summary>
    ''' Builds the ping tooltip: totals and streaks, then at most one advice block chosen by reader
    ''' type.
    ''' </summary>
    Private Function GetTTConnection() As String
        Dim strOut As String = "Connection to the reader:" & vbCrLf
        strOut = strOut & "--------------------------------" & vbCrLf
        strOut = strOut & "Ping Ok:" & vbTab & vbTab & vbTab & PingOk & vbCrLf
        strOut = strOut & "Ping Failed:" & vbTab & vbTab & PingNOK & vbCrLf
        strOut = strOut & "--------------------------------" & vbCrLf
        strOut = strOut & "Failed in a row:" & vbTab & vbTab & PingFailedInRow & vbCrLf
        strOut = strOut & "Maximum failed in a row:" & vbTab & PingMaxFailedInARow & vbCrLf

        ' Remote readers get the internet note when the longest failure streak is above 3 or more
        ' than 10 pings failed in total, e.g. a streak of 4 or 11 failures.
        If ReaderType = ReaderTypes.Remote Then
            If PingMaxFailedInARow > 3 Or PingNOK > 10 Then
                strOut = strOut & "--------------------------------" & vbCrLf
                strOut = strOut & "Connection to the internet seems unstable." & vbCrLf
                strOut = strOut & "This can happen on 3G or LTE connections." & vbCrLf
                strOut = strOut & "pelviRia Wiz will recover from a connection failure" & vbCrLf
                strOut = strOut & "and continue gathering remote data when able." & vbCrLf
            End If
        ElseIf ReaderType = ReaderTypes.Elite Then
            ' For Elite and other readers, advice appears only while fewer than 5 pings in a row
            ' have succeeded.
            If PingOkInARow < 5 Then
                If PingMaxFailedInARow > 3 Then
                    strOut = strOut & "--------------------------------" & vbCrLf
                    strOut = strOut & "Elite readers can sometimes drop some ping packages." & vbCrLf
                    strOut = strOut & "keep an eye on it but this shoudn't be a problem.."
                ElseIf PingMaxFailedInARow > 10 Then
                    strOut = strOut & "--------------------------------" & vbCrLf
                    strOut = strOut & "This reader is dropping an awefull lot of packages." & vbCrLf
                    strOut = strOut & "Please check cables and reader state."
                End If
            End If
        Else
            ' For other readers a longest streak above 3 takes precedence; otherwise more than 10
            ' total failures gives the milder cable note.
            If PingOkInARow < 5 Then
                If PingMaxFailedInARow > 3 Then
                    strOut = strOut & "--------------------------------" & vbCrLf
                    strOut = strOut & "Connection to the reader seems unstable." & vbCrLf
                    strOut = strOut & "Replace network cable inmediatly." & vbCrLf
                ElseIf PingNOK > 10 Then
                    strOut = strOut & "--------------------------------" & vbCrLf
                    strOut = strOut & "Connection to the reader seems unstable." & vbCrLf
                    strOut = strOut & "Check and replace network cable."
                End If
            End If
        End If


        Return strOut
    End Function


    ''' <summary>
    ''' Starts from DateTime's default and adds offsets: month-1, day-1, hours, minutes, seconds,
    ''' then year-1. For "Thu Sep 03 10:28:29 2009" that is 8 months, 2 days, 10:28:29 and 2008
    ''' years, giving 3 Sep 2009 10:28:29. A non-numeric field adds nothing.
    ''' </summary>
    Public Function ConvertiPicoDateToDate(ByVal receivedString As String) As DateTime
        ' like Thu Sep 03 10:28:29 2009

        receivedString = Trim(Mid(receivedString, InStr(receivedString, " ", CompareMethod.Text)))

        ' The weekday has already been cut off at the first space; dtReturn begins as 1 Jan 0001
        ' 00:00:00.
        Dim dtReturn As DateTime

        ' StringToMonth returns a zero-based offset, so "Sep" gives 8; an unknown name gives 0,
        ' which is January.
        dtReturn = dtReturn.AddMonths(StringToMonth(Trim(Mid(receivedString, 1, 3))))

        ' Each Mid/Trim step drops the field just read, so the next two characters hold the next
        ' field. After "Sep" comes "03", and after the day comes "10:28:29 2009".
        receivedString = Trim(Mid(receivedString, 4))

        Dim s As String = Trim(Mid(receivedString, 1, 2))
        If IsNumeric(s) = True Then
            Dim i As Integer = CType(s, Integer) - 1
            dtReturn = dtReturn.AddDays(i)
        End If

        receivedString = Trim(Mid(receivedString, 3))

        s = Trim(Mid(receivedString, 1, 2))
        If IsNumeric(s) = True Then
            Dim i As Integer = CType(s, Integer)
            dtReturn = dtReturn.AddHours(i)
        End If

        ' Mid from 4 skips the two hour digits and the colon; the same step follows the minutes.
        receivedString = Trim(Mid(receivedString, 4))

        s = Trim(Mid(receivedString, 1, 2))
        If IsNumeric(s) = True Then
            Dim i As Integer = CType(s, Integer)
            dtReturn = dtReturn.AddMinutes(i)
        End If

        receivedString = Trim(Mid(receivedString, 4))

        s = Trim(Mid(receivedString, 1, 2))
        If IsNumeric(s) = True Then
            Dim i As Integer = CType(s, Integer)
            dtReturn = dtReturn.AddSeconds(i)
        End If

        ' The year is the text after the last space, with or without a time zone before it.
        receivedString = Trim(Mid(receivedString, InStrRev(receivedString, " ", -1, CompareMethod.Text) + 1))
        s = Trim(receivedString)
        If IsNumeric(s) = True Then
            Dim i As Integer = CType(s, Integer) - 1
            dtReturn = dtReturn.AddYears(i)
        End If

        Return dtReturn
    End Function

    ''' <summary>
    ''' Gives 1 for an unrecognized name. With isUsedToAdd, the default, the result is lowered by
    ''' one to the zero-based offset AddMonths needs.
    ''' </summary>
    Private Function StringToMonth(ByVal Month As String, Optional ByVal isUsedToAdd As Boolean = True) As Integer

        Dim iReturn As Integer = 1

        Select Case Month.ToUpper
            Case "JAN"
                iReturn = 1
            Case "FEB"
                iReturn = 2
            Case "MAR"
                iReturn = 3
            Case "APR"
                iReturn = 4
            Case "MAY"
                iReturn = 5
            Case "JUN"
                iReturn = 6
            Case "JUL"
                iReturn = 7
            Case "AUG"
                iReturn = 8
            Case "SEP"
                iReturn = 9
            Case "OCT"
                iReturn = 10
            Case "NOV"
                iReturn = 11
            Case "DEC"
                iReturn = 12
        End Select

        If isUsedToAdd Then iReturn = iReturn - 1

        Return iReturn

    End Function

    ''' <summary>
    ''' Adds one leading zero to text shorter than two characters: "7" gives "07" and "" gives "0".
    ''' Longer text is returned unchanged.
    ''' </summary>
    Private Function Make2(ByVal strIn As String) As String
        Dim sOut As String = strIn
        If Len(sOut) < 2 Then
            sOut = "0" & sOut
        End If
        Return sOut
    End Function

    ''' <summary>
    ''' Left-pads with zeros to at least three characters: "7" gives "007" and "" gives "000".
    ''' </summary>
    Private Function Make3(ByVal sIn As String) As String
        Dim sOut As String = sIn
        Do While Len(sOut) < 3
            sOut = "0" & sOut
        Loop
        Return sOut
    End Function

#End Region

#Region "Handlers"

    ''' <summary>
    ''' A success extends the success streak and ends the failure streak. The warning icon shows
    ''' while fewer than 3 successes in a row follow more than 5 pings in total, e.g. the first
    ''' success after 5 failures. Failures move the icon to OkIsh on the first, Warning on the
    ''' second and third, and Error from the fourth.
    ''' </summary>
    Private Sub Ping_Completed(ByVal sender As Object, ByVal e As PingCompletedEventArgs)
        Try
            If e.Reply.Status = IPStatus.Success Then
                PingOk = PingOk + 1
                PingOkInARow = PingOkInARow + 1
                PingFailedInRow = 0
                If PingOkInARow < 3 And PingOk + PingNOK > 5 Then
                    IconConnection = iconConnWarning
                Else
                    IconConnection = iconConnOk
                End If
            Else
                PingOkInARow = 0
                PingFailedInRow = PingFailedInRow + 1
                PingNOK = PingNOK + 1

                If PingFailedInRow = 1 Then
                    IconConnection = iconConnOkIsh
                ElseIf PingFailedInRow < 4 Then
                    IconConnection = iconConnWarning
                Else
                    IconConnection = iconConnError
                End If
            End If

        Catch ex As Exception
            ' When the reply cannot be read, the ping counts as failed but the icon is left as it
            ' was.
            PingFailedInRow = PingFailedInRow + 1
            PingNOK = PingNOK + 1
        End Try

    End Sub

    ''' <summary>
    ''' Runs on a worker thread. The TcpClient constructor connects synchronously; then the first
    ''' read is armed and the state set to Connected. Any failure is logged and the state becomes
    ''' ConnectionError.
    ''' </summary>
    Private Sub bgwConnect_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        FLAG_ISCONNECTING = True
        Try
            SetState(ReaderConnectionStates.Connecting)
            client = New TcpClient(IPAddress, Port)
            ' Only the first read is armed here; doRead arms each later one itself.
            client.GetStream.BeginRead(readBuffer, 0, BYTES_TO_READ, New AsyncCallback(AddressOf doRead), Nothing)
            SetState(ReaderConnectionStates.Connected)

        Catch exp As Exception
            LogIt("Unable to connect to reader:" & vbCrLf & exp.Message)
            SetState(ReaderConnectionStates.ConnectionError)
        End Try

    End Sub


    Public Overridable Sub bgwConnect_Completed(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        FLAG_ISCONNECTING = False
    End Sub

    Private Sub bgwParse_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        ParseProc()
    End Sub

    ''' <summary>
    ''' When a parse ends, the idle timer checks again 50 ms later. This catches chunks queued after
    ''' ParseProc's last look at the queue, while the worker still counted as busy.
    ''' </summary>
    Private Sub bgwParse_Completed(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        If Not tmrIdle.IsEnabled Then
            tmrIdle.Start()
        End If
    End Sub

    ''' <summary>
    ''' One-shot: the timer stops itself, then starts a parse only if the parser is idle and chunks
    ''' are waiting.
    ''' </summary>
    Private Sub evtTmrIdle_Tick(ByVal sender As Object, ByVal e As EventArgs)
        tmrIdle.Stop()
        If Not bgwParse.IsBusy And buffTag.Count > 0 Then
            Try
                If Not bgwParse.IsBusy Then
                    bgwParse.RunWorkerAsync()
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

#End Region

    Public Property DoConnect As DoConnectCommand
    Public Property DoDisconnect As DoDisconnectCommand
    Public Property DoShowLog As DoShowLogCommand
    Public Property DoDelete As DoDeleteCommand
    Public Property DoResetTagCount As DoResetTagCountCommand
    Public Property DoEdit As DoEditCommand
    Public Property DoClearLog As DoClearLogCommand
    Public Property DoResetTagCounter As DoResetTagCounterCommand
    ''' <summary>
    ''' Creates the command objects the view binds to, each holding this instance.
    ''' </summary>
    Private Sub WireUpcommands()
        DoConnect = New DoConnectCommand(Me)
        DoDisconnect = New DoDisconnectCommand(Me)
        DoShowLog = New DoShowLogCommand(Me)
        DoDelete = New DoDeleteCommand(Me)
        DoResetTagCount = New DoResetTagCountCommand(Me)
        DoEdit = New DoEditCommand(Me)
        DoClearLog = New DoClearLogCommand(Me)
        DoResetTagCounter = New DoResetTagCounterCommand(Me)
    End Sub

    ''' <summary>
    ''' LogPath gets "\ReaderData" appended and goes straight into the field, so no change is
    ''' raised. The DispatcherTimer is tied to the dispatcher of the thread that constructs the
    ''' reader.
    ''' </summary>
    Public Sub New(ByVal sLogPath As String, ByVal DF As vmMainWindow)

        LogPath_ = sLogPath & "\ReaderData"
        MyParent = DF
        ReaderType = ReaderTypes.Unknown

        WireUpcommands()

        bgwConnect = New BackgroundWorker
        AddHandler bgwConnect.DoWork, AddressOf bgwConnect_DoWork
        AddHandler bgwConnect.RunWorkerCompleted, AddressOf bgwConnect_Completed

        bgwParse = New BackgroundWorker
        AddHandler bgwParse.DoWork, AddressOf bgwParse_DoWork
        AddHandler bgwParse.RunWorkerCompleted, AddressOf bgwParse_Completed
        bgwParse.WorkerReportsProgress = False


        tmrIdle = New Windows.Threading.DispatcherTimer
        tmrIdle.Interval = New TimeSpan(0, 0, 0, 0, 50)
        AddHandler tmrIdle.Tick, AddressOf evtTmrIdle_Tick

    End Sub

    Public Overrides Function ToString() As String
        Return Name & "(" & IPAddress & ":" & Port & ")"
    End Function

End Class

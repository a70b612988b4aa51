' Connects to a timing reader over TCP, reads its byte stream as UTF-8 text, cuts it into
' newline-terminated lines and hands each line to the UI thread as a TagObject. Connect checks for
' a Dispatcher and calls ConnectToServer. ConnectToServer opens the TcpClient and starts a
' BackgroundWorker whose only job is to queue the first asynchronous read; after that, doRead
' queues the next read each time a read completes. doRead and ParseBuffer share readBuffer,
' strBuffer and strRestbuffer, so an unfinished trailing line waits in strRestbuffer until the
' next chunk completes it. evtReceiveTag runs on the Dispatcher: it raises ReceiveRAW, puts start
' signals into StartSignals and other tags into UniqueTagList, then raises ReceiveTag.
Imports System
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Net.Sockets
Imports SplitTimeLib.Common

Namespace Connector
Public Class ConnectoriPico
    Inherits ConnectorBase
    Public Delegate Sub ReceiveTagEventHandler(ReceivedTag As TagObject)
    Public Delegate Sub ReceiveRAWEventHandler(ByRefullTag As String)

    Public Property DebugLogFile As String = "D:\Uitslagen\ConnectorTest\Debug.txt"
    Public Property DebugOn As Boolean = False

    ''' <summary>
    ''' Raised with the parsed TagObject after a clone of it has been stored in StartSignals or
    ''' UniqueTagList.
    ''' </summary>
    Public Event ReceiveTag As ReceiveTagEventHandler
    ''' <summary>
    ''' Raised with each raw line before it is parsed.
    ''' </summary>
    Public Event ReceiveRAW As ReceiveRAWEventHandler

    Private Sub LogIt(StrLog As String)
        If DebugOn Then
            Try
                Using FileW As StreamWriter = New StreamWriter(DebugLogFile, True)
                    FileW.WriteLine(StrLog)
                    FileW.Flush()
                    FileW.Close()
                End Using
            Catch ex As Exception

            End Try
        End If
    End Sub


#Region "Private properties"
    '=========================TCP JUNK====================================
    Private client As TcpClient
    Private Const BYTES_TO_READ As Integer = 1024
    ''' <summary>
    ''' Declared with upper bound BYTES_TO_READ, so the array holds 1025 bytes while each BeginRead
    ''' asks for at most 1024.
    ''' </summary>
    Private readBuffer(BYTES_TO_READ) As Byte
    Private bgwTCP As System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' strBuffer holds text decoded by doRead and is emptied by ParseBuffer at once; strRestbuffer
    ''' carries the unterminated tail of the last chunk into the next parse.
    ''' </summary>
    Private strBuffer As String = ""
    Private strRestbuffer As String = ""

#End Region

    Private _TCPError As String = ""
    Public Property TCPError() As String
        Get
            Return _TCPError
        End Get
        Set(ByVal value As String)
            _TCPError = value
            OnPropertyChanged("TCPError")
        End Set
    End Property

    ''' <summary>
    ''' Start signals are kept here as clones, in arrival order, apart from the per-ID counting in
    ''' UniqueTagList.
    ''' </summary>
    Private _StartSignals As New ObservableCollection(Of TagObject)
    Public Property StartSignals() As ObservableCollection(Of TagObject)
        Get
            Return _StartSignals
        End Get
        Set(ByVal value As ObservableCollection(Of TagObject))
            _StartSignals = value
            OnPropertyChanged("StartSignals")
        End Set
    End Property

#Region "ServerInfo"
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

    Private _ServerPort As Int32 = 10000
    Public Property ServerPort() As Int32
        Get
            Return _ServerPort
        End Get
        Set(ByVal value As Int32)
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

#End Region

#Region "TCP Server Functions"
    ' ========================Connection Functions for TCP server===============================
    Private Sub bgwTCP_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Try
            ' BeginRead returns at once, so DoWork finishes straight after queuing the first read;
            ' all later reads run in doRead callbacks, not on the worker.
            Me.client.GetStream.BeginRead(Me.readBuffer, 0, Me.BYTES_TO_READ, New AsyncCallback(AddressOf Me.doRead), Nothing)
            Me.ReaderConnectionState = ReaderConnectionStates.Connected
        Catch ex As Exception
            Me.TCPError = ex.Message
            Me.ReaderConnectionState = ReaderConnectionStates.ConnectionError
        End Try
    End Sub
    Private Sub evtTCPClosed(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)

    End Sub
    Private Sub ConnectToServer()
        ' The worker is created once and reused by every later Connect.
        If Me.bgwTCP Is Nothing Then
            Me.bgwTCP = New System.ComponentModel.BackgroundWorker
            AddHandler Me.bgwTCP.DoWork, AddressOf Me.bgwTCP_DoWork
            AddHandler Me.bgwTCP.RunWorkerCompleted, AddressOf Me.evtTCPClosed
            Me.bgwTCP.WorkerSupportsCancellation = True
        End If
        ' While the worker is still running DoWork, a second call does nothing.
        If Not Me.bgwTCP.IsBusy Then
            Me.TCPError = ""
            Try
                Me.ReaderConnectionState = ReaderConnectionStates.Connecting
                ' The TcpClient constructor connects synchronously on the caller's thread. A
                ' refused or unreachable host lands in the Catch below, before the worker is
                ' started, and ends in ConnectionError.
                Me.client = New TcpClient(ServerIP, ServerPort)

                Me.bgwTCP.RunWorkerAsync()
            Catch ex As Exception
                Me.TCPError = "Error Connecting:" + vbCrLf + ex.Message
                Me.ReaderConnectionState = ReaderConnectionStates.ConnectionError
            End Try
        End If
    End Sub

    Private Sub doRead(ByVal ar As IAsyncResult)
        Dim BytesRead As Int32
        Try
            BytesRead = Me.client.GetStream.EndRead(ar)
        Catch ex As Exception
            Me.ReaderConnectionState = ReaderConnectionStates.Disconnected
        End Try
        ' Zero bytes means the reader closed the connection (or EndRead threw): no new read is queued.
        If BytesRead = 0 Then
            Me.ReaderConnectionState = ReaderConnectionStates.Disconnected
            Exit Sub
        End If
        If BytesRead > 0 Then
            ' Only the BytesRead bytes of this read are decoded; the rest of readBuffer holds
            ' older data.
            Dim msg As String = System.Text.Encoding.UTF8.GetString(Me.readBuffer, 0, BytesRead)

            Me.strBuffer &= msg
            ' ParseBuffer runs on this callback thread, and its Dispatcher.Invoke calls block
            ' until the UI thread has handled each line, so the next read is queued only after the
            ' whole chunk is processed.
            ParseBuffer()
        End If
        Try
            ' Each callback queues the next read, so the loop stops when the stream throws or closes.
            Me.client.GetStream.BeginRead(Me.readBuffer, 0, Me.BYTES_TO_READ, New AsyncCallback(AddressOf Me.doRead), Nothing)
        Catch ex As Exception
            Me.ReaderConnectionState = ReaderConnectionStates.Disconnected
        End Try
    End Sub


    Private Sub ParseBuffer()
        Dim Tag As String = ""
        Dim arTags() As String


        ' Example: with strRestbuffer "AB" and a chunk "CD" CR LF "EF" LF "GH", StrInput becomes
        ' "ABCD" LF "EF" LF "GH"; the last LF is at position 8, so "GH" is kept in strRestbuffer
        ' and "ABCD" and "EF" are sent as two tags.
        Dim StrInput As String = strRestbuffer & strBuffer
        strBuffer = ""
        ' Only CR LF pairs are turned into LF; a lone CR stays in the text.
        StrInput = Replace(StrInput, vbCrLf, vbLf)
        If InStr(StrInput, vbLf, CompareMethod.Text) = 0 Then
            '== no end of tag in string - just exit
            Me.strRestbuffer = StrInput
        Else

            '== we have end-of-tag in the input
            '== save rest in strRestBuffer
            Me.strRestbuffer = Replace(Mid$(StrInput, InStrRev(StrInput, vbLf, -1, CompareMethod.Text)), vbLf, "", 1, -1, CompareMethod.Text)
            ' Cuts at the last LF so that only complete lines are split; two LFs in a row yield an
            ' empty string that still goes to evtReceiveTag.
            StrInput = Mid$(StrInput, 1, InStrRev(StrInput, vbLf, -1, CompareMethod.Text) - 1)

            arTags = StrInput.Split(Chr(10))

            For Each Tag In arTags
                ' A failure on one line is swallowed so the remaining lines of the chunk are still
                ' delivered.
                Try
                    Me.evtReceiveTag(Tag)
                Catch ex As Exception

                End Try
            Next

            If StrInput <> "" Then


                If Len(Tag) = 36 Or Len(Tag) = 30 Then
                    StrInput = ""
                Else
                    Try
                        '== there is other stuff left in stack
                        StrInput = Mid$(StrInput, InStrRev(StrInput, vbLf, -1, CompareMethod.Text) + 1)
                    Catch ex As Exception
                        StrInput = ""
                    End Try


                End If
            End If
        End If
    End Sub
#End Region
#Region "Public functions"

    ''' <summary>
    ''' These overloads write the backing fields directly, so no PropertyChanged is raised for
    ''' ServerIP, ServerPort or ServerLabel.
    ''' </summary>
    Public Sub Connect(ServerIP As String, ServerPort As Integer, ServerLabel As String)
        Me._ServerIP = ServerIP
        Me._ServerLabel = ServerLabel
        Me._ServerPort = ServerPort
        Connect()
    End Sub

    ''' <summary>
    ''' Keeps the current ServerPort, which is 10000 unless it was changed.
    ''' </summary>
    Public Sub Connect(ServerIP As String, ServerLabel As String)
        Me._ServerIP = ServerIP
        Me._ServerLabel = ServerLabel
        Connect()
    End Sub

    Public Sub Connect()
        ' Without a Dispatcher only TCPError is set; no connection is tried and
        ' ReaderConnectionState is left as it was.
        If Dispatcher Is Nothing Then
            TCPError = "TimingConnector needs a reference to the Distahcer object of the UI thread. Initialise using ""ConnectoriPico.Dispatcher=Mainform.Dispatcher""."
        Else
            ConnectToServer()
        End If
    End Sub

    Public Sub Disconnect()
        Try
            ' Throws if Connect never created the worker; the exception is swallowed so the socket
            ' close below still runs.
            Me.bgwTCP.CancelAsync()
        Catch ex As Exception

        End Try
        Try
            ' Closing the client ends the pending read, so doRead's EndRead throws or returns zero
            ' and no further read is queued.
            Me.client.Close()
            Me.ReaderConnectionState = ReaderConnectionStates.Disconnected
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Sends a hand-typed line down the same path as a line from the socket, skipping blank or
    ''' whitespace-only input.
    ''' </summary>
    Public Sub DebugAddTag(Tag As String)
        If Trim(Tag) <> "" Then Me.evtReceiveTag(Tag)
    End Sub

#End Region

#Region "Private functions"
    Private Sub evtReceiveTag(FullTag As String)
        LogTagToFile(FullTag)
        ' Exceptions from Invoke, including ones thrown by event handlers, are swallowed here.
        Try
            ' Invoke is synchronous: the calling thread waits until the UI thread has run this
            ' block, so this block touches StartSignals, UniqueTagList and the event handlers on
            ' the Dispatcher thread.
            Dispatcher.Invoke(Sub()
                                  ' Handlers see the line even when its length matches neither tag
                                  ' layout.
                                  RaiseEvent ReceiveRAW(FullTag)

                                  Dim NewTag As New TagObject(TimeFormat, FullTag)

                                  '== save starttime in list
                                  If NewTag.TagID = "Start" Then
                                      ' Clones are stored, so later changes that ReceiveTag
                                      ' handlers make to NewTag do not reach the stored copies.
                                      StartSignals.Add(NewTag.Clone)
                                  Else
                                      '== add tag to UniqueTagList
                                      UniqueTagList.AddTag(NewTag.Clone)
                                  End If

                                  '== fire event
                                  RaiseEvent ReceiveTag(NewTag)

                              End Sub, Windows.Threading.DispatcherPriority.Normal)
        Catch ex As Exception

        End Try

    End Sub
#End Region

End Class
End Namespace

' Reads a text stream from a TCP server and scans it for keep-alive lines. The constructor starts
' a worker thread at once, before any connection exists. Connect then opens the socket and starts
' a chain of asynchronous reads, each decoding its bytes as UTF-8 and queuing them in
' IncommingBuffer. The worker drains that queue, splits the text on line feeds and raises
' OnReceiveKeepAlive for timestamp lines. Disconnect sets ClosingDown, which ends the worker loop,
' and closes the client.
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text
Imports System.Collections.Concurrent
Imports System.IO

Public Class TCPDataReader

    ' Buffer for reading data 
    Private Const DATA_BUFFER_SIZE As Integer = 10 * 1024
    Public Event OnError(ByVal [Message] As String, ByVal Body As String)
    Public Event OnInfo(ByVal [Message] As String)
    Public Event OnReceiveKeepAlive()

    Public Client As TcpClient
    Public Property Server As String = "127.0.0.1"
    Public Property Port As Integer = 11111
    Private DataBuffer() As Byte
    Private MyStream As Stream
    Private ParseBuffer As String = ""

    Private tmrReconnect As System.Threading.Timer
    Private TimerDelegate As TimerCallback
    ''' <summary>
    ''' Set on the first failure so Connect reports it only once, and while set ReadASync stops
    ''' re-arming reads; only a successful Connect clears it.
    ''' </summary>
    Private HasError As Boolean = False
    Private IncommingBuffer As New BlockingCollection(Of String)
    Private MyWorkerThread As Thread

    Public Property lMsgNr() As Int64

    Public Property ClosingDown() As Boolean = False

    Public Sub Connect(ByVal sServer As String, ByVal iPort As Integer)
        Server = sServer
        Port = iPort
        Try
            Client = New TcpClient(Server, Port)
            ' A 5000 ms limit on blocking receives.
            Client.ReceiveTimeout = 5000
            RaiseEvent OnInfo("Connected to host.")
            HasError = False
            ListenASync()
        Catch ex As System.ArgumentNullException
            If HasError = False Then
                RaiseEvent OnError("TCPDataReader.ArgumentNullException:", ex.Message())
                HasError = True
            End If
        Catch ex As SocketException
            If HasError = False Then
                RaiseEvent OnError("TCPDataReader.SocketException:", ex.Message())
                HasError = True
            End If
        End Try
    End Sub

    ''' <summary>
    ''' ClosingDown is set first so the worker exits within about one 500 ms sleep. Each step has
    ''' its own Try, so closing a client that was never created cannot skip the rest.
    ''' </summary>
    Public Sub Disconnect()
        ClosingDown = True
        Try
            tmrReconnect = Nothing
        Catch ex As Exception

        End Try
        Try
            MyWorkerThread = Nothing
        Catch ex As Exception

        End Try
        Try
            Client.Close()
        Catch ex As Exception

        End Try
        Try
            Client = Nothing
        Catch ex As Exception

        End Try

    End Sub

    Private Sub ListenASync()
        Try
            MyStream = Client.GetStream
            ' VB's ReDim takes an upper bound, so the array holds DATA_BUFFER_SIZE + 1 bytes
            ' (10241).
            ReDim DataBuffer(DATA_BUFFER_SIZE)
            ' The buffer itself is passed as the async state so ReadASync can reuse the same array
            ' for the next read.
            MyStream.BeginRead(DataBuffer, 0, DataBuffer.Length, AddressOf ReadASync, DataBuffer)
        Catch ex As Exception
            RaiseEvent OnError("TCPDataReader.ListenASync:", ex.ToString() & vbCrLf & ex.Message())
            HasError = True
        End Try
    End Sub

    ''' <summary>
    ''' Runs on an I/O callback thread, so any OnError raised here reaches handlers on that thread,
    ''' not the caller's.
    ''' </summary>
    Private Sub ReadASync(ar As IAsyncResult)
        Dim Buffer As Byte()
        Try
            Buffer = TryCast(ar.AsyncState, Byte())
            Dim read As Integer = MyStream.EndRead(ar)
            Dim sAsync As String = Encoding.UTF8.GetString(Buffer, 0, read)
            IncommingBuffer.Add(sAsync)
        Catch ex As Exception
            RaiseEvent OnError("TCPDataReader.ReadASync :: Unable to parse data:", ex.ToString() & vbCrLf & ex.Message())
            ReDim Buffer(DATA_BUFFER_SIZE)
            HasError = True
        End Try

        If HasError = False Then
            Try
                ' Starting the next read from inside the callback keeps exactly one read pending
                ' at a time.
                MyStream.BeginRead(Buffer, 0, Buffer.Length, AddressOf ReadASync, Buffer)
            Catch ex As Exception
                RaiseEvent OnError("TCPDataReader.ReadASync :: Unable to reconnect to stream:", ex.ToString() & vbCrLf & ex.Message())
                ReDim Buffer(DATA_BUFFER_SIZE)
                HasError = True
            End Try
        End If

    End Sub

    Private Sub threadProcWorkLoad()
        Dim iLineCount As Integer
        Dim sBuffer As String
        Dim MsGList As List(Of String)
        While ClosingDown = False
            If IncommingBuffer.Count > 0 Then
                ' The inner loop joins every queued chunk before splitting, so several reads are
                ' parsed as one block of text.
                While IncommingBuffer.Count > 0
                    While IncommingBuffer.Count > 0
                        If IncommingBuffer.TryTake(sBuffer) Then
                            ParseBuffer = ParseBuffer + sBuffer
                        End If
                    End While
                    If ParseBuffer <> "" Then
                        ' For example, "a" & vbLf & "{""Timestamp"":1}" & vbLf gives "a", the
                        ' timestamp line and "", so one keep-alive is raised and the trailing
                        ' empty piece is skipped.
                        MsGList = ParseBuffer.Split(vbLf).ToList
                        ParseBuffer = ""

                        For Each Line As String In MsGList
                            Select Case Trim(Line)
                                Case Is = ""
                                    '' ignore empty lines.                                
                                Case Else
                                    If Line.Contains("{""Timestamp"":") = True Then
                                        RaiseEvent OnReceiveKeepAlive()
                                    End If
                                    iLineCount += 1
                            End Select
                        Next
                    End If
                End While
            Else
                ' Polls instead of blocking on the collection, so a shutdown is seen within half a
                ' second.
                Thread.Sleep(500)
            End If
        End While
        ' Reported through OnError with an empty body, so handlers also see a normal shutdown
        ' here.
        RaiseEvent OnError("TCPDataReader.threadProcWorkLoad :: Shutting down.", "")
    End Sub

    Public Sub New()
        MyWorkerThread = New Thread(AddressOf threadProcWorkLoad)
        MyWorkerThread.Start()
    End Sub

End Class

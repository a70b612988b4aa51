' Runs a TCP listener that accepts clients and broadcasts newline-terminated text, mostly JSON, to
' every connected socket. StartServer binds to all local addresses and starts an asynchronous
' accept loop, in which acceptCallback registers each client in MyConnections and re-arms itself.
' SendDataToAll queues messages in Workload and makes sure a worker thread, threadProcSendData, is
' draining that queue. sendLock guards the hand-off so that the worker's decision to exit and a
' caller's decision to start a new worker cannot both miss a queued message. A 100 ms timer counts
' down KeepAlivecounter and, when nothing has reset it, broadcasts a GuarddogObject.
Imports System.Net.Sockets
Imports System.Threading
Imports System.Net
Imports System.Text
Imports System.Linq
Imports System.Collections.Concurrent
Imports Newtonsoft.Json
Public Class TcpServer

    ''' <summary>
    ''' Shared by the accept callbacks and the send worker. Additions and removals take a SyncLock
    ''' on the list itself, and the worker reads it by position.
    ''' </summary>
    Public Property MyConnections As New List(Of xConnection)
    Public Property ServerSocket As System.Net.Sockets.Socket
    Public Property ServerPort As Integer = 11111
    ''' <summary>
    ''' Holds outgoing text, each item already ending in a line feed. SendDataToAll fills it and
    ''' threadProcSendData empties it.
    ''' </summary>
    Private Property Workload As New BlockingCollection(Of String)
    Private tmrRun As Threading.Timer
    Private TimerDelegate As TimerCallback
    Dim threadSendData As Thread
    ''' <summary>
    ''' Serializes the check-and-start in SendDataToAll against the worker's final empty check.
    ''' After a worker has cleared threadSendData under this lock, it does not look at the queue
    ''' again.
    ''' </summary>
    Private ReadOnly sendLock As New Object
    ''' <summary>
    ''' Counts down once per 100 ms timer tick. Starting from 50, a keepalive goes out after about 5
    ''' seconds without a contestant update.
    ''' </summary>
    Dim KeepAlivecounter As Integer = 50
    Private Property Backlog As Integer = 50
    Private Property Buffersize As Integer = 1024
    Public Event ErrorDetected(sSubject As String, sBody As String)
    Public Event ClientConnected(ClientIp As String)
    Public Event ClientDisconnected(ClientIp As String)
    ''' <summary>
    ''' Lets ServerUp fire only on the first keepalive. StartServer clears it so that a restart
    ''' raises ServerUp again.
    ''' </summary>
    Private DoneOnce As Boolean = False
    Public Event ServerUp()
    ''' <summary>
    ''' The return value is True on every path, so callers learn of failures only through
    ''' ErrorDetected.
    ''' </summary>
    Public Function StartServer() As Boolean
        System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName())
        DoneOnce = False

        Dim serverEndPoint As System.Net.IPEndPoint
        Try
            ' IPEndPoint throws ArgumentOutOfRangeException for ports outside 0 to 65535, and that
            ' is the only case this catch handles.
            serverEndPoint = New System.Net.IPEndPoint(IPAddress.Any, ServerPort)
        Catch ex As ArgumentOutOfRangeException
            RaiseEvent ErrorDetected("Port number entered would seem to be invalid, should be between 1024 and 65000", ex.Message)
            Return True
        End Try

        Try
            ServerSocket = New System.Net.Sockets.Socket(serverEndPoint.Address.AddressFamily, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
        Catch ex As System.Net.Sockets.SocketException
            RaiseEvent ErrorDetected("Could not create socket, check to make sure not duplicating port", ex.Message)
        End Try

        Try
            ServerSocket.Bind(serverEndPoint)
            ' The backlog of 50 limits how many pending connections the OS queues before
            ' acceptCallback takes them.
            ServerSocket.Listen(Backlog)
        Catch ex As Exception
            RaiseEvent ErrorDetected("Error occured while binding socket, check inner exception", ex.Message)
        End Try

        Try
            ' Passes the listening socket as state, and acceptCallback reads it back to call
            ' EndAccept.
            ServerSocket.BeginAccept(New System.AsyncCallback(AddressOf acceptCallback), ServerSocket)

        Catch ex As Exception
            RaiseEvent ErrorDetected("Error occured starting listeners, check inner exception", ex.Message)
        End Try
        Return True

    End Function

    ''' <summary>
    ''' Completes one accept, registers the client and posts the next BeginAccept on every path,
    ''' including both exception branches, so one failed client does not stop the server from
    ''' accepting others.
    ''' </summary>
    Private Sub acceptCallback(ByVal result As IAsyncResult)
        Dim newConnection As New xConnection
        Try
            Dim listener As Socket = CType(result.AsyncState, Socket)
            newConnection = New xConnection()
            newConnection.Socket = listener.EndAccept(result)
            ' Byte(Buffersize - 1) gives Buffersize elements, 1024 bytes by default, because VB
            ' array bounds name the upper index.
            newConnection.Buffer = New [Byte](Buffersize - 1) {}
            ' Fills RemoteIP from the socket's remote endpoint before ClientConnected reports it.
            newConnection.Init()
            SyncLock MyConnections
                MyConnections.Add(newConnection)
            End SyncLock
            RaiseEvent ClientConnected(newConnection.RemoteIP)

            'begin receiving the message
            newConnection.Socket.BeginReceive(newConnection.Buffer, 0, newConnection.Buffer.Length, SocketFlags.None, _
                New System.AsyncCallback(AddressOf ReceiveCallback), newConnection)
            ServerSocket.BeginAccept(New System.AsyncCallback(AddressOf Me.acceptCallback), ServerSocket)

        Catch ex As SocketException
            'connection terminated
            If newConnection.Socket IsNot Nothing Then
                newConnection.Socket.Close()
                SyncLock MyConnections
                    MyConnections.Remove(newConnection)
                End SyncLock
            End If
            ServerSocket.BeginAccept(New System.AsyncCallback(AddressOf Me.acceptCallback), ServerSocket)
        Catch ex As Exception
            If newConnection.Socket IsNot Nothing Then
                newConnection.Socket.Close()
                SyncLock MyConnections
                    MyConnections.Remove(newConnection)
                End SyncLock
            End If
            ServerSocket.BeginAccept(New System.AsyncCallback(AddressOf Me.acceptCallback), ServerSocket)
        End Try

    End Sub

    Private Sub ReceiveCallback(ByVal ar As IAsyncResult)

    End Sub
    ''' <summary>
    ''' Worker thread that sends each queued message to every connection in turn. It ends itself
    ''' once the queue or the connection list is empty.
    ''' </summary>
    Private Sub threadProcSendData()
        Do
            ' Queued messages stay queued while no client is connected.
            While Me.Workload.Count > 0 And Me.MyConnections.Count > 0
                Dim work As String = ""
                Dim DeleteIndex As Integer = -1
                If Me.Workload.TryTake(work) = True Then
                    ' Encoded once per message and reused for every socket.
                    Dim DataToSend As Byte() = System.Text.Encoding.UTF8.GetBytes(work)
                    For i = 0 To MyConnections.Count - 1
                        Try
                            Me.MyConnections(i).Socket.Send(DataToSend, SocketFlags.None)
                        Catch ex As SocketException
                            ' Only the last failing index is kept for this message, and the
                            ' remaining sockets still get the data.
                            DeleteIndex = i
                        Catch ex As Exception
                            RaiseEvent ErrorDetected("threadProcSendData: General Exception:", ex.Message)
                        End Try
                    Next
                    If DeleteIndex > -1 Then
                        Dim removedIP As String = ""
                        SyncLock MyConnections
                            Try
                                removedIP = Me.MyConnections(DeleteIndex).RemoteIP
                            Catch ex As Exception
                            End Try
                            Try
                                Me.MyConnections(DeleteIndex).Socket.Close()
                                ' RemoveAt shifts later entries down, which is why removal happens
                                ' after the send loop rather than inside it.
                                Me.MyConnections.RemoveAt(DeleteIndex)
                                Continue While
                            Catch ex As Exception
                                RaiseEvent ErrorDetected("threadProcSendData: Unable to remove connection from list:", ex.Message)
                            Finally
                                ' Sits in Finally, so ClientDisconnected fires even if closing or
                                ' removal failed. removedIP stays empty if reading it failed.
                                RaiseEvent ClientDisconnected(removedIP)
                            End Try
                        End SyncLock
                    End If

                Else
                    ' TryTake found nothing, so the worker waits 20 ms before checking again.
                    Threading.Thread.Sleep(20)
                End If

            End While
            ' Rechecks under sendLock. If SendDataToAll queued a message after the inner loop
            ' ended, the counts are no longer zero and the worker loops again instead of exiting.
            SyncLock sendLock
                If Me.Workload.Count = 0 OrElse Me.MyConnections.Count = 0 Then
                    ' Clearing the field under the lock tells the next SendDataToAll call to start
                    ' a fresh worker.
                    threadSendData = Nothing
                    Exit Do
                End If
            End SyncLock
        Loop
    End Sub
    ''' <summary>
    ''' Serializes the update to JSON and resets KeepAlivecounter, so keepalives go out only after
    ''' 50 ticks without an update. The String overload alone does not reset the counter.
    ''' </summary>
    Public Sub SendDataToAll(ByVal csMessage As StreamUpdateContestantObject)
        Dim json As String = JsonConvert.SerializeObject(csMessage)
        Me.SendDataToAll(json)
        KeepAlivecounter = 50
    End Sub
    ''' <summary>
    ''' Drops the message when no client is connected. Otherwise it appends a line feed as the
    ''' message delimiter and queues the message.
    ''' </summary>
    Public Sub SendDataToAll(ByVal sMessage As String)
        If Me.MyConnections.Count > 0 Then

            If Me.Workload.TryAdd(sMessage & vbLf) Then


                ' Starts a worker when none exists or the previous one has finished. A live worker
                ' picks up the new item on its own.
                SyncLock sendLock
                    If threadSendData IsNot Nothing Then
                        If threadSendData.IsAlive = False Then
                            Try
                                threadSendData = Nothing
                            Catch ex As Exception
                                RaiseEvent ErrorDetected("SendDataToAll: Unable to dispose of worker thread:", ex.Message)
                            End Try
                            Try
                                threadSendData = New Threading.Thread(AddressOf threadProcSendData)
                                threadSendData.Start()
                            Catch ex As Exception
                                RaiseEvent ErrorDetected("SendDataToAll: Cannot start workthread:", ex.Message)
                            End Try
                        End If
                    Else
                        Try
                            threadSendData = New Threading.Thread(AddressOf threadProcSendData)
                            threadSendData.Start()
                        Catch ex As Exception
                            RaiseEvent ErrorDetected("SendDataToAll: Cannot start workthread:", ex.Message)
                        End Try

                    End If
                End SyncLock

            Else
                RaiseEvent ErrorDetected("SendDataToAll: Unable to take item from queueue:", "")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread every 100 ms. For example, starting from 50, the 50th tick
    ''' brings the counter to 0, resets it to 50 and sends a GuarddogObject as JSON to all clients.
    ''' </summary>
    Private Sub OnTimer(ByVal state As [Object])
        KeepAlivecounter -= 1
        If KeepAlivecounter <= 0 Then
            KeepAlivecounter = 50
            If DoneOnce = False Then
                DoneOnce = True
                RaiseEvent ServerUp()
            End If
            Dim g As New GuarddogObject
            Dim json As String = JsonConvert.SerializeObject(g)
            Me.SendDataToAll(json)
        End If
    End Sub

    Public Sub New()
        Me.TimerDelegate = New TimerCallback(AddressOf OnTimer)
        ' The first tick comes after 1000 ms and then one every 100 ms, from construction onward
        ' and regardless of whether StartServer has run.
        Me.tmrRun = New Threading.Timer(Me.TimerDelegate, Nothing, 1000, 100)


    End Sub

End Class
''' <summary>
''' Per-client state: the accepted socket, its receive buffer and the remote address as text.
''' </summary>
Public Class xConnection
    Public Buffer As Byte()
    Public Socket As System.Net.Sockets.Socket
    Public Property RemoteIP As String = ""

    ''' <summary>
    ''' Leaves RemoteIP as an empty string if the remote endpoint cannot be read.
    ''' </summary>
    Sub Init()
        Try
            Dim endPoint As System.Net.IPEndPoint
            endPoint = CType(Me.Socket.RemoteEndPoint, System.Net.IPEndPoint)
            Me.RemoteIP = endPoint.Address.ToString()
        Catch ex As Exception

        End Try
    End Sub
    Public Sub New()

    End Sub


End Class

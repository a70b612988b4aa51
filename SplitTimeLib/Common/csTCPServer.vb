Imports System.Net
Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' Socket-number-keyed TCP server used by the GALMEREX servers of SplitTimeLib and DalleNix.
''' Every accepted connection gets a number; data and state are reported through events that
''' are raised on thread-pool threads. Text is sent and received as UTF-8.
''' </summary>
Public Class csTCPServer

    ''' <summary>
    ''' Raised once per completed receive with only the bytes of that receive decoded, so one call
    ''' can carry part of a message or several joined messages.
    ''' </summary>
    Public Event IncomingData(ByVal Socks As Integer, ByRef strData As String)
    Public Event Connected(ByVal Socks As Integer, ByVal Remote As String)
    Public Event Disconnected(ByVal Socks As Integer)
    Public Event ConnectionError(ByVal Socks As Integer, ByVal Message As String)
    Public Event ConnectionRefused(ByVal Message As String)
    Public Event DisconnectError(ByVal Socks As Integer, ByVal Message As String)
    Public Event IncomingDataError(ByVal Socks As Integer, ByVal Message As String)
    Public Event ListenError(ByVal Message As String)
    Public Event SendDataError(ByVal Socks As Integer, ByVal Message As String)
    Public Event DataSend(ByVal Socks As Integer, ByVal Message As String)

    ''' <summary>
    ''' Size of each connection's receive buffer, so a single IncomingData string comes from at most
    ''' 4096 bytes.
    ''' </summary>
    Private Const BYTES_TO_READ As Integer = 4096

    Private Listener As Socket
    Private IsListening As Boolean = False
    ''' <summary>
    ''' Numbers start at 1 and only grow, so a number is not handed out again after its connection
    ''' closes.
    ''' </summary>
    Private LastSocket As Integer = 0
    ''' <summary>
    ''' Accept callbacks, receive callbacks and callers all touch this map from different threads,
    ''' so every access goes through SyncLock Clients.
    ''' </summary>
    Private Clients As New Dictionary(Of Integer, Socket)

    ''' <summary>
    ''' Starts listening on the port. LocalAddress is the address to bind to; Nothing binds every
    ''' address. Errors are raised as ListenError.
    ''' </summary>
    Public Sub Listen(ByVal Backlog As Integer, ByVal Port As Integer, Optional ByVal LocalAddress As String = Nothing)
        Try
            Dim bindAddress As IPAddress = IPAddress.Any
            ' Nothing or "" binds IPAddress.Any; text that is not an address makes Parse throw,
            ' which ends up as ListenError.
            If LocalAddress IsNot Nothing AndAlso LocalAddress <> "" Then bindAddress = IPAddress.Parse(LocalAddress)
            Listener = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            ' ReuseAddress lets the port be bound again right after stopListen, while old
            ' connections on it are still closing.
            Listener.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            Listener.Bind(New IPEndPoint(bindAddress, Port))
            Listener.Listen(Backlog)
            IsListening = True
            ' The listener is passed as state so OnAccept can tell whether its callback belongs to
            ' the current Listener or to one already closed or replaced.
            Listener.BeginAccept(AddressOf OnAccept, Listener)
        Catch ex As Exception
            IsListening = False
            RaiseEvent ListenError(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Stops accepting connections; with DisconnectClients the open connections are closed too.
    ''' </summary>
    Public Sub stopListen(ByVal DisconnectClients As Boolean)
        ' Cleared before Close, so the pending accept callback that fails on the closed listener
        ' neither reports ConnectionRefused nor accepts again.
        IsListening = False
        Try
            If Listener IsNot Nothing Then Listener.Close()
        Catch ex As Exception
            RaiseEvent ListenError(ex.Message)
        End Try
        If DisconnectClients Then
            ' SocketNumbers returns a copy, so Disconnect can remove entries while this loop runs.
            For Each Socks As Integer In SocketNumbers()
                Disconnect(Socks)
            Next
        End If
    End Sub

    Public Sub Send(ByVal Socks As Integer, ByVal strData As String)
        Dim sock As Socket = GetSocket(Socks)
        If sock Is Nothing Then
            RaiseEvent SendDataError(Socks, "Unknown socket.")
            Exit Sub
        End If
        Try
            Dim data() As Byte = Encoding.UTF8.GetBytes(strData)
            ' Locking the socket keeps two concurrent Send calls on one connection from
            ' interleaving their bytes.
            SyncLock sock
                sock.Send(data)
            End SyncLock
            RaiseEvent DataSend(Socks, strData)
        Catch ex As Exception
            RaiseEvent SendDataError(Socks, ex.Message)
        End Try
    End Sub

    Public Sub SendAll(ByVal strData As String)
        ' A failure on one connection only raises SendDataError for it; the loop goes on to the
        ' rest.
        For Each Socks As Integer In SocketNumbers()
            Send(Socks, strData)
        Next
    End Sub

    Public Sub Disconnect(ByVal Socks As Integer)
        Dim sock As Socket = Nothing
        SyncLock Clients
            ' Taking the socket out under the lock means only the first caller for a number gets
            ' it; later calls, such as a receive callback after a manual disconnect, leave at the
            ' Nothing check without raising events.
            If Clients.TryGetValue(Socks, sock) Then Clients.Remove(Socks)
        End SyncLock
        If sock Is Nothing Then Exit Sub
        Try
            Try
                ' Shutdown on a connection the peer already reset throws SocketException; it is
                ' ignored so Close still runs.
                sock.Shutdown(SocketShutdown.Both)
            Catch ex As SocketException
            End Try
            sock.Close()
        Catch ex As Exception
            RaiseEvent DisconnectError(Socks, ex.Message)
        End Try
        ' Raised even when Close failed, after DisconnectError.
        RaiseEvent Disconnected(Socks)
    End Sub

    Private Function SocketNumbers() As List(Of Integer)
        SyncLock Clients
            Return New List(Of Integer)(Clients.Keys)
        End SyncLock
    End Function

    Private Function GetSocket(ByVal Socks As Integer) As Socket
        Dim sock As Socket = Nothing
        SyncLock Clients
            Clients.TryGetValue(Socks, sock)
        End SyncLock
        Return sock
    End Function

    Private Sub OnAccept(ByVal ar As IAsyncResult)
        Dim lst As Socket = CType(ar.AsyncState, Socket)
        Dim sock As Socket = Nothing
        Try
            ' After Listener.Close, EndAccept throws and sock stays Nothing.
            sock = lst.EndAccept(ar)
        Catch ex As Exception
            If IsListening AndAlso lst Is Listener Then RaiseEvent ConnectionRefused(ex.Message)
        End Try

        ' Accepting is re-armed before the new connection is handled, so further clients are taken
        ' while Connected handlers run; a listener that was stopped or replaced closes its new
        ' socket instead.
        If IsListening AndAlso lst Is Listener Then
            Try
                lst.BeginAccept(AddressOf OnAccept, lst)
            Catch ex As Exception
                RaiseEvent ListenError(ex.Message)
            End Try
        ElseIf sock IsNot Nothing Then
            sock.Close()
            Exit Sub
        End If
        If sock Is Nothing Then Exit Sub

        Dim Socks As Integer
        SyncLock Clients
            ' Numbering and registering happen under one lock, so two accepts never share a
            ' number: after three connections LastSocket is 3 and the next gets 4.
            LastSocket += 1
            Socks = LastSocket
            Clients.Add(Socks, sock)
        End SyncLock

        Dim Remote As String = ""
        Try
            ' RemoteEndPoint can throw if the peer is already gone; Remote then stays "".
            Remote = CType(sock.RemoteEndPoint, IPEndPoint).Address.ToString
        Catch ex As Exception
        End Try
        RaiseEvent Connected(Socks, Remote)
        ' Each connection gets its own buffer, reused for all of its receives.
        BeginReceive(Socks, sock, New Byte(BYTES_TO_READ - 1) {})
    End Sub

    Private Sub BeginReceive(ByVal Socks As Integer, ByVal sock As Socket, ByVal buffer() As Byte)
        Try
            ' The lambda carries the number, socket and buffer, so the callback needs no lookup; a
            ' socket closed in the meantime makes BeginReceive throw here.
            sock.BeginReceive(buffer, 0, buffer.Length, SocketFlags.None, Sub(ar) OnReceive(ar, Socks, sock, buffer), Nothing)
        Catch ex As Exception
            ClientLost(Socks, ex.Message)
        End Try
    End Sub

    Private Sub OnReceive(ByVal ar As IAsyncResult, ByVal Socks As Integer, ByVal sock As Socket, ByVal buffer() As Byte)
        Dim rc As Integer
        Try
            ' EndReceive throws both when Disconnect closed the socket and when the peer reset it;
            ' ClientLost tells the two apart.
            rc = sock.EndReceive(ar)
        Catch ex As Exception
            ClientLost(Socks, ex.Message)
            Exit Sub
        End Try

        If rc = 0 Then
            ' The peer closed the connection.
            Disconnect(Socks)
            Exit Sub
        End If

        Try
            ' Each receive is decoded on its own, with nothing carried over to the next chunk.
            Dim strData As String = Encoding.UTF8.GetString(buffer, 0, rc)
            ' Handlers run on this callback's thread and the next read starts only after they
            ' return, so a slow handler delays reading this connection.
            RaiseEvent IncomingData(Socks, strData)
        Catch ex As Exception
            RaiseEvent IncomingDataError(Socks, ex.Message)
        End Try

        BeginReceive(Socks, sock, buffer)
    End Sub

    Private Sub ClientLost(ByVal Socks As Integer, ByVal Message As String)
        ' A socket that Disconnect already removed is not reported again.
        If GetSocket(Socks) Is Nothing Then Exit Sub
        ' ConnectionError comes first; Disconnect then raises Disconnected.
        RaiseEvent ConnectionError(Socks, Message)
        Disconnect(Socks)
    End Sub

End Class

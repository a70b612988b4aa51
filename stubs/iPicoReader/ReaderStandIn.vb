' Stand-in for an iPico RFID reader, which cannot be had here. Listens on 127.0.0.1 only.
' Data port: every connected client gets the reader's lines, each ended by CRLF:
'   chip read, 36 chars: "aa" + reader id (2) + tag hex (12, chars 5-16) + "0101" + YYMMDDhhmmss + hundredths as
'   2 hex (chars 21-34) + 2-hex checksum of chars 3-34;
'   start signal, 30 chars: "ab" + reader id + "0000" + YYMMDD + "00" + hhmmss + hundredths hex + "00" + "0000".
' Control port (9999 by default, 0 = none): one CRLF command per line, as DalleNix's vmConnectoriPico sends:
'   getdate                 -> "ab" + reader id + "02 " + "MMM dd HH:mm:ss UTC yyyy" (the reader clock)
'   setdate.YYMMDDhh:mm:ss  -> sets the reader clock, answers with the new date as getdate does
'   clear_history           -> empties the stored lines, answers "history_cleared"
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class ReaderStandIn
    Implements IDisposable

    Private ReadOnly DataListener As TcpListener
    Private ReadOnly ControlListener As TcpListener
    Private ReadOnly DataClients As New List(Of TcpClient)
    Private ReadOnly _History As New List(Of String)
    Private ClockOffset As TimeSpan = TimeSpan.Zero
    Private Running As Boolean

    Public Property ReaderId As String = "00"

    Public Sub New(ByVal DataPort As Integer, Optional ByVal ControlPort As Integer = 9999)
        DataListener = New TcpListener(IPAddress.Loopback, DataPort)
        If ControlPort <> 0 Then ControlListener = New TcpListener(IPAddress.Loopback, ControlPort)
    End Sub

    Public ReadOnly Property DataPort As Integer
        Get
            Return CType(DataListener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>Lines sent since the last clear_history.</summary>
    Public ReadOnly Property History As List(Of String)
        Get
            SyncLock _History
                Return New List(Of String)(_History)
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property ClientCount As Integer
        Get
            SyncLock DataClients
                Return DataClients.Count
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property ReaderTime As Date
        Get
            Return Now + ClockOffset
        End Get
    End Property

    Public Sub Start()
        Running = True
        DataListener.Start()
        StartThread(AddressOf AcceptData)
        If ControlListener IsNot Nothing Then
            ControlListener.Start()
            StartThread(AddressOf AcceptControl)
        End If
    End Sub

    Public Sub [Stop]()
        Running = False
        DataListener.Stop()
        If ControlListener IsNot Nothing Then ControlListener.Stop()
        SyncLock DataClients
            For Each c As TcpClient In DataClients
                c.Close()
            Next
            DataClients.Clear()
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

    ''' <summary>Waits until at least Count data clients are connected.</summary>
    Public Function WaitForClients(ByVal Count As Integer, ByVal TimeoutMs As Integer) As Boolean
        Dim until As Date = Now.AddMilliseconds(TimeoutMs)
        Do While ClientCount < Count
            If Now > until Then Return False
            Thread.Sleep(20)
        Loop
        Return True
    End Function

    ''' <summary>Sends a chip read of the tag at the reader clock's time; returns the line.</summary>
    Public Function ChipRead(ByVal TagHex As String) As String
        Dim t As Date = ReaderTime
        Dim body As String = ReaderId & TagHex.PadLeft(12, "0"c).Substring(0, 12) & "0101" & t.ToString("yyMMddHHmmss", CultureInfo.InvariantCulture) & (t.Millisecond \ 10).ToString("x2")
        Dim line As String = "aa" & body & Checksum(body)
        SendLine(line)
        Return line
    End Function

    ''' <summary>Sends a start signal at the reader clock's time; returns the line.</summary>
    Public Function StartSignal() As String
        Dim t As Date = ReaderTime
        Dim line As String = "ab" & ReaderId & "0000" & t.ToString("yyMMdd", CultureInfo.InvariantCulture) & "00" & t.ToString("HHmmss", CultureInfo.InvariantCulture) & (t.Millisecond \ 10).ToString("x2") & "00" & "0000"
        SendLine(line)
        Return line
    End Function

    ''' <summary>Sends a line as is (CRLF added) to every data client.</summary>
    Public Sub SendLine(ByVal Line As String)
        SyncLock _History
            _History.Add(Line)
        End SyncLock
        Dim data() As Byte = Encoding.ASCII.GetBytes(Line & vbCrLf)
        SyncLock DataClients
            For Each c As TcpClient In DataClients.ToArray
                Try
                    c.GetStream.Write(data, 0, data.Length)
                Catch ex As Exception
                    c.Close()
                    DataClients.Remove(c)
                End Try
            Next
        End SyncLock
    End Sub

    ''' <summary>Answers one control command (without CRLF).</summary>
    Public Function AnswerControl(ByVal Command As String) As String
        Dim cmd As String = Command.Trim
        If cmd.ToLower = "getdate" Then Return DateReply()
        If cmd.ToLower.StartsWith("setdate.") Then
            Dim newTime As Date
            If Date.TryParseExact(cmd.Substring(8), "yyMMddHH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, newTime) Then
                ClockOffset = newTime - Now
                Return DateReply()
            End If
            Return "error_bad_date"
        End If
        If cmd.ToLower = "clear_history" Then
            SyncLock _History
                _History.Clear()
            End SyncLock
            Return "history_cleared"
        End If
        Return "error_unknown_command"
    End Function

    Private Function DateReply() As String
        Return "ab" & ReaderId & "02 " & ReaderTime.ToString("MMM dd HH:mm:ss 'UTC' yyyy", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Checksum(ByVal Body As String) As String
        Dim sum As Integer = 0
        For Each ch As Char In Body
            sum += AscW(ch)
        Next
        Return (sum And &HFF).ToString("x2")
    End Function

    Private Sub StartThread(ByVal Work As ThreadStart)
        Dim th As New Thread(Work)
        th.IsBackground = True
        th.Start()
    End Sub

    Private Sub AcceptData()
        Do While Running
            Try
                Dim c As TcpClient = DataListener.AcceptTcpClient
                SyncLock DataClients
                    DataClients.Add(c)
                End SyncLock
            Catch ex As Exception
                Exit Do
            End Try
        Loop
    End Sub

    Private Sub AcceptControl()
        Do While Running
            Try
                Dim c As TcpClient = ControlListener.AcceptTcpClient
                StartThread(Sub() ServeControl(c))
            Catch ex As Exception
                Exit Do
            End Try
        Loop
    End Sub

    Private Sub ServeControl(ByVal c As TcpClient)
        Try
            Using c
                Dim reader As New IO.StreamReader(c.GetStream, Encoding.ASCII)
                Dim stream As NetworkStream = c.GetStream
                Do
                    Dim line As String = reader.ReadLine
                    If line Is Nothing Then Exit Do
                    If line.Trim = "" Then Continue Do
                    Dim reply() As Byte = Encoding.ASCII.GetBytes(AnswerControl(line) & vbCrLf)
                    stream.Write(reply, 0, reply.Length)
                Loop
            End Using
        Catch ex As Exception
        End Try
    End Sub

End Class

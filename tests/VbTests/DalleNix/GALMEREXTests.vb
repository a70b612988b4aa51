Imports DalleNix.Common
Imports DalleNix.GALMEREXServer

Namespace DalleNixTests
    ''' <summary>
    ''' The display protocol as far as it runs here: vmGALMEREXServer and GALMEREXClient pass every
    ''' step through Dispatcher.Invoke, which Mono's WindowsBase does not implement, so the
    ''' loopback run itself is checked by reading.
    ''' </summary>
    Public Class GALMEREXTests

        <Theory>
        <InlineData("*#%STARTSYNC#Nodata%*#", GALMEREXCommandType.StartSync, "")>
        <InlineData("*#%ENDSYNC#Nodata%*#", GALMEREXCommandType.EndSync, "")>
        <InlineData("*#%REMOVERUNNINGTIME#10K%*#", GALMEREXCommandType.RemoveClock, "")>
        <InlineData("*#%SYNCSTART#Nodata%*#", GALMEREXCommandType.TimeSync, "Unknown command")>
        Public Sub ServerFramesParse(ByVal frame As String, ByVal cmd As GALMEREXCommandType, ByVal err As String)
            Dim m As New mServerMessage(3, frame)
            Assert.Equal(cmd, m.GALMEREXCommand)
            Assert.Equal(err, m.ErrorMsg)
        End Sub

        <Fact>
        Public Sub FrameAfterLineBreakKeepsPayload()
            Assert.Equal("10K", New mServerMessage(3, vbCrLf & "*#%REMOVERUNNINGTIME#10K%*#").Payload)
        End Sub

        <Fact>
        Public Sub ClockFromNameAndOffsetRuns()
            ' SETRUNNINGTIME / ADDRUNNINGTIME payload "10K;-600000000": started a minute ago
            Dim c As New mClockObject("10K", -TimeSpan.FromMinutes(1).Ticks)
            Assert.Equal("10K", c.ClockName)
            Assert.True(c.isRunning)
            Assert.Equal("01:00", c.DisplayTime)
            Assert.Equal("1d 0:01:00", New mClockObject("10K", -TimeSpan.FromMinutes(24 * 60 + 1).Ticks).DisplayTime)
        End Sub

        ''' <summary>
        ''' The client's read callback hands each socket chunk to FixBuffers; chunks are split at "|".
        ''' The client is made without its constructor (which needs a WPF dispatcher), so no worker
        ''' starts and the queued frames stay in RecieveBuffer.
        ''' </summary>
        <Theory>
        <InlineData("*#%REMOVEDISTANCE#1|0|K%*#")>
        <InlineData("*#%REMOVEDISTANCE#10K%*|#")>
        Public Sub FrameOverSeveralReadsIsQueuedWhole(ByVal chunks As String)
            Dim c = DirectCast(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(DalleNix.GALMEREXClient.GALMEREXClient)), DalleNix.GALMEREXClient.GALMEREXClient)
            c.RecieveBuffer = New List(Of String)
            For Each chunk In chunks.Split("|"c)
                c.GetType().GetMethod("FixBuffers", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, {chunk})
            Next
            Assert.Equal({"*#%REMOVEDISTANCE#10K%*#"}, c.RecieveBuffer)
        End Sub

        ''' <summary>
        ''' The server sends a frame in two writes cut inside the two UTF-8 bytes of an e-diaeresis,
        ''' then closes gracefully, so the client's last read completes with zero bytes. The client
        ''' is made as above and its fields set as Connect leaves them.
        ''' </summary>
        <Fact>
        Public Sub SplitCharacterReadWholeAndServerCloseDisconnects()
            Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            listener.Start()
            Dim t = GetType(DalleNix.GALMEREXClient.GALMEREXClient)
            Dim c = DirectCast(Runtime.Serialization.FormatterServices.GetUninitializedObject(t), DalleNix.GALMEREXClient.GALMEREXClient)
            Dim bf = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
            Dim tcp As New Net.Sockets.TcpClient("127.0.0.1", DirectCast(listener.LocalEndpoint, Net.IPEndPoint).Port)
            t.GetField("client", bf).SetValue(c, tcp)
            t.GetField("_ServerState", bf).SetValue(c, DalleNix.GALMEREXClient.ConnectionState.Connected)
            t.GetField("_IPAddressesList", bf).SetValue(c, New ObjectModel.ObservableCollection(Of mIPAdresObject))
            t.GetField("ReadDecoder", bf).SetValue(c, Text.Encoding.UTF8.GetDecoder())
            c.RecieveBuffer = New List(Of String)
            Dim buf(1024) As Byte
            t.GetField("myreadBuffer", bf).SetValue(c, buf)
            tcp.GetStream().BeginRead(buf, 0, 1024, DirectCast([Delegate].CreateDelegate(GetType(AsyncCallback), c, t.GetMethod("doRead", bf)), AsyncCallback), Nothing)
            Dim sent = "*#%REMOVEDISTANCE#Zo" & ChrW(&HEB) & "%*#"
            Dim frame = Text.Encoding.UTF8.GetBytes(sent)
            Using srv = listener.AcceptTcpClient()
                srv.GetStream().Write(frame, 0, 21)
                Threading.Thread.Sleep(300)
                srv.GetStream().Write(frame, 21, frame.Length - 21)
                Threading.Thread.Sleep(300)
            End Using
            listener.Stop()
            Dim sw = Stopwatch.StartNew()
            While c.ServerState <> DalleNix.GALMEREXClient.ConnectionState.Disconnected And sw.ElapsedMilliseconds < 5000
                Threading.Thread.Sleep(25)
            End While
            Assert.Equal(DalleNix.GALMEREXClient.ConnectionState.Disconnected, c.ServerState)
            Assert.Equal({sent}, c.RecieveBuffer)
        End Sub
    End Class
End Namespace

Imports SplitTimeLib
Imports SplitTimeLib.GALMEREXClient
Imports SplitTimeLib.GALMEREXServer

Namespace SplitTimeLibTests
    ''' <summary>
    ''' The relay server on its own ports (21000 display clients, 21001 feed) with the simple
    ''' display client, on loopback.
    ''' </summary>
    Public Class GALMEREXTests

        ''' <summary>
        ''' The server holds contestants 7 and 12. A full sync should arrive as a start event, then
        ''' each contestant in the order added, then an end event.
        ''' </summary>
        <Fact>
        Public Sub ClientSyncsQueriesAndFollowsMode()
            Dim server As New Global.SplitTimeLib.GALMEREXServer.GALMEREXServer
            Dim connected As New ManualResetEventSlim(False)
            ' The server announces a connection through InformationalMessage. Waiting on it means
            ' the requests below go to a client the server has already registered.
            AddHandler server.InformationalMessage, Sub(m) If m.StartsWith("Client [") AndAlso m.EndsWith("connected.") Then connected.Set()
            server.StartServers()
            server.iWisUpdateContestant(New Contestant With {.Startnumber = 7, .Tag = "0580ABCD0007", .LastName = "Lee"})
            server.iWisUpdateContestant(New Contestant With {.Startnumber = 12, .Tag = "0580ABCD0012", .LastName = "Ng"})

            Dim client As New GALMEREXSimpleClient
            Dim events As New List(Of String)
            AddHandler client.COMMSyncStart, Sub() events.Add("start")
            AddHandler client.COMMSyncEnd, Sub() events.Add("end")
            AddHandler client.COMMUpdateContestant, Sub(c) events.Add(c.Startnumber & " " & c.LastName)
            AddHandler client.COMMSetMode, Sub(m) events.Add(m.ToString)
            Try
                client.Connect("127.0.0.1")
                Assert.True(connected.Wait(5000))

                client.RequestFullSync()
                Assert.True(UiThread.WaitFor(Function() events.Contains("end")))
                ' The order is checked as well as the contents, so the sync must keep the order in
                ' which contestants were added.
                Assert.Equal({"start", "7 Lee", "12 Ng", "end"}, events)

                events.Clear()
                ' A query by tag should return only the contestant with that tag, so exactly one
                ' event is expected.
                client.RequestContInfo("0580ABCD0012")
                Assert.True(UiThread.WaitFor(Function() events.Count = 1))
                Assert.Equal("12 Ng", events(0))

                ' A mode change is pushed to the client without any request and arrives as the
                ' second event.
                server.SetMode(ScoreboardState.StateLive)
                Assert.True(UiThread.WaitFor(Function() events.Count = 2))
                Assert.Equal("StateLive", events(1))
            Finally
                server.StopClientserver()
                server.StopiWisserver()
            End Try
            ' Stopping both servers should close the connection from the server side, and the
            ' client should then report itself Disconnected.
            Assert.True(UiThread.WaitFor(Function() client.ServerState = ConnectionState.Disconnected))
        End Sub

        ''' <summary>
        ''' The server is stopped and started again before any client connects. A successful connect
        ''' then shows that the stop released the ports.
        ''' </summary>
        <Fact>
        Public Sub ServerStartsAgainAfterStop()
            Dim server As New Global.SplitTimeLib.GALMEREXServer.GALMEREXServer
            Dim connected As New ManualResetEventSlim(False)
            AddHandler server.InformationalMessage, Sub(m) If m.EndsWith(", connected.") Then connected.Set()
            server.StartServers()
            server.StopClientserver()
            server.StopiWisserver()
            server.StartServers()
            Dim client As New GALMEREXSimpleClient
            Try
                client.Connect("127.0.0.1")
                Assert.True(connected.Wait(5000))
            Finally
                server.StopClientserver()
                server.StopiWisserver()
            End Try
            Assert.True(UiThread.WaitFor(Function() client.ServerState = ConnectionState.Disconnected))
        End Sub

        <Fact>
        Public Sub ClientJoinsLongFrameAndStartsClockInLocalTicks()
            Dim server As New Global.SplitTimeLib.GALMEREXServer.GALMEREXServer
            Dim connected As New ManualResetEventSlim(False)
            AddHandler server.InformationalMessage, Sub(m) If m.EndsWith(", connected.") Then connected.Set()
            server.StartServers()
            ' TimeDiff is the offset from the server's clock to this one. Start times that arrive
            ' in RunningTimeOn are shifted by it into local ticks.
            Dim client As New GALMEREXSimpleClient
            ' The server clock runs an hour ahead of this one.
            client.TimeDiff = TimeSpan.FromHours(1).Ticks
            ' The two bytes of the accented letter are bytes 1024 and 1025 of the frame, one in each
            ' of the first two reads.
            Dim name As String = New String("x"c, 998) & ChrW(&HE9) & New String("x"c, 2001)
            Dim names As New List(Of String)
            Dim starts As New List(Of Long)
            AddHandler client.COMMUpdateContestant, Sub(c) names.Add(c.LastName)
            AddHandler client.RunningTimeOn, Sub(d, t) starts.Add(t)
            Try
                client.Connect("127.0.0.1")
                Assert.True(connected.Wait(5000))
                ' Over two reads long, so a middle read holds neither marker.
                server.iWisUpdateContestant(New Contestant With {.Startnumber = 9, .LastName = name})
                Dim start As New Date(2024, 5, 1, 10, 0, 0)
                server.SetRunningTime("10K", start)
                Assert.True(UiThread.WaitFor(Function() starts.Count = 1))
                ' Trace: the server's start of 10:00, minus the one-hour TimeDiff, arrives as the
                ' ticks of 09:00.
                Assert.Equal(start.AddHours(-1).Ticks, starts(0))
                ' The name must come back intact, accented letter included, even though its two
                ' bytes arrive in different reads.
                Assert.Equal({name}, names)
            Finally
                server.StopClientserver()
                server.StopiWisserver()
            End Try
        End Sub

        <Fact>
        Public Sub ClientKeepsResetErrorAndServerLockedLog()
            ' A reset connection is kept in ErrorMessage and the client ends Disconnected.
            Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 21000)
            listener.Start()
            Dim client As New GALMEREXSimpleClient
            Try
                client.Connect("127.0.0.1")
                Dim peer = listener.AcceptSocket()
                ' With linger on and a zero timeout, Close sends a reset rather than a normal
                ' shutdown, which is the case the client must record.
                peer.LingerState = New Net.Sockets.LingerOption(True, 0)
                peer.Close()
                Assert.True(UiThread.WaitFor(Function() client.ServerState = ConnectionState.Disconnected))
                Assert.NotEqual("", client.ErrorMessage)
            Finally
                listener.Stop()
            End Try

            ' A locked log is raised as ErrorDetected, not passed to LogError to be logged again
            ' until the stack overflows.
            Dim server As New Global.SplitTimeLib.GALMEREXServer.GALMEREXServer
            Dim errors As New List(Of String)
            AddHandler server.ErrorDetected, Sub(m) errors.Add(m)
            ' Holding the log file with FileShare.None makes the server's attempt to save its log
            ' fail while it starts and stops.
            Using lock As New IO.FileStream(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\GALMEREXServer\GALMEREXLog.txt", IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.None)
                server.StartServers()
                server.StopClientserver()
                server.StopiWisserver()
            End Using
            ' The first error raised must be the log-save failure.
            Assert.Contains("Error saving logfile.", errors(0))
        End Sub

        <Fact>
        Public Sub SyncStringReadsBack()
            Dim c As New Contestant With {.Startnumber = 7, .LastName = "Lee"}
            c.LapTimes.AddRange({"1:00", "2:05"})
            ' A frame after a line break parses as the frame alone.
            Dim cmd As New CommandObject(vbCrLf & c.ToSyncString)
            ' Rebuilding the frame from header, command, "#", payload and footer must give back
            ' the original sync string, so nothing from the leading line break ends up in Command
            ' or Payload.
            Assert.Equal(c.ToSyncString, CommandObject.CommandHeader & cmd.Command & "#" & cmd.Payload & CommandObject.CommandFooter)
            Assert.Equal({"1:00", "2:05"}, New Contestant(cmd.Payload).LapTimes)
            ' A contestant without lap times must read back with an empty LapTimes list.
            Assert.Empty(New Contestant(New CommandObject(New Contestant().ToSyncString).Payload).LapTimes)
        End Sub

    End Class
End Namespace

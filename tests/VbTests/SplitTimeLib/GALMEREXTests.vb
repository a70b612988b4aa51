Imports SplitTimeLib
Imports SplitTimeLib.GALMEREXClient
Imports SplitTimeLib.GALMEREXServer

Namespace SplitTimeLibTests
    ''' <summary>
    ''' The relay server on its own ports (21000 display clients, 21001 feed) with the simple
    ''' display client, on loopback.
    ''' </summary>
    Public Class GALMEREXTests

        <Fact>
        Public Sub ClientSyncsQueriesAndFollowsMode()
            Dim server As New Global.SplitTimeLib.GALMEREXServer.GALMEREXServer
            Dim connected As New ManualResetEventSlim(False)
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
                Assert.Equal({"start", "7 Lee", "12 Ng", "end"}, events)

                events.Clear()
                client.RequestContInfo("0580ABCD0012")
                Assert.True(UiThread.WaitFor(Function() events.Count = 1))
                Assert.Equal("12 Ng", events(0))

                server.SetMode(ScoreboardState.StateLive)
                Assert.True(UiThread.WaitFor(Function() events.Count = 2))
                Assert.Equal("StateLive", events(1))
            Finally
                server.StopClientserver()
                server.StopiWisserver()
            End Try
            Assert.True(UiThread.WaitFor(Function() client.ServerState = ConnectionState.Disconnected))
        End Sub

    End Class
End Namespace

Imports System.Net
Imports System.Net.Sockets
Imports Newtonsoft.Json
Imports obroLor

Namespace obroLorDataTests

    ''' <summary>
    ''' The data service's JSON push: a contestant update goes through TcpServer as bgwQueue_DoWork sends it.
    ''' </summary>
    Public Class JsonServerTests

        ''' <summary>
        ''' The port is found the same way as in FreePort: bind to 0, read the port, release it,
        ''' then hand it to TcpServer.
        ''' </summary>
        <Fact>
        Public Sub UpdatedContestantReachesTcpClientAsJsonLine()
            Dim l As New TcpListener(IPAddress.Loopback, 0)
            l.Start()
            Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
            l.Stop()

            Dim server As New TcpServer With {.ServerPort = port}
            Dim connected As New ManualResetEventSlim(False)
            ' Sending starts only after ClientConnected, so SendDataToAll has this client in its
            ' list.
            AddHandler server.ClientConnected, Sub(ip) connected.Set()
            server.StartServer()

            Using client As New TcpClient()
                client.Connect("127.0.0.1", port)
                Assert.True(connected.Wait(5000))
                ' The receive timeout makes ReadLine fail after 5 s instead of blocking forever if
                ' no update arrives.
                client.ReceiveTimeout = 5000

                Dim cs As New ContestantObject With {.BibNumber = 42, .FullName = "Ann Lee", .GunResult = "1:02:03"}
                ' EventID -99 is an arbitrary marker, checked after the round trip.
                server.SendDataToAll(New StreamUpdateContestantObject(New List(Of ContestantObject) From {cs}, -99))

                Dim reader As New StreamReader(client.GetStream())
                Dim line As String
                Do
                    line = reader.ReadLine()
                Loop While line.StartsWith("{""Timestamp""")
                Dim got = JsonConvert.DeserializeObject(Of StreamUpdateContestantObject)(line)
                ' UpdateType is expected to be "ContestantUpdate" even though the test never sets
                ' it.
                Assert.Equal("ContestantUpdate", got.UpdateType)
                Assert.Equal(-99, got.EventID)
                Assert.Equal(42, got.ContestantUpdates.Single().BibNumber)
                Assert.Equal("1:02:03", got.ContestantUpdates.Single().GunResult)
            End Using
        End Sub

    End Class

End Namespace

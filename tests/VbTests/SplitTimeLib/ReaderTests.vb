Imports SplitTimeLib.Connector

Namespace SplitTimeLibTests
    Public Class ReaderTests

        ''' <summary>
        ''' The connector reads the stand-in's lines over TCP, but hands each line to the UI thread
        ''' through Dispatcher.Invoke(Action, DispatcherPriority), which Mono's WindowsBase lacks:
        ''' under Mono no ReceiveTag is raised. The lines are therefore parsed here by the same
        ''' TagObject constructor the connector uses; the hand-over is checked by reading.
        ''' </summary>
        <Fact>
        Public Sub ReaderLinesBecomeTags()
            Using ui As New UiThread, reader As New iPicoReader.ReaderStandIn(0, 0)
                reader.Start()
                Dim conn As New ConnectoriPico With {.Dispatcher = ui.Disp, .LogToFile = False}
                Try
                    conn.Connect("127.0.0.1", reader.DataPort, "Finish")
                    Assert.True(reader.WaitForClients(1, 5000))
                    Assert.True(UiThread.WaitFor(Function() conn.ReaderConnectionState = ReaderConnectionStates.Connected))

                    Dim lines = {reader.ChipRead("0580ABCD1234"), reader.StartSignal(), "aa00too short"}
                    Dim tags = lines.Select(Function(l) New TagObject(conn.TimeFormat, l)).ToList()
                    Assert.Equal("0580ABCD1234", tags(0).TagID)
                    Assert.Equal(Mid(lines(0), 21, 12), tags(0).TagTime.ToString("yyMMddHHmmss"))
                    Assert.Equal(Convert.ToInt32(Mid(lines(0), 33, 2), 16) * 10, tags(0).TagTime.Millisecond)
                    Assert.Equal("Start", tags(1).TagID)
                    Assert.Equal(Mid(lines(1), 17, 6), tags(1).TagTime.ToString("HHmmss"))
                    Assert.Equal("NotSet", tags(2).TagID)

                    reader.Stop()
                    Assert.True(UiThread.WaitFor(Function() conn.ReaderConnectionState = ReaderConnectionStates.Disconnected))

                    ' The stopped reader refuses the next connect.
                    conn.Connect("127.0.0.1", reader.DataPort, "Finish")
                    Assert.Equal(ReaderConnectionStates.ConnectionError, conn.ReaderConnectionState)
                Finally
                    conn.Disconnect()
                End Try
            End Using
        End Sub

    End Class
End Namespace

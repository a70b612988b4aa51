Imports SplitTimeLib.Comport

Namespace SplitTimeLibTests
    ''' <summary>
    ''' Mono's SerialPort cannot open a socat pty ("Inappropriate ioctl for device" when it sets
    ''' DTR/RTS), so the scanner's read path (lines of 36+ characters give characters 5-16, a
    ''' repeat is dropped) is checked by reading; here the error path of a port that can't be
    ''' opened is tested.
    ''' </summary>
    Public Class ScannerTests

        <Fact>
        Public Sub PortThatCannotOpenReportsError()
            Dim scanner As New ComportConnector
            Dim states As New List(Of ComConnState)
            AddHandler scanner.ConnectionStateChanged, Sub(s)
                                                           SyncLock states
                                                               states.Add(s)
                                                           End SyncLock
                                                       End Sub
            scanner.Connect("/dev/no-such-scanner")
            Assert.True(UiThread.WaitFor(Function() states.Contains(ComConnState.HasError) AndAlso states.Contains(ComConnState.Disconnected)))
            Assert.Equal(ComConnState.Connecting, states(0))
            Assert.False(scanner.Connected)
        End Sub

    End Class
End Namespace

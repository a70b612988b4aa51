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
    End Class
End Namespace

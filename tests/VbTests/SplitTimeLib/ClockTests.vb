Imports SplitTimeLib.RunningTime

Namespace SplitTimeLibTests
    ''' <summary>
    ''' Checks how RunningTimeObject formats the time that has passed since its start: minutes and
    ''' seconds, hours with tenths, and days.
    ''' </summary>
    Public Class ClockTests

        <Fact>
        Public Sub ClockShowsRunningTime()
            Using ui As New UiThread
                Dim clock As New RunningTimeObject("10K", Now.AddMinutes(-1).AddSeconds(-5))
                ' The list is built on the dispatcher thread, standing in for the UI thread. Once
                ' the clock is added, ClockTime is filled in without an explicit UpdateTime call,
                ' so the test polls until it is set.
                Dim list As RunningTimeList = ui.Make(Function()
                                                          Dim l As New RunningTimeList()
                                                          l.AddClock(clock)
                                                          Return l
                                                      End Function)
                Assert.True(UiThread.WaitFor(Function() clock.ClockTime IsNot Nothing))
                ' The start was 1:05 ago. The seconds digit may be 5 to 9 to allow for the delay
                ' before the first update.
                Assert.Matches("^1:0[5-9]$", clock.ClockTime)
            End Using
        End Sub

        <Fact>
        Public Sub HoursAndTenthsAreShown()
            ' With the third argument True, a start 1:01:05 ago is expected to show as "1:01:05"
            ' followed by one more digit for tenths.
            Dim clock As New RunningTimeObject("Marathon", Now.AddHours(-1).AddMinutes(-1).AddSeconds(-5), True)
            clock.UpdateTime()
            Assert.Matches("^1:01:0[5-9]\d$", clock.ClockTime)
        End Sub

        <Fact>
        Public Sub ZeroHoursShownAfterADay()
            Dim clock As New RunningTimeObject("Ultra", Now.AddDays(-1).AddMinutes(-5).AddSeconds(-5))
            clock.UpdateTime()
            ' A day plus 5:05 shows as "1d 0:05:05": the hour field appears as 0 once days are
            ' shown.
            Assert.Matches("^1d 0:05:0[5-9]$", clock.ClockTime)
        End Sub

    End Class
End Namespace

Imports Arbeidstid.Classes
Imports Xunit

''' <summary>
''' The rules in Classes/ that the pages rest on.
''' </summary>
Public Class ClassesTests

    <Fact>
    Public Sub ClockOrdersByStartAndShowsElapsedTimeOnlyOnceStopped()
        Dim nine As New Clock With {.Started = #2026-12-14 09:00#}
        Dim ten As New Clock With {.Started = #2026-12-14 10:00#}
        ' CompareTo goes by Started alone: the earlier start gives -1, the later 1, and an equal
        ' start 0.
        Assert.Equal(-1, nine.CompareTo(ten))
        Assert.Equal(1, ten.CompareTo(nine))
        Assert.Equal(0, nine.CompareTo(New Clock With {.Started = #2026-12-14 09:00#}))

        ' Without a stop there is no elapsed time, so the text is empty.
        Assert.Equal("", nine.ElapsedTime)
        nine.Stopped = #2026-12-15 11:05:30#
        ' 09:00 to 11:05:30 the next day is 26 h 5 min 30 s: the hours run past 24, and the 30
        ' seconds are dropped rather than rounded.
        Assert.Equal("26:05", nine.ElapsedTime)
    End Sub

    <Fact>
    Public Sub StopClockKeepsTheFirstStop()
        Dim clock As New Clock With {.Started = Date.Now.AddHours(-1)}
        clock.StopClock()
        Dim first = clock.Stopped
        ' The pause gives a second stop a later time, so a stop that overwrote the first would
        ' fail the last assert.
        Threading.Thread.Sleep(20)
        clock.StopClock()
        Assert.NotEqual(Date.MinValue, first)
        Assert.Equal(first, clock.Stopped)
    End Sub

    <Fact>
    Public Sub ClocksStartClockStopsTheRunningPeriodFirst()
        Dim clocks As New Clocks
        Dim first = clocks.StartClock()
        Assert.True(clocks.CurrentClockRunning)
        Dim second = clocks.StartClock()
        ' Starting while a period runs stops that period first.
        Assert.NotEqual(Date.MinValue, first.Stopped)
        Assert.Same(second, clocks.CurrentClock)
        Assert.True(clocks.CurrentClockRunning)
        Assert.Equal(2, clocks.Count)
    End Sub

    <Fact>
    Public Sub CurrentClockFallsBackToTheLastItem()
        Dim clocks As New Clocks From {New Clock With {.Started = #2026-12-14 09:00#}, New Clock With {.Started = #2026-12-15 09:00#}}
        ' Neither clock has a stop, so the last item is current and counts as running.
        Assert.Same(clocks(1), clocks.CurrentClock)
        Assert.True(clocks.CurrentClockRunning)
        Assert.Equal(String.Empty, New Clocks().CurrentStart)
    End Sub

    <Fact>
    Public Sub TextLeavesTheStopOfARunningPeriodBlank()
        Dim clocks As New Clocks From {New Clock With {.Started = #2026-12-14 09:00#}}
        ' An unset stop is Date.MinValue, year 0001, and the text must leave it out.
        Assert.DoesNotContain("0001", clocks.ToString())
    End Sub
End Class

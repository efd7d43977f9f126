/*
 * xUnit tests checking that BubbleSort orders a list ascending in place and that TsToString
 * renders a TimeSpan as zero-padded hours and minutes, with seconds only on request.
 */
using System;
using System.Collections.Generic;
using Extensions;
using Xunit;

public class ExtensionTests
{
    [Fact]
    public void BubbleSortSortsTheListInPlace()
    {
        var list = new List<int> { 5, 1, 4, 1, 3 };
        list.BubbleSort();
        Assert.Equal(new[] { 1, 1, 3, 4, 5 }, list);
    }

    [Fact]
    public void TsToStringPadsFoldsDaysIntoHoursAndAddsSecondsOnlyWhenAsked()
    {
        Assert.Equal("03:07", new TimeSpan(3, 7, 9).TsToString(false));
        // One day plus two hours must come out as 26 hours rather than wrapping to 02.
        Assert.Equal("26:05:00", new TimeSpan(1, 2, 5, 0).TsToString(true));
        Assert.Equal("12:34:56", new TimeSpan(12, 34, 56).TsToString(true));
    }
}

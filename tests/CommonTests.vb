Imports Xunit

' Mono's Windows Forms and the WCF hosts of the tests don't bear running side by side.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class CommonTests
    <Fact>
    Public Sub ToRangeHoldsValuesBetweenTheirLimits()
        ' 9000 is above the 5000 limit, so it becomes 5000.
        Assert.Equal(5000, ToRange(9000, 0, 5000))
        ' -1.5 is below 0, so it becomes 0.0.
        Assert.Equal(0.0, ToRange(-1.5, 0.0, 100.0))
        ' The Long overload leaves 42 unchanged because it lies inside 0 to 65535.
        Assert.Equal(42L, ToRange(42L, 0L, 65535L))
    End Sub

    <Fact>
    Public Sub ToFixedFormatWritesWhatSqlReads()
        Dim d = New Date(2026, 3, 4, 5, 6, 7, 89)
        ' Hours are on a 24-hour clock, and the 89 ms are padded to three digits as 089.
        Assert.Equal("2026-03-04 05:06:07.089", d.ToFixedFormat(DateFormatEnum.dfYYYYMMDDHHMMSSFFF))
        ' Called as a plain function rather than as an extension; this format drops the fraction.
        Assert.Equal("2026-03-04 05:06:07", ToFixedFormat(d, DateFormatEnum.dfYYYYMMDDHHMMSS))
    End Sub

    <Fact>
    Public Sub IsInRangeRunsOverMidnight()
        ' From 22:00 to 02:00 wraps past midnight, so 23:00 is inside and 12:00 is outside.
        Assert.True(IsInRange(TimeSpan.FromHours(23), TimeSpan.FromHours(22), TimeSpan.FromHours(2)))
        Assert.False(IsInRange(TimeSpan.FromHours(12), TimeSpan.FromHours(22), TimeSpan.FromHours(2)))
    End Sub
End Class

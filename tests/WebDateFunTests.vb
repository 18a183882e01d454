Imports System.Globalization
Imports System.Threading
Imports Xunit

Public Class WebDateFunTests

    <Fact>
    Public Sub StrToDateReadsLooseDates()
        Assert.Equal("2024/03/05", WebDateFun.StrToDate("2024-3-5"))
        ' A year below four digits is expected to get 1911 added (112 becomes 2023). Seven digits
        ' read as yyyMMdd.
        Assert.Equal("2023/03/05", WebDateFun.StrToDate("112/3/5"))
        Assert.Equal("2023/03/05", WebDateFun.StrToDate("112年3月5日"))
        Assert.Equal("2023/03/05", WebDateFun.StrToDate("1120305"))
        ' A negative second argument replaces the parsed day, so 5 becomes 9.
        Assert.Equal("2023/03/09", WebDateFun.StrToDate("1120305", -9))
        Assert.Equal("2024/03/15", WebDateFun.StrToDate("20240315"))
        Assert.Equal("2024/03/15", WebDateFun.StrToDate("2024/03/15 10:20"))
        ' With no day, the last day of the month is taken: 31 for March.
        Assert.Equal("2023/03/31", WebDateFun.StrToDate("11203"))
        ' A day past the month's end clamps to it: 31 February 2024 becomes the 29th.
        Assert.Equal("2024/02/29", WebDateFun.StrToDate("2024/02/31"))
        ' Month 14 rolls over into February of the next year.
        Assert.Equal("2024/02/01", WebDateFun.StrToDate("2023/14/01"))
        ' Digits after the eight date digits are ignored.
        Assert.Equal("2024/05/06", WebDateFun.StrToDate("202405061230"))
        Assert.Null(WebDateFun.StrToDate(""))
        ' The SQL form wraps the date in quotes and gives the word Null when empty.
        Assert.Equal("'2024/03/05'", WebDateFun.StrToDateSQL("2024.3.5"))
        Assert.Equal("Null", WebDateFun.StrToDateSQL(""))
    End Sub

    <Fact>
    Public Sub GetDateStrWritesTaiwanYears()
        ' The year is written as the Gregorian year minus 1911 (2024 gives 113). A nonzero time
        ' adds HH:mm without seconds.
        Assert.Equal("113/03/05", WebDateFun.GetDateStr(#3/5/2024#))
        Assert.Equal("113/03/05 14:30", WebDateFun.GetDateStr(#3/5/2024 2:30:15 PM#))
        ' False keeps the Gregorian year and the seconds; the third argument False drops the time.
        Assert.Equal("2024/03/05 14:30:15", WebDateFun.GetDateStr(New Date(2024, 3, 5, 14, 30, 15, 5), False))
        Assert.Equal("113/03/05", WebDateFun.GetDateStr(#3/5/2024 2:30:15 PM#, True, False))
        ' The expected result for 1900 keeps the full Gregorian year.
        Assert.Equal("1900/01/02", WebDateFun.GetDateStr(#1/2/1900#))
    End Sub

    <Fact>
    Public Sub WorkYearFromArguments()
        ' A four-digit year converts (2024 gives 113), a short one is kept, Nothing takes the
        ' second argument, and "" takes the current year.
        Assert.Equal(113, WebDateFun.GetWorkCYear("2024"))
        Assert.Equal(112, WebDateFun.GetWorkCYear("112"))
        Assert.Equal(100, WebDateFun.GetWorkCYear(Nothing, 100))
        Assert.Equal(Date.Now.Year - 1911, WebDateFun.GetWorkCYear(""))
    End Sub

    <Fact>
    Public Sub WorkMonthFromArguments()
        Assert.Equal(3, WebDateFun.GetWorkMonth("2024/03"))
        Assert.Equal(5, WebDateFun.GetWorkMonth("113/5"))
        Assert.Equal(7, WebDateFun.GetWorkMonth("7"))
        ' Text that yields no month reading falls back to the second argument.
        Assert.Equal(6, WebDateFun.GetWorkMonth("12abc", 6))
        Assert.Equal(Date.Now.Month, WebDateFun.GetWorkMonth(Nothing))
    End Sub

    <Fact>
    Public Sub SetDateTimeForamtSetsThreadPatterns()
        Dim Old As CultureInfo = Thread.CurrentThread.CurrentCulture
        Try
            Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
            ' The returned value is the previous "date;time" patterns, and only the date pattern
            ' changes here.
            Assert.Equal("M/d/yyyy;h:mm:ss tt", WebDateFun.SetDateTimeForamt("yyyy-MM-dd", Nothing))
            Assert.Equal("yyyy-MM-dd", Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern)
            Assert.Equal("yyyy-MM-dd;h:mm:ss tt", WebDateFun.SetDateTimeForamt(Nothing, Nothing))
            ' With no arguments the previous patterns are returned, and the defaults yyyy/MM/dd
            ' and HH:mm:ss are set, as 358 reports.
            Assert.Equal("yyyy-MM-dd;h:mm:ss tt", WebDateFun.SetDateTimeForamt())
            Assert.Equal("yyyy/MM/dd;HH:mm:ss", WebDateFun.SetDateTimeForamt(Nothing, Nothing))
            Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
            ' Under the invariant culture, the call is expected to move the thread to zh-TW.
            WebDateFun.SetDateTimeForamt()
            Assert.Equal("zh-TW", Thread.CurrentThread.CurrentCulture.Name)
            Assert.Equal("yyyy/MM/dd", Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern)
        Finally
            Thread.CurrentThread.CurrentCulture = Old
        End Try
    End Sub

End Class

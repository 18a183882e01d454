' Turns loosely formatted date text into normalised "yyyy/MM/dd" strings and formats dates back
' into text, using the current ASP.NET session as a fallback for a missing year or month. Years at
' or below 1911 are treated as offsets from 1911, and Gregorian years above 1911 can be reduced by
' 1911 for display. StrToDate parses digits into year, month and day, pads and clamps the result,
' and StrToDateSQL wraps it as a SQL literal. GetWorkCYear and GetWorkMonth resolve a working year
' and month through the same chain: argument, then default, then session, then today. Session_Year
' and Session_Month are shared by all of these and act as the session keys.
Imports System.Web

Public Class WebDateFun
    ''' <summary>
    ''' Session key for the fallback year. In VB an empty string compares equal to Nothing, so
    ''' setting either key to "" or Nothing turns off the session lookup everywhere.
    ''' </summary>
    Public Shared Session_Year As String = "default_Year"
    Public Shared Session_Month As String = "default_Month"
    ''' <summary>
    ''' Falls back from Year to DefYear, then to the session value, then to today. A result above
    ''' 1911 is reduced by 1911, so "2024" gives 113 and "113" stays 113. Any failure reading the
    ''' session, including having no HttpContext, is swallowed and the next fallback applies.
    ''' </summary>
    Public Shared Function GetWorkCYear(Optional ByVal Year As String = Nothing, Optional ByVal DefYear As Integer = 0) As Integer
        Dim CYear As Integer = StrFun.atoi(Year)
        If CYear <= 0 AndAlso DefYear > 0 Then CYear = DefYear
        If CYear <= 0 AndAlso Session_Year <> Nothing Then
            Try : CYear = HttpContext.Current.Session(Session_Year)
            Catch ex As Exception
            End Try
        End If

        If CYear <= 0 Then
            Return Date.Now.Year - 1911
        ElseIf CYear > 1911 Then
            Return CYear - 1911
        Else
            Return CYear
        End If
    End Function

    ''' <summary>
    ''' Resolves a month from text that may contain other characters before the number, using the
    ''' two StrFun.GetNumIdx calls to locate where parsing starts. It then falls back to DefMonth,
    ''' the session and the current month, in that order, and does not check the upper bound of 12.
    ''' </summary>
    Public Shared Function GetWorkMonth(Optional ByVal Month As String = Nothing, Optional ByVal DefMonth As Integer = 0) As Integer
        Dim n As Integer
        Dim nIdx As Integer = StrFun.GetNumIdx(Month, False, 0)

        If nIdx < 0 Then
            n = StrFun.atoi(Month)
        Else
            n = StrFun.GetNumIdx(Month, True, nIdx)
            If n >= 0 Then n = StrFun.atoi(Month.Substring(n))
        End If

        If n <= 0 AndAlso DefMonth > 0 Then n = DefMonth

        If n <= 0 AndAlso Session_Month <> Nothing Then
            Try : n = HttpContext.Current.Session(Session_Month)
            Catch ex As Exception
            End Try
        End If

        If n <= 0 Then
            Return Date.Now.Month
        Else
            Return n
        End If
    End Function

    ''' <summary>
    ''' A Day below zero forces the caller's day, as its absolute value, over any parsed day. It
    ''' also makes even an empty parDate produce a date from the session or current values. Returns
    ''' Nothing for empty input with Day &gt;= 0, for unparseable input and on any exception.
    ''' </summary>
    Public Shared Function StrToDate(ByVal parDate As String, Optional ByVal Day As Integer = 0) As String
        Dim ChkDate, b() As String
        Dim c, m, MaxDay, DefMon, ChkNum, DefYear As Integer
        Dim StrOK As String
        Try
            ' Nothing equals "" here, so null input is handled only when Day < 0.
            If parDate <> "" Or Day < 0 Then
                ChkDate = ""
                If parDate Is Nothing Then
                    parDate = ""
                Else
                    ' Date separators, including the CJK year, month and day markers, are unified
                    ' to "/" so that each part can be zero-padded separately.
                    If parDate.IndexOfAny("-.年月日".ToCharArray) >= 0 Then parDate = parDate.Replace("-", "/").Replace(".", "/").Replace("年", "/").Replace("月", "/").Replace("日", "/")
                    ' Each part is padded to two digits and joined, so "113/5/3" becomes
                    ' "1130503". A part such as "03 10:30" keeps only the text before the space,
                    ' which drops any time.
                    If parDate.IndexOf("/") > 0 Then
                        b = parDate.Split("/")
                        parDate = ""
                        For m = 0 To b.Length - 1
                            If b(m).Trim.IndexOf(" ") > 0 Then b(m) = b(m).Trim.Split(" ")(0)
                            c = b(m).Length
                            If c = 1 Then
                                parDate += "0" + b(m)
                            Else
                                parDate += b(m)
                            End If
                        Next
                    End If
                    For m = 0 To parDate.Length - 1
                        If IsNumeric(parDate(m)) Then ChkDate += parDate(m)
                    Next
                End If
                ' The number of digits decides the layout: 0-3 digits give a single month, day or
                ' year; 4-5 give MMdd, yyyy or yyyMM; 6-8 give [yy]yyMMdd or yyyyMM; 9 or more
                ' give yyyyMMdd.
                Select Case ChkDate.Length
                    Case 0, 1, 2, 3
                        ChkNum = 0
                        If ChkDate.Length > 0 Then ChkNum = ChkDate
                        ' A single number from 1 to 12 is a month. Otherwise the month comes from
                        ' the session or today, and the number is read as a day (up to 31) or as a
                        ' year.
                        If (ChkNum > 12) Or (ChkNum = 0) Then
                            If Session_Month <> Nothing AndAlso Not IsNothing(HttpContext.Current?.Session?(Session_Month)) Then
                                Try
                                    DefMon = HttpContext.Current.Session(Session_Month)
                                    If DefMon <= 0 Then DefMon = Date.Now.Month
                                Catch ex As Exception
                                    DefMon = Date.Now.Month
                                End Try
                            Else
                                DefMon = Date.Now.Month
                            End If
                            If ChkNum > 31 Then
                                ' "305" splits into month 5 and year 30, which later becomes
                                ' 1941/05. "113" is a bare year.
                                If ChkNum >= 300 Then
                                    DefMon = ChkNum Mod 10
                                    DefYear = (ChkNum - DefMon) / 10
                                Else
                                    DefYear = ChkNum
                                End If
                            Else
                                If ChkDate.Length > 0 AndAlso Day >= 0 Then Day = ChkNum

                                If Not Session_Year = Nothing AndAlso Not IsNothing(HttpContext.Current?.Session?(Session_Year)) Then
                                    Try
                                        DefYear = HttpContext.Current.Session(Session_Year)
                                        If DefYear <= 0 Then DefYear = Date.Now.Year
                                        If ChkNum <= 0 And Day = 0 Then
                                            If DefYear + 1911 < Date.Now.Year Or (DefYear + 1911 = Date.Now.Year AndAlso DefMon < Date.Now.Month) Then Day = 31
                                        End If
                                    Catch ex As Exception
                                        DefYear = Date.Now.Year
                                    End Try
                                Else
                                    DefYear = Date.Now.Year
                                End If

                            End If
                        Else
                            DefMon = ChkNum
                            If Not Session_Year = Nothing AndAlso Not IsNothing(HttpContext.Current?.Session?(Session_Year)) Then
                                Try
                                    DefYear = HttpContext.Current.Session(Session_Year)
                                    If DefYear <= 0 Then DefYear = Date.Now.Year
                                Catch ex As Exception
                                    DefYear = Date.Now.Year
                                End Try
                            Else
                                DefYear = Date.Now.Year
                            End If
                        End If
                    Case 4, 5
                        ' "0503" becomes May 3 of the session or current year, "2024" becomes a
                        ' year with the session or current month, and "11305" becomes year 113,
                        ' month 05.
                        DefYear = ChkDate.Substring(0, ChkDate.Length - 2)
                        If ChkDate.Length = 4 Then
                            If DefYear <= 12 Then
                                DefMon = DefYear
                                If Day >= 0 Then Day = ChkDate.Substring(ChkDate.Length - 2, 2)
                                If Not Session_Year = Nothing AndAlso Not IsNothing(HttpContext.Current?.Session?(Session_Year)) Then
                                    Try
                                        DefYear = HttpContext.Current.Session(Session_Year)
                                        If DefYear <= 0 Then DefYear = Date.Now.Year
                                    Catch ex As Exception
                                        DefYear = Date.Now.Year
                                    End Try
                                Else
                                    DefYear = Date.Now.Year
                                End If

                            ElseIf DefYear = 20 Or DefYear = 19 Then
                                DefYear = ChkDate
                                If Not Session_Month = Nothing AndAlso Not IsNothing(HttpContext.Current?.Session?(Session_Month)) Then
                                    Try
                                        DefMon = HttpContext.Current.Session(Session_Month)
                                        If DefMon <= 0 Then DefMon = Date.Now.Month
                                    Catch ex As Exception
                                        DefMon = Date.Now.Month
                                    End Try
                                Else
                                    DefMon = Date.Now.Month
                                End If
                            End If

                        Else
                            DefMon = ChkDate.Substring(ChkDate.Length - 2, 2)
                        End If
                    Case 6, 7, 8
                        DefYear = ChkDate.Substring(0, ChkDate.Length - 4)
                        ' "202405" becomes 2024/05. Otherwise the last four digits are MMdd, so
                        ' "1130503" becomes year 113, month 05, day 03, and "20240503" becomes
                        ' 2024/05/03.
                        If ChkDate.Length = 6 And (DefYear = 20 Or DefYear = 19) Then
                            DefYear = ChkDate.Substring(0, 4)
                            DefMon = ChkDate.Substring(ChkDate.Length - 2, 2)
                        Else
                            DefMon = ChkDate.Substring(ChkDate.Length - 4, 2)
                            If Day < 0 Then
                                Day = Day * -1
                            Else
                                Day = ChkDate.Substring(ChkDate.Length - 2, 2)
                            End If
                        End If
                    Case Else
                        ' Nine or more digits are read only as yyyyMMdd; the extra digits are
                        ' ignored.
                        DefYear = ChkDate.Substring(0, 4)
                        DefMon = ChkDate.Substring(4, 2)
                        If Day >= 0 Then Day = ChkDate.Substring(6, 2)
                End Select
                ' Short years are shifted by 1911, so 113 becomes 2024.
                If DefYear < 1911 Then DefYear += 1911
                ' Out-of-range months roll into neighbouring years: month 13 of 2024 becomes
                ' 2025/01, and month 0 becomes the previous year's December.
                Do While (DefMon > 12)
                    DefYear = DefYear + 1
                    DefMon = DefMon - 12
                Loop
                Do While (DefMon < 1)
                    DefYear = DefYear - 1
                    DefMon = DefMon + 12
                Loop
                If DefYear < 0 Then DefYear = 0
                If Day < 0 Then Day = Day * -1
                ' With no day given, a past month takes its last day, a future month takes the 1st
                ' and the current month takes today.
                If Day <= 0 Then If DefYear < Date.Now.Year OrElse (DefYear = Date.Now.Year AndAlso DefMon < Date.Now.Month) Then Day = 31 Else If DefYear > Date.Now.Year OrElse (DefYear = Date.Now.Year AndAlso DefMon > Date.Now.Month) Then Day = 1 Else Day = Date.Now.Day
                ' Clamps to the real month length, so "113/2/30" gives 2024/02/29.
                If Day > 28 Then
                    MaxDay = DateTime.DaysInMonth(DefYear, DefMon)
                    If Day > MaxDay Then Day = MaxDay
                End If
                ' The year is padded to four digits and the month and day to two. The IsDate check
                ' rejects anything still invalid, such as a day of 00.
                StrOK = Right("0000" & DefYear, 4) + "/" + Right("0" & DefMon, 2) + "/" + Right("0" & Day, 2)
                If IsDate(StrOK) Then Return StrOK
            End If
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Gives a quoted date literal for SQL text, or the bare word Null when StrToDate cannot
    ''' produce a date.
    ''' </summary>
    Public Shared Function StrToDateSQL(ByVal parDate As String, Optional ByVal Day As Integer = 0) As String
        Dim ChkDate As String
        ChkDate = StrToDate(parDate, Day)
        If ChkDate Is Nothing Then Return "Null"
        Return "'" + ChkDate + "'"
    End Function


    ''' <summary>
    ''' With ChFlag, a year above 1911 is printed reduced by 1911, so 2024-05-03 gives "113/05/03".
    ''' The time is appended only when the hour, minute or millisecond is non-zero. Seconds are
    ''' printed only when milliseconds are non-zero, so 10:30:15.000 gives " 10:30".
    ''' </summary>
    Public Shared Function GetDateStr(ByVal MyDate As Date, Optional ByVal ChFlag As Boolean = True, Optional ByVal TimeFlag As Boolean = True) As String
        Try
            If ChFlag AndAlso MyDate.Year > 1911 Then GetDateStr = CStr(MyDate.Year - 1911) + MyDate.ToString("/MM/dd") Else GetDateStr = MyDate.ToString("yyyy/MM/dd")
            If TimeFlag Then
                If MyDate.Hour <> 0 Or MyDate.Minute <> 0 Or MyDate.Millisecond <> 0 Then
                    If MyDate.Millisecond = 0 Then
                        GetDateStr += MyDate.ToString(" HH:mm")
                    Else
                        GetDateStr += MyDate.ToString(" HH:mm:ss")
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        Return GetDateStr
    End Function

    ''' <summary>
    ''' Changes the short date and long time patterns of the current thread's culture only. It
    ''' returns the previous patterns joined by ";" so that a caller can restore them.
    ''' </summary>
    Public Shared Function SetDateTimeForamt(Optional ByVal DateFormat As String = "yyyy/MM/dd", Optional ByVal TimeFormat As String = "HH:mm:ss") As String
        Dim OldFormat As String = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern + ";" + System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.LongTimePattern
        If Not (DateFormat Is Nothing) OrElse Not (TimeFormat Is Nothing) Then
            ' A read-only culture cannot be edited, so a new zh-TW CultureInfo, which is writable,
            ' is installed first. That replaces every other culture setting on the thread as well.
            If System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.IsReadOnly Then
                System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("zh-TW")
            End If
            If Not (DateFormat Is Nothing) Then System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = DateFormat
            If Not (TimeFormat Is Nothing) Then System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.LongTimePattern = TimeFormat
        End If
        Return OldFormat
    End Function

End Class

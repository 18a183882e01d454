Imports System.Data
Imports System.Globalization
Imports System.Threading
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StrFunTests

    ''' <summary>
    ''' Rows are object arrays in column order (Id, then Name). Calling it with no rows gives an
    ''' empty table.
    ''' </summary>
    Private Shared Function Table(ParamArray Rows()() As Object) As DataTable
        Dim DT As New DataTable("T")
        DT.Columns.Add("Id", GetType(Integer)) : DT.Columns.Add("Name", GetType(String))
        For Each R As Object() In Rows : DT.Rows.Add(R) : Next
        Return DT
    End Function

    <Fact>
    Public Sub DTToStrJoinsRowsAndDropsDuplicates()
        ' The third row repeats the first so that duplicate removal can be seen.
        Dim DT As DataTable = Table({1, "A"}, {2, "B"}, {1, "A"})
        ' By default fields are joined with "," and rows with ";", over all columns.
        Assert.Equal("1,A;2,B;1,A", StrFun.DTToStr(DT))
        ' The column list mixes an index (0) and a name. The fifth argument drops repeated row
        ' text and keeps the first occurrence.
        Assert.Equal("1,A;2,B", StrFun.DTToStr(DT, "0,Name", , , True))
        Assert.Equal("A|B|A", StrFun.DTToStr(New DataView(DT), "Name", "|"))
        ' The fourth argument replaces the field separator, and the view filter leaves only the
        ' row with Id 2.
        Assert.Equal("2-B", StrFun.DTToStr(New DataView(DT, "Id=2", "", DataViewRowState.CurrentRows), , , "-"))
        Assert.Equal("a,b;c", StrFun.DTToStr(New Object() {New String() {"a", "b"}, New String() {"c"}}))
        ' An unknown column gives an empty field instead of an error, hence "1,,A".
        Assert.Equal("1,,A", StrFun.FDToStr(DT.Rows(0), {"Id", "NoSuch", "Name"}))
        ' Nothing gives Nothing, while an empty table gives "".
        Assert.Null(StrFun.DTToStr(Nothing))
        Assert.Equal("", StrFun.DTToStr(Table()))
    End Sub

    <Fact>
    Public Sub LeadingNumbers()
        ' Without the flag, the result is the index just past the leading number: in " -12.5kg",
        ' "kg" starts at 6. A string that is all number gives -1. With True, the result is where
        ' the digits start. The third argument is the index where the search begins.
        Assert.Equal(6, StrFun.GetNumIdx(" -12.5kg"))
        Assert.Equal(-1, StrFun.GetNumIdx("12.5"))
        Assert.Equal(2, StrFun.GetNumIdx(" -12.5kg", True))
        Assert.Equal(4, StrFun.GetNumIdx("113/5", True, 3))
        Assert.Equal(2, StrFun.GetNumIdx("12 -3"))
        Assert.Equal(-1, StrFun.GetNumIdx("12", False, -1))
        ' Thousands commas are expected to be ignored and trailing text dropped. Text with no
        ' number, and Nothing, give 0.
        Assert.Equal(1234.5, StrFun.atof("1,234.5 kg"))
        Assert.Equal(0.0, StrFun.atof("kg"))
        Assert.Equal(0.0, StrFun.atof(Nothing))
        ' atoi is expected to round down (-2.5 to -3, 2.9 to 2), and a value beyond the Integer
        ' range gives 0.
        Assert.Equal(-3, StrFun.atoi("-2.5"))
        Assert.Equal(2, StrFun.atoi("2.9"))
        Assert.Equal(0, StrFun.atoi("9999999999"))
    End Sub

    <Fact>
    Public Sub FormatNumberTrimsForNegativeDec()
        Dim Old As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' Fixed to en-US so the group and decimal separators are predictable. The Finally block
        ' restores the thread's culture.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-US")
        Try
            ' A negative place count means up to that many places with trailing zeros dropped:
            ' 1200.5 at -3 gives "1,200.5", while 3 pads to "1,200.500".
            Assert.Equal("1,200.5", StrFun.Format_Number(1200.5, -3))
            Assert.Equal("1,200", StrFun.Format_Number("1200", -2))
            Assert.Equal("3.14", StrFun.Format_Number(3.14159, 2))
            Assert.Equal("1,200.500", StrFun.Format_Number(1200.5, 3))
        Finally
            Thread.CurrentThread.CurrentCulture = Old
        End Try
    End Sub

    <Fact>
    Public Sub GetDefReplacesEmptyValues()
        ' DBNull, Nothing, "" and 0 all count as empty and are replaced by the default.
        Assert.Equal("x", StrFun.GetDef(DBNull.Value, "x"))
        Assert.Equal("x", StrFun.GetDef(Nothing, "x"))
        Assert.Equal("x", StrFun.GetDef("", "x"))
        Assert.Equal("x", StrFun.GetDef(0, "x"))
        Assert.Equal("a", StrFun.GetDef("a", "x"))
    End Sub

    <Fact>
    Public Sub GetLineCntWrapsAndCuts()
        Assert.Equal(2, StrFun.GetLineCnt("abcdef", 4))
        Assert.Equal(4, StrFun.GetLineCnt("abcdef", 4, 1))
        Assert.Equal(6, StrFun.GetLineCnt("abcdef", 4, 2))
        ' Width 0 turns wrapping off, so only line breaks count.
        Assert.Equal(2, StrFun.GetLineCnt("ab" & vbCrLf & "cd", 0))
        Assert.Equal(1, StrFun.GetLineCnt("abcdef", 0))
        ' Each of these characters is counted wider than one column, so three of them need two
        ' lines at width 4.
        Assert.Equal(2, StrFun.GetLineCnt("中文字", 4))
    End Sub

    <Fact>
    Public Sub RepItemStrLooksUpSetsRenamesAndAppends()
        ' Names are matched case-insensitively with surrounding spaces trimmed. A missing name
        ' returns the string unchanged.
        Assert.Equal("2", StrFun.RepItemStr("a=1; B =2", "b"))
        Assert.Equal("a=1;b=2", StrFun.RepItemStr("a=1;b=2", "c"))
        Assert.Equal("a=1;b=9", StrFun.RepItemStr("a=1;b=2", "b", "9"))
        ' A pair given as the name renames key b to x and keeps its value.
        Assert.Equal("a=1;x=2", StrFun.RepItemStr("a=1;b=2", "b=x"))
        ' With an empty name, the pair is appended without doubling a trailing ";", or it sets an
        ' existing key matched case-insensitively (B=9 updates b).
        Assert.Equal("a=1;c=3", StrFun.RepItemStr("a=1", "", "c=3"))
        Assert.Equal("a=1;c=3", StrFun.RepItemStr("a=1;", "", "c=3"))
        Assert.Equal("a=1;b=9", StrFun.RepItemStr("a=1;b=2", "", "B=9"))
        ' With a name/value pair, FindItemStr only renames; the pair is set or appended.
        Assert.Equal("x=1;b=2;c=3", StrFun.RepItemStr("a=1;b=2", "a=x", "c=3"))
        ' The split happens at the first separator only. With no separator the second part is
        ' Nothing, and a word separator such as "and" matches case-insensitively.
        Assert.Equal(New String() {"a", "b=c"}, StrFun.StrSplitTwo("a=b=c"))
        Assert.Equal(New String() {"a", ""}, StrFun.StrSplitTwo("a="))
        Assert.Equal(New String() {"a", Nothing}, StrFun.StrSplitTwo("a"))
        Assert.Equal(New String() {"x", "y"}, StrFun.StrSplitTwo("xANDy", "and"))
    End Sub

    <Fact>
    Public Sub EncryptStrIsSha1OfUtf16()
        ' The reference digest is taken over UTF-16 bytes, and each of its 20 bytes is expected to
        ' become one character, as ASCII decoding gives.
        Dim Digest As Byte() = New System.Security.Cryptography.SHA1Managed().ComputeHash(System.Text.Encoding.Unicode.GetBytes("secret"))
        Assert.Equal(System.Text.Encoding.ASCII.GetString(Digest), StrFun.EncryptStr("secret"))
        Assert.Equal(20, StrFun.EncryptStr("secret").Length)
        Assert.NotEqual(StrFun.EncryptStr("secret"), StrFun.EncryptStr("Secret"))
        Assert.Equal(StrFun.EncryptStr(""), StrFun.EncryptStr(Nothing))
    End Sub

    <Fact>
    Public Sub AdjNumStrCounts()
        ' Width 3 does not cap the result: 999 plus 1 grows to "1000". By default the trailing
        ' digits change and their zero padding is kept.
        Assert.Equal("1000", StrFun.AdjNumStr("999", 1, 0, 3))
        Assert.Equal("AB100", StrFun.AdjNumStr("AB099"))
        Assert.Equal("AB098", StrFun.AdjNumStr("AB099", -1))
        ' A negative position keeps that many trailing characters out of the count: "123" at -1
        ' adjusts "12" to "13" and keeps the "3". A value larger than the text, such as -99,
        ' adjusts only the leading digits.
        Assert.Equal("100AB", StrFun.AdjNumStr("099AB", 1, -2))
        Assert.Equal("124AB", StrFun.AdjNumStr("123AB", 1, -99))
        Assert.Equal("133", StrFun.AdjNumStr("123", 1, -1))
        ' Decrementing "000" wraps around within its width to "999".
        Assert.Equal("999", StrFun.AdjNumStr("000", -1))
        ' With the digit range "0" to "Z", the number part "0Z" plus 1 carries: 0*36+35+1 = 36,
        ' written "10".
        Assert.Equal("A10", StrFun.AdjNumStr("A0Z", 1, 0, 0, "0", "Z"))
        Assert.Equal("AB", StrFun.StrHeadStr("AB099", 99))
        Assert.Equal(4, StrFun.StrPos("123AB"))
        Assert.Equal(2, StrFun.StrPos("AB123", False))
        Assert.Equal(0, StrFun.StrPos("123"))
        ' The digits run 0-9 then A-Z, so the base is 36: "1Z" = 1*36+35 = 71. The second argument
        ' skips the leading "AB".
        Assert.Equal(71, StrFun.StrToNum("1Z", 0, "0", "Z"))
        Assert.Equal(99, StrFun.StrToNum("AB099", 2))
        Assert.Equal("1Z", StrFun.NumToStr(71))
        ' A negative value with width 3 wraps to "999", while width 0 keeps the minus sign.
        Assert.Equal("999", StrFun.NumToStr(-1, 3, "0", "9"))
        Assert.Equal("-12", StrFun.NumToStr(-12, 0, "0", "9"))
        ' Lowercase "a" maps to 36, past the 36 digits and capitals. A character outside both
        ' gives -1.
        Assert.Equal(36, StrFun.CharToNum("a"))
        Assert.Equal(-1, StrFun.CharToNum("-"))
        Assert.Equal("Z"c, StrFun.NumToChar(35))
        Assert.Equal("007", StrFun.NumStrDup(7, 3))
        ' Padding only adds zeros up to the width and never shortens a longer number.
        Assert.Equal("1234", StrFun.NumStrDup("1234", 3))
    End Sub

    <Fact>
    Public Sub GetNameRankFromOneName()
        ' Names are 1-based ranks split on ";". Overlapping ranges show rank 2 once, and names
        ' join with the full-width dash by default.
        Assert.Equal("A－B－C", StrFun.GetNameRank("A;B;C", "1~2,2~3"))
        Assert.Equal("B/A", StrFun.GetNameRank("A;B;C", "-1~1", "/"))
        ' Rank 0 is the last name, and -1 the one before it, so "-1~1" runs backwards.
        Assert.Equal("C", StrFun.GetNameRank("A;B;C", "0"))
        Assert.Equal("B", StrFun.GetNameRank("A;B;;", "Y"))
        ' The last two arguments set the item and key separators for "key:name" lists.
        Assert.Equal("A-B", StrFun.GetNameRank("1:A|2:B", "1~2", "-", "|", ":"))
        ' JoinStr leaves out an empty side, so no separator is added.
        Assert.Equal("B", StrFun.JoinStr(Nothing, "B"))
        Assert.Equal("A", StrFun.JoinStr("A", ""))
        Assert.Equal("A/B", StrFun.JoinStr("A", "B", "/"))
    End Sub

    ''' <summary>
    ''' Two code tables share Code and Name columns. Each given code is expected to yield its prefix
    ''' chain: "A01" gives A, A0, A01 from Area, and "12" gives 1, 12 from Kind.
    ''' </summary>
    Private Shared Function CodeRows(Optional AreaCode As String = "A01") As DataRow()()
        Dim DS As New DataSet
        Dim Area As DataTable = DS.Tables.Add("Area"), Kind As DataTable = DS.Tables.Add("Kind")
        For Each DT As DataTable In DS.Tables
            DT.Columns.Add("Code") : DT.Columns.Add("Name")
        Next
        Area.Rows.Add("A", "North") : Area.Rows.Add("A0", "Taipei") : Area.Rows.Add("A01", "Daan") : Area.Rows.Add("B", "South")
        Kind.Rows.Add("1", "Food") : Kind.Rows.Add("12", "Fruit")
        Return StrFun.GetNameRowsAry(DS, Nothing, AreaCode, "12")
    End Function

    <Fact>
    Public Sub NamesFromCodeTables()
        Dim Rows As DataRow()() = CodeRows()
        Assert.Equal(2, Rows.Length)
        Assert.Equal("A;A0;A01", StrFun.DTToStr(Rows(0), "Code"))
        Assert.Equal("North－Taipei－Daan", StrFun.GetNameRank(Rows(0), "1~3"))
        Assert.Equal("X+Taipei/Daan", StrFun.GetNameRank(Rows(0), "2~3", "/", Nothing, 0, 0, "X", "+"))
        ' The ninth argument limits the output to one name, and the sixth at 258 stops at rank 2.
        Assert.Equal("North", StrFun.GetNameRank(Rows(0), "1~3", , , , , , , 1))
        Assert.Equal("A0", StrFun.GetNameRank(Rows(0), "2", , "Code"))
        Assert.Equal("North－Taipei", StrFun.GetNameRank(Rows(0), "1~3", , , , 2))
        Assert.Equal("U", StrFun.GetNameRank(New DataRow() {}, "1", , , , , "U"))

        ' Each ";" part is "table=ranks" with 1-based tables. "#Kind" picks a table by name, 0 is
        ' the last table, and "3=1" names no table, so it gives "".
        Assert.Equal("North－Taipei－Daan－Fruit", StrFun.GetNameRanks(Rows, "1=1~3;2=2"))
        Assert.Equal("North－Food", StrFun.GetNameRanks(Rows, "1=1;#=1"))
        Assert.Equal("Fruit", StrFun.GetNameRanks(Rows, "#Kind=2"))
        Assert.Equal("Fruit", StrFun.GetNameRanks(Rows, "0=2"))
        Assert.Equal("North", StrFun.GetNameRanks(Rows, "-1=1"))
        Assert.Equal("", StrFun.GetNameRanks(Rows, "3=1"))
        Assert.Equal("North－Taipei", StrFun.GetNameRanks(Rows, "1~2=1~3"))
        ' "&/" sets the separator placed before that part.
        Assert.Equal("North/Fruit", StrFun.GetNameRanks(Rows, "1=1;2&/=2"))
        ' A "?" condition filters a part by code. Only the first part whose condition matches is
        ' used: here B% fails, so rank 3 is used, and at 270 the first A% wins.
        Assert.Equal("Daan", StrFun.GetNameRanks(Rows, "1?[$] LIKE 'B%'=1;1?[$] LIKE 'A%'=3"))
        Assert.Equal("North", StrFun.GetNameRanks(Rows, "1?[$] LIKE 'A%'=1;1?[$] LIKE 'A%'=3"))
        Assert.Equal("North－Fruit", StrFun.GetNameRanks(Rows, "1&/?[$] LIKE 'A%'=1;2=2"))
        Assert.Equal("Fruit", StrFun.GetNameRanks(CodeRows("C"), "#Kind=2", , "Name"))
        Assert.Equal("Fruit", StrFun.GetNameRanks(CodeRows("C"), "1?[$] LIKE 'A%'=1;#*?[$] LIKE '1%'=2", , "Name"))
        Assert.Equal("North－Taipei", StrFun.GetNameRanks(Rows(0), "1~2"))
    End Sub

    <Fact>
    Public Sub GetNameRanksOverAllTables()
        Dim Rows As DataRow()() = CodeRows()
        ' With no table given, ranks run across all tables in order: 3 Area names, then 2 Kind
        ' names.
        Assert.Equal("North－Taipei－Daan－Food－Fruit", StrFun.GetNameRanks(Rows, "1~5"))
        Assert.Equal("North－Taipei－Daan－Food－Fruit", StrFun.GetNameRanks(Rows, "#*=1~5"))
        Assert.Equal("North－Taipei－Daan－Food－Fruit", StrFun.GetNameRanks(Rows, "#*?[$] LIKE 'A%'=1~5"))
        ' No code in either table matches B%, so nothing is produced.
        Assert.Equal("", StrFun.GetNameRanks(Rows, "#*?[$] LIKE 'B%'=1~5"))
    End Sub

    <Fact>
    Public Sub ChkRankFiltersOneValue()
        ' The value is tested in place of [$], or in place of the named column when a third
        ' argument is given. "*" and Nothing pass every value, and a Nothing value compares as ''.
        Assert.True(StrFun.ChkRank("A01", "[$] LIKE 'A%'"))
        Assert.False(StrFun.ChkRank("B", "[$] LIKE 'A%'"))
        Assert.True(StrFun.ChkRank(5, "[$] > 3"))
        Assert.False(StrFun.ChkRank(2, "[V] > 3", "V"))
        Assert.True(StrFun.ChkRank("x", "*"))
        Assert.True(StrFun.ChkRank("x", Nothing))
        Assert.True(StrFun.ChkRank(Nothing, "[$] = ''"))
    End Sub

End Class

''' <summary>
''' Converts data to and from delimited text and runs counters and code hierarchies written in a
''' custom digit alphabet. The class is stateless: every member is Shared and holds no fields.
''' DTToStr flattens rows through FDToStr. atof and atoi read a leading number found by GetNumIdx,
''' and Format_Number formats it. RepItemStr edits "name=value;…" lists using StrSplitTwo. AdjNumStr
''' increments counters by combining StrHeadStr, StrPos, StrToNum and NumToStr, which all map
''' characters through CharToNum and NumToChar. GetNameRowsAry selects the ancestor rows for a set
''' of codes, and GetNameRanks feeds them to GetNameRank and ChkRank to build a joined name path.
''' </summary>
Public Class StrFun

    ''' <summary>
    ''' Returns Nothing rather than a partial string when counting or formatting fails. With Fields
    ''' Nothing and a table holding rows (1,"a") and (2,"b"), the result is "1,a;2,b". With
    ''' ChkDupFlag set, rows that format to the same text appear once, at their first position.
    ''' </summary>
    Public Shared Function DTToStr( _
                               ByVal Rows As Object _
                             , Optional ByVal Fields As String = Nothing _
                             , Optional ByVal sRow As String = ";" _
                             , Optional ByVal sCol As String = "," _
                             , Optional ByVal ChkDupFlag As Boolean = False _
                             ) As String

        If Rows Is Nothing Then
            Return Nothing
        End If

        Dim FieldAry() As String
        Dim L As ArrayList
        Dim RetStr As String
        Dim I, J As Integer
        Dim TmpStr As String
        Try
            ' A DataTable is replaced by its row collection and a DataSet by its table collection,
            ' so each item formatted below is a row or a table respectively.
            If TypeOf Rows Is DataTable Then
                Rows = CType(Rows, DataTable).Rows
            ElseIf TypeOf Rows Is DataSet Then
                Rows = CType(Rows, DataSet).Tables
            End If

            ' Arrays report Length; anything else is asked for Count through late binding, and an
            ' object without Count lands in the Catch and yields Nothing.
            If TypeOf Rows Is Array Then
                J = CType(Rows, Array).Length
            Else
                J = Rows.Count
            End If
        Catch ex As Exception
            Return Nothing
        End Try

        ' VB treats an empty string as equal to Nothing, so an empty Fields also means "all
        ' columns", and FieldAry stays Nothing.
        If Fields <> Nothing Then
            FieldAry = Fields.Split(","c)
        End If

        ' For the same reason, an empty delimiter cannot be used; it falls back to the default.
        If sRow = Nothing Then sRow = ";"
        If sCol = Nothing Then sCol = ","
        L = New ArrayList

        Try
            For I = 0 To J - 1
                TmpStr = FDToStr(Rows(I), FieldAry, sCol)
                If ChkDupFlag = False Then
                    L.Add(TmpStr)
                Else
                    ' The duplicate check is a linear IndexOf on the list, so the cost grows with
                    ' the square of the row count.
                    If L.IndexOf(TmpStr) < 0 Then
                        L.Add(TmpStr)
                    End If
                End If
            Next

            ' Separators go only between items, so a single row gives no leading or trailing sRow.
            With New System.Text.StringBuilder
                For I = 0 To L.Count - 1
                    If I > 0 Then
                        .Append(sRow)
                    End If
                    .Append(L(I))
                Next
                RetStr = .ToString
            End With

        Catch ex As Exception
            Return Nothing
        End Try

        Return RetStr

    End Function

    ''' <summary>
    ''' Because Row is ByRef, unwrapping a grid item or DataRowView replaces the caller's variable
    ''' whenever a variable, not an expression, is passed. Without a field list, every column or
    ''' element is written. With one, J is the number of field entries, and each entry picks a value
    ''' by ordinal, by name, or as a nested "a=b" sub-list.
    ''' </summary>
    Public Shared Function FDToStr( _
                                  ByRef Row As Object _
                                , Optional ByVal FieldAry() As String = Nothing _
                                , Optional ByVal sCol As String = "," _
                                ) As String


        Dim I, J As Integer
        Dim RetStr As String

        If Row Is Nothing Then
            Return Nothing
        Else
            If FieldAry Is Nothing Then
                Try
                    If TypeOf Row Is System.Web.UI.WebControls.DataGridItem Then
                        Row = CType(Row, System.Web.UI.WebControls.DataGridItem).DataItem
                    ElseIf TypeOf Row Is System.Web.UI.WebControls.DataListItem Then
                        Row = CType(Row, System.Web.UI.WebControls.DataListItem).DataItem
                    End If
                    ' A DataRowView is reduced to its DataRow, so the column count below comes
                    ' from the row's table.
                    If TypeOf Row Is DataRowView Then
                        Row = CType(Row, System.Data.DataRowView).Row
                    End If
                    If TypeOf Row Is Array Then
                        J = CType(Row, Array).Length
                    ElseIf TypeOf Row Is DataRow Then
                        J = DirectCast(Row, DataRow).Table.Columns.Count
                    Else
                        J = Row.Count
                    End If
                Catch ex As Exception
                    ' An object with no Length, column count or Count is treated as holding one
                    ' value, and only Row(0) is attempted.
                    J = 1
                End Try
            Else
                J = FieldAry.Length
            End If
        End If
        If sCol = Nothing Then sCol = ","

        With New System.Text.StringBuilder()
            For I = 0 To J - 1

                If I = 0 Then
                    .Remove(0, .Length)
                Else
                    ' The separator is appended before the lookup, so a field whose lookup fails
                    ' leaves an empty slot; fields "A,X,C" with no column X give "a,,c".
                    .Append(sCol)
                End If

                Try
                    If FieldAry Is Nothing Then
                        .Append(Row(I))

                    Else
                        ' A numeric entry is an ordinal, so "0,2" takes the first and third
                        ' columns. An entry such as "Name=Code" at position 1 formats Row(1) as
                        ' its own Name and Code joined by "=" through the recursive call.
                        If IsNumeric(FieldAry(I)) Then
                            .Append(Row(CInt(FieldAry(I))))
                        ElseIf FieldAry(I).IndexOf("=") > 0 Then
                            .Append(FDToStr(Row(I), FieldAry(I).Split("="c), "="))
                        Else
                            .Append(Row(FieldAry(I)))
                        End If
                    End If
                Catch ex As Exception

                End Try

            Next

            RetStr = .ToString()

        End With

        Return RetStr

    End Function

    ''' <summary>
    ''' Has two modes. In the default mode it scans from StaIdx over a number made of leading blanks
    ''' and signs, digits and one dot, and returns the index of the first character that ends it;
    ''' "12.5kg" gives 4. With NumIdxFlag set it skips non-digits and returns the index of the first
    ''' digit, so "ab12" gives 2. Either way it returns -1 when the scan reaches the end.
    ''' </summary>
    Public Shared Function GetNumIdx( _
                               ByVal Str As String _
                               , Optional ByVal NumIdxFlag As Boolean = False _
                               , Optional ByVal StaIdx As Integer = 0 _
                                    ) As Object

        Dim DotFlag, BlankFlag As Boolean
        Dim I As Integer

        ' In number mode both flags start true. Blanks and signs are accepted only until the first
        ' digit clears BlankFlag, and the first dot clears DotFlag, so "1-2" stops at 1 and
        ' "1.2.3" stops at 3.
        DotFlag = Not NumIdxFlag
        BlankFlag = Not NumIdxFlag
        If StaIdx < 0 Then
            Return -1
        End If
        If Str Is Nothing Then Str = ""

        For I = StaIdx To Str.Length - 1
            If BlankFlag And (Str(I) = " " Or Str(I) = "+" Or Str(I) = "-") Then
                If NumIdxFlag Then Exit For
            ElseIf DotFlag And (Str(I) = ".") Then
                If NumIdxFlag Then Exit For
                DotFlag = False
            ElseIf Str(I) < "0" Or Str(I) > "9" Then
                If Not NumIdxFlag Then Exit For
            Else
                If NumIdxFlag Then Exit For
                BlankFlag = False
            End If
        Next

        If I >= Str.Length Then
            Return -1
        End If

        Return I

    End Function

    ''' <summary>
    ''' Commas are removed as thousands separators before the scan. "1,234.5 kg" becomes "1234.5
    ''' kg", GetNumIdx returns 6, and "1234.5" is parsed. Any conversion or parse failure gives 0.0.
    ''' </summary>
    Public Shared Function atof(ByVal sObj As Object) As Double
        Try
            Dim I As Integer
            Dim Str As String
            Str = CStr(sObj)
            Str = Str.Replace(",", "")
            I = GetNumIdx(Str)

            ' An index of 0 means the first character already ends the number. In that case, or
            ' when the number runs to the end, the whole string is parsed, so "kg" fails and
            ' returns 0.0.
            If I > 0 And I < Str.Length Then
                Return Double.Parse(Trim(Left(Str, I)))
            Else
                Return Double.Parse(Trim(Str))
            End If

        Catch ex As Exception
            Return 0.0
        End Try
    End Function

    Public Shared Function atoi(ByVal sObj As Object) As Integer
        Try
            ' Int rounds toward negative infinity, so "-2.5" gives -3. A value outside Integer
            ' range overflows in CInt and returns 0.
            Return CInt(Int(atof(sObj)))
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' A negative Dec formats with |Dec| decimals and then trims trailing zeros. With Dec -2, 1.5
    ''' gives "1.5" and 3 gives "3", while 100 stays "100".
    ''' </summary>
    Public Shared Function Format_Number(ByVal Val As Object, Optional ByVal Dec As Integer = 0) As Object

        Dim Ret As String

        Ret = FormatNumber(atof(Val) _
            , IIf(Dec >= 0, Dec, Dec * -1), TriState.UseDefault, TriState.UseDefault, TriState.UseDefault)
        ' A result that starts with neither a digit nor "-", such as a parenthesised negative
        ' under some regional settings, is replaced by "#".
        If Not (Ret = Nothing OrElse IsNumeric(Ret(0)) OrElse Ret(0) = "-") Then
            Ret = "#"
        End If
        If Dec < 0 Then
            ' The loop removes trailing zeros and then the dot, and stops once no dot remains, so
            ' zeros in the integer part are never removed.
            Do While Ret.Length > 1 And (Ret(Ret.Length - 1) = "0" Or Ret(Ret.Length - 1) = ".")
                Ret = Mid(Ret, 1, Ret.Length - 1)
                If Ret.IndexOf(".") < 0 Then
                    Exit Do
                End If
            Loop
        End If
        Return Ret
    End Function

    ''' <summary>
    ''' The Data = Nothing test is a late-bound comparison with the type's default value, so "" and
    ''' 0 also return Def; GetDef(0, 5) gives 5. A comparison that throws is ignored, and Data is
    ''' returned.
    ''' </summary>
    Public Shared Function GetDef(ByRef Data As Object, Optional ByRef Def As Object = Nothing) As Object
        Try
            If IsDBNull(Data) Then
                Return Def
            End If
            If Data Is Nothing Then
                Return Def
            End If
            If Data = Nothing Then
                Return Def
            End If
        Catch
        End Try
        Return Data
    End Function

    ''' <summary>
    ''' Estimates how many lines Str takes when wrapped at LineLen columns. Characters above
    ''' Chr(127) take two columns, other printable characters take one, CR starts a new line and LF
    ''' is not counted. "abcdef" with LineLen 4 gives 2. With MaxLine set it returns instead the
    ''' index of the first character past MaxLine lines, or Str.Length if the text fits; the same
    ''' input with MaxLine 1 gives 4.
    ''' </summary>
    Public Shared Function GetLineCnt(ByVal Str As String, ByVal LineLen As Integer _
                                    , Optional ByVal MaxLine As Integer = 0) As Integer
        Dim Ch, I, SpcCnt, LineCnt As Integer
        Dim NoWordFlag As Boolean

        LineCnt = 1
        SpcCnt = 0
        NoWordFlag = False
        I = 0
        If Str Is Nothing Then Str = ""

        For Ch = 0 To Str.Length - 1
            If Str.Chars(Ch) > Chr(127) Then
                SpcCnt += 2
                NoWordFlag = True
                I = 0
            ElseIf Str.Chars(Ch) >= Chr(32) Then
                SpcCnt += 1
                If NoWordFlag = True Or I > 0 Then
                    NoWordFlag = False
                    I += 1
                End If
            End If

            If Str.Chars(Ch) = Chr(13) Then
                SpcCnt = 0
                LineCnt += 1
                NoWordFlag = False
                I = 0
            ElseIf LineLen > 0 AndAlso SpcCnt > LineLen Then
                If NoWordFlag Then
                    SpcCnt = 2
                Else
                    SpcCnt = IIf(I <> 0, I, 1)
                End If
                LineCnt += 1
                I = 0
            End If

            If MaxLine <> 0 AndAlso LineCnt > MaxLine Then
                Return Ch
            End If
        Next Ch

        If MaxLine <> 0 Then
            Return Str.Length
        End If

        Return LineCnt
    End Function

    ''' <summary>
    ''' Works on "name=value" items joined by sRow, and matches names case-insensitively after
    ''' trimming. A FindItemStr entry "old=new" renames the item. A bare name with no RepValStr
    ''' returns that item's value, so "a=1;b=2" with "b" gives "2"; if no item matches, Str comes
    ''' back unchanged. A plain RepValStr sets the value of each named item. A RepValStr pair "c=3"
    ''' sets c, or appends it: "a=1;b=2" gives "a=1;b=2;c=3".
    ''' </summary>
    Public Shared Function RepItemStr( _
                                 ByVal Str As String _
                               , ByVal FindItemStr As String _
                               , Optional ByVal RepValStr As String = Nothing _
                               , Optional ByVal sRow As String = ";" _
                               , Optional ByVal sCol As String = "=" _
                                ) As String
        Dim ItmAry() As String
        Dim FndItmAry() As String
        Dim ColAry() As String
        Dim CKAry() As String

        Dim ItmAryIdx, FndItmAryIdx As Integer
        Dim CkItmName As String

        Dim ChgFlag, PairFlag As Boolean

        If Str Is Nothing Then
            Return Str
        End If
        If sRow = Nothing Then sRow = ";"
        If sCol = Nothing Then sCol = "="

        ' CChar takes only the first character of sRow, so a longer separator splits on its first
        ' character while the rejoin below uses the whole string.
        ItmAry = Str.Split(CChar(sRow))
        FndItmAry = FindItemStr.Split(CChar(sRow))

        ' A RepValStr containing sCol after its first character is a name/value pair. One starting
        ' with sCol, such as "=5", is treated as a plain value.
        If RepValStr Is Nothing OrElse RepValStr.IndexOf(sCol) <= 0 Then
        Else
            ColAry = StrSplitTwo(RepValStr, sCol)
            CkItmName = ColAry(0).Trim
            RepValStr = ColAry(1) : PairFlag = True
        End If

        ChgFlag = False
        For ItmAryIdx = 0 To ItmAry.Length - 1
            ' Empty items, for example after a trailing separator, are skipped here but kept in
            ' the rejoined string.
            If ItmAry(ItmAryIdx) <> Nothing Then
                ColAry = StrSplitTwo(ItmAry(ItmAryIdx), sCol)
                For FndItmAryIdx = 0 To FndItmAry.Length - 1
                    CKAry = StrSplitTwo(FndItmAry(FndItmAryIdx), sCol)
                    If StrComp(ColAry(0).Trim, CKAry(0).Trim, CompareMethod.Text) = 0 Then
                        If CKAry(1) IsNot Nothing Then
                            ColAry(0) = CKAry(1)
                            ItmAry(ItmAryIdx) = String.Join(sCol, ColAry)
                            ChgFlag = True
                        Else
                            If RepValStr Is Nothing Then
                                ' This value is Nothing when the matched item has no sCol at all,
                                ' which distinguishes "a" from "a=".
                                Return ColAry(1)
                            End If
                        End If
                        ' A plain RepValStr becomes the value of each named item; a pair is
                        ' applied only to the item it names, below.
                        If Not RepValStr Is Nothing AndAlso Not PairFlag Then
                            ItmAry(ItmAryIdx) = ColAry(0) & sCol & RepValStr
                            ChgFlag = True
                        End If
                    End If
                Next FndItmAryIdx
                ' The pair is matched against the name after any rename above. Only the first
                ' match is replaced, and clearing CkItmName also stops the append below.
                If Not CkItmName Is Nothing AndAlso StrComp(ColAry(0).Trim, CkItmName, CompareMethod.Text) = 0 Then
                    ItmAry(ItmAryIdx) = ColAry(0) & sCol & RepValStr
                    ChgFlag = True
                    CkItmName = Nothing
                End If
            End If
        Next ItmAryIdx

        ' The string is rebuilt only when something changed, so a pure lookup miss returns Str
        ' exactly as given.
        If ChgFlag = True Then
            Str = Join(ItmAry, sRow)
        End If

        If CkItmName Is Nothing Then
            Return Str
        Else
            If Not Str.EndsWith(sRow) Then
                Return Str & sRow & CkItmName & sCol & RepValStr
            Else
                Return Str & CkItmName & sCol & RepValStr
            End If
        End If

    End Function


    ''' <summary>
    ''' Splits at the first occurrence of spc only, case-insensitively by default: "a=b=c" gives "a"
    ''' and "b=c". The second element is Nothing when spc is absent. InStr is 1-based, which is why
    ''' Idx - 1 is used for the substrings.
    ''' </summary>
    Public Shared Function StrSplitTwo(ByVal Str As String, Optional ByVal spc As String = "=" _
                                       , Optional ByVal Compare As CompareMethod = CompareMethod.Text) As String()
        Dim Idx As Integer
        Dim ColAry(1) As String

        Idx = InStr(Str, spc, Compare)
        If Idx > 0 Then
            ColAry(0) = Str.Substring(0, Idx - 1)
            ColAry(1) = Str.Substring(Idx - 1 + spc.Length)
        Else
            ColAry(0) = Str
            ColAry(1) = Nothing
        End If

        Return ColAry
    End Function

    ''' <summary>
    ''' The SHA-1 hash is computed over the UTF-16LE bytes of Str, and a Nothing Str is treated as
    ''' "". The 20 hash bytes are then decoded with the ASCII encoding, giving one character per
    ''' byte.
    ''' </summary>
    Public Shared Function EncryptStr(ByVal Str As String) _
    As String
        Dim u As New System.Text.UnicodeEncoding
        Dim kb() As Byte
        Dim sk() As Byte
        Dim sha As System.Security.Cryptography.SHA1CryptoServiceProvider

        sk = u.GetBytes(Str + "")

        sha = New System.Security.Cryptography.SHA1CryptoServiceProvider
        kb = sha.ComputeHash(sk)

        Return System.Text.Encoding.ASCII.GetString(kb)


    End Function

    ''' <summary>
    ''' Adds Adj to the counter part of Str and keeps the non-counter head, or the tail when HandLen
    ''' is negative. With digits "0"–"9", "AB0099" gives "AB0100": the head is "AB", NumLen becomes
    ''' 4, and 99 + 1 is padded to "0100". The width is preserved unless the new value needs more
    ''' digits.
    ''' </summary>
    Public Shared Function AdjNumStr(ByVal Str As String _
                                , Optional ByVal Adj As Integer = 1 _
                                , Optional ByVal HandLen As Integer = 0 _
                                , Optional ByVal NumLen As Integer = 0 _
                                , Optional ByVal StaChar As Char = "0" _
                                , Optional ByVal EndChar As Char = "9" _
                                ) As String
        Dim HandStr As String

        If Str Is Nothing Then Str = ""
        ' HandLen is passed ByRef, so StrHeadStr widens it to the real head or tail length. NumLen
        ' and StrToNum below depend on that adjusted value.
        HandStr = StrHeadStr(Str, HandLen, StaChar, EndChar)
        If HandLen < 0 Then
            If NumLen <= 0 Then
                NumLen = Str.Length + HandLen
            End If
            Return NumToStr(StrToNum(Str, HandLen, StaChar, EndChar) + Adj, NumLen, StaChar, EndChar) _
                & HandStr
        Else
            If NumLen <= 0 Then
                NumLen = Str.Length - HandLen
            End If
            Return HandStr _
                & NumToStr(StrToNum(Str, HandLen, StaChar, EndChar) + Adj, NumLen, StaChar, EndChar)
        End If

    End Function

    ''' <summary>
    ''' Returns the part of Str that is not the counter and widens HandLen (ByRef) to its length.
    ''' For HandLen ≥ 0 the head runs up to the last character outside the alphabet: "AB12" gives
    ''' "AB" and HandLen 2. For a negative HandLen the tail runs from the first character outside
    ''' the alphabet: "12AB" gives "AB" and HandLen -2. The special values 99 and -99 take exactly
    ''' that head or tail; other values give at least |HandLen| characters.
    ''' </summary>
    Public Shared Function StrHeadStr( _
                                  ByVal Str As String, Optional ByRef HandLen As Integer = 0 _
                                , Optional ByVal StaChar As Char = "0" _
                                , Optional ByVal EndChar As Char = "9") As String
        Dim KeepStr As String
        Dim HeadStr As Integer

        If Str Is Nothing Then Str = ""
        ' A head scans backward and a tail scans forward, because the boundary of interest is the
        ' character outside the alphabet nearest the counter.
        HeadStr = StrPos(Str, (HandLen < 0), StaChar, EndChar)
        ' With no character outside the alphabet, the tail starts past the end.
        If HandLen < 0 AndAlso HeadStr = 0 Then HeadStr = Str.Length + 1

        If HandLen < 0 Then
            If HandLen = -99 Then
                HandLen = HeadStr - Str.Length - 1
                KeepStr = Right(Str, HandLen * -1)
            ElseIf (HandLen * -1) > Str.Length Then
                HandLen = Str.Length * -1
                KeepStr = Str
            Else
                ' If the requested tail would start after the first character outside the
                ' alphabet, it is extended back to include it. For "12AB", HandLen -1 becomes -2.
                If Str.Length + HandLen + 1 > HeadStr Then
                    HandLen = HeadStr - Str.Length - 1
                End If
                KeepStr = Right(Str, HandLen * -1)
            End If
        Else
            If HandLen = 99 Then
                HandLen = HeadStr
                KeepStr = Left(Str, HeadStr)
            ElseIf HandLen > Str.Length Then
                HandLen = Str.Length
                KeepStr = Str
            Else
                If HandLen < HeadStr Then
                    HandLen = HeadStr
                End If
                KeepStr = Left(Str, HandLen)
            End If
        End If

        Return KeepStr
    End Function

    ''' <summary>
    ''' Returns the 1-based position of the first character outside the StaChar..EndChar alphabet,
    ''' scanning forward or, with HandNumFlag False, backward. It returns 0 when every character is
    ''' inside. With "0"–"9", "12AB" gives 3 forward, "AB12" gives 2 backward, and "123" gives 0.
    ''' </summary>
    Public Shared Function StrPos( _
                                   ByVal Str As String _
                                 , Optional ByVal HandNumFlag As Boolean = True _
                                 , Optional ByVal StaChar As Char = "0" _
                                 , Optional ByVal EndChar As Char = "9" _
                                ) As Integer

        Dim st As Char
        Dim Sta, End_ As Integer
        Dim I, Ch As Integer

        If Str Is Nothing Then Return 0

        ' This alphabet normalisation is repeated in StrToNum and NumToStr. Invalid bounds are
        ' clamped: a bad EndChar becomes the top of StaChar's group (9, 35 or 61), and an EndChar
        ' not above StaChar collapses the alphabet to one digit.
        Sta = CharToNum(StaChar)
        End_ = CharToNum(EndChar)

        If Sta < 0 Then
            Sta = 0
        End If
        If End_ < 0 Then
            If Sta >= 36 Then
                End_ = 61
            ElseIf Sta >= 10 Then
                End_ = 35
            Else
                End_ = 9
            End If
        End If
        If End_ <= Sta Then
            Sta = End_
        End If

        If HandNumFlag = True Then
            I = 1
        Else
            I = Str.Length
        End If

        Do While I > 0 And I <= Str.Length
            ' When the alphabet reaches no higher than "Z", letters are upper-cased, so "a" counts
            ' as "A".
            If End_ < 36 Then
                st = Mid(Str, I, 1).ToUpper
            Else
                st = Mid(Str, I, 1)
            End If
            Ch = CharToNum(st)
            If Ch < Sta Or Ch > End_ Then
                Exit Do
            End If
            If HandNumFlag = True Then
                I += 1
            Else
                I -= 1
            End If
        Loop

        If I > Str.Length Or I < 0 Then I = 0

        Return I

    End Function

    ''' <summary>
    ''' Reads the counter digits right to left and stops at the first character outside the
    ''' alphabet. For HandLen ≥ 0 it reads from the end down to just after the head; for a negative
    ''' HandLen it reads from just before the tail down to the start. "AB12" with HandLen 2 gives
    ''' 12, and "1Z" in the alphabet "0"–"Z" gives 35 + 1·36 = 71.
    ''' </summary>
    Public Shared Function StrToNum(ByVal Str As String _
                                   , Optional ByVal HandLen As Integer = 0 _
                                   , Optional ByVal StaChar As Char = "0" _
                                   , Optional ByVal EndChar As Char = "9" _
                                  ) As Integer
        Dim st As Char
        Dim Sta, End_, Ch As Integer
        Dim RetIdx, I, Range, Rtn As Integer

        Sta = CharToNum(StaChar)
        End_ = CharToNum(EndChar)

        If Sta < 0 Then
            Sta = 0
        End If
        If End_ < 0 Then
            If Sta >= 36 Then
                End_ = 61
            ElseIf Sta >= 10 Then
                End_ = 35
            Else
                End_ = 9
            End If
        End If
        If End_ <= Sta Then
            Sta = End_
        End If
        Range = End_ - Sta + 1
        Rtn = 0
        If HandLen < 0 Then
            If (HandLen * -1) > Str.Length Then
                RetIdx = StrPos(Str, True, StaChar, EndChar) - 1
            Else
                RetIdx = Str.Length + HandLen
            End If
            HandLen = 0
        Else
            RetIdx = Str.Length
        End If
        I = 0
        Do While RetIdx > HandLen
            If End_ < 36 Then
                st = Mid(Str, RetIdx, 1).ToUpper
            Else
                st = Mid(Str, RetIdx, 1)
            End If
            Ch = CharToNum(st)
            If Ch >= Sta And Ch <= End_ Then
                Rtn = CInt(Rtn + (Ch - Sta) * Range ^ I)
                I += 1
            Else
                Exit Do
            End If
            RetIdx -= 1
        Loop

        Return Rtn
    End Function

    ''' <summary>
    ''' Unlike its siblings, it defaults to the alphabet "0"–"Z" (base 36), so 71 gives "1Z". The
    ''' result is left-padded with the lowest digit to StrLen.
    ''' </summary>
    Public Shared Function NumToStr(ByVal Num As Integer _
                                , Optional ByVal StrLen As Integer = 0 _
                                , Optional ByVal StaChar As Char = "0" _
                                , Optional ByVal EndChar As Char = "Z" _
                               ) As String
        Dim I As Integer
        Dim Sta, End_, Range As Integer
        Dim Return_, Sign As String

        Sta = CharToNum(StaChar)
        End_ = CharToNum(EndChar)

        If Sta < 0 Then
            Sta = 0
        End If
        If End_ < 0 Then
            If Sta >= 36 Then
                End_ = 61
            ElseIf Sta >= 10 Then
                End_ = 35
            Else
                End_ = 9
            End If
        End If
        If End_ < Sta Then
            Sta = End_
        End If
        Range = End_ - Sta + 1

        Return_ = ""
        Sign = ""

        ' With a fixed width, a negative number wraps modulo Range^StrLen: -1 with width 3 in base
        ' 10 gives 1000 - 1 = 999, i.e. "999". Without a width, the result gets a leading "-".
        If Num < 0 Then
            If StrLen > 0 Then
                I = StrToNum(StrDup(StrLen, NumToChar(End_)), 0, StaChar, EndChar) + 1
                Num = I - Num * -1 Mod I
            Else
                Num = Num * -1
                Sign = "-"
            End If
        End If

        ' The loop always emits at least one digit, so 0 gives "0".
        Do While True
            Return_ = NumToChar(Num Mod Range + Sta) & Return_
            If Num >= Range Then
                ' In a one-digit alphabet, division by Range would never shrink Num, so the count
                ' decreases by one per digit instead.
                If Range = 1 Then
                    Num -= 1
                Else
                    Num = CInt(Int(Num / Range))
                End If
            Else
                Exit Do
            End If
        Loop

        If Return_.Length < StrLen Then
            Return_ = StrDup(StrLen - Return_.Length _
                                                , NumToChar(Sta)) & Return_
        End If

        If Sign <> "" Then
            Return_ = Sign & Return_
        End If

        Return Return_


    End Function

    ''' <summary>
    ''' Left-pads the string form of NumObj with NumChar up to StrLen; a longer value is returned
    ''' unchanged. A value that cannot be converted counts as "" and comes back as StrLen pad
    ''' characters.
    ''' </summary>
    Public Shared Function NumStrDup(ByVal NumObj As Object, ByVal StrLen As Integer, _
                                    Optional ByVal NumChar As Char = "0") As String
        Dim Str As String = Nothing
        Try
            Str = CStr(NumObj)
        Catch ex As Exception
        End Try
        If Str Is Nothing Then Str = ""
        If Str.Length < StrLen Then
            Return StrDup(StrLen - Str.Length, NumChar) & Str
        End If
        Return Str
    End Function

    ''' <summary>
    ''' Maps "0"–"9" to 0–9, "A"–"Z" to 10–35 and "a"–"z" to 36–61; "b" gives 98 - 61 = 37. Every
    ''' other character gives -1. This ordering is what the alphabet ranges in StrPos, StrToNum and
    ''' NumToStr rely on.
    ''' </summary>
    Public Shared Function CharToNum(ByVal pChar As Char) As Integer

        Try
            Dim Num As Integer
            Num = Asc(pChar)

            If (Num >= 48 And Num <= 57) Or (Num >= 65 And Num <= 90) Or (Num >= 97 And Num <= 122) Then
                If Num >= 97 Then
                    Return Num - 61
                ElseIf Num >= 65 Then
                    Return Num - 55
                Else
                    Return Num - 48
                End If
            End If
        Catch
        End Try

        Return -1

    End Function

    ''' <summary>
    ''' Inverts CharToNum. 10 gives 58, which is lifted by 7 to "A". 36 gives 91, which is lifted by
    ''' 6 to "a". Values outside 0–61 give Chr(0).
    ''' </summary>
    Public Shared Function NumToChar(ByVal iNum As Integer) As Char

        iNum = iNum + 48
        If iNum > 57 Then
            iNum = iNum + 7
        End If
        If iNum > 90 Then
            iNum = iNum + 6
        End If
        If iNum >= 48 And iNum <= 122 Then
            Return Chr(iNum)
        End If
        Return Chr(0)

    End Function

    ''' <summary>
    ''' sName holds levels separated by sRow. When sCol is given, only the text after its last sCol
    ''' is the name. sRank is a comma list of 1-based "from~to" level ranges, which may run
    ''' backward. 0 or a negative number counts from the last level, "Y" means the last non-empty
    ''' level, and other text means the last level. "A;B;C" with "3~1" gives C, B, A joined by sPos,
    ''' and "1,0" gives A then C.
    ''' </summary>
    Public Shared Function GetNameRank(ByRef sName As String _
                                  , ByVal sRank As String _
                                  , Optional ByVal sPos As String = "－" _
                                  , Optional ByVal sRow As String = ";" _
                                  , Optional ByVal sCol As String = Nothing _
                                  ) As String

        Dim aryName1 As Array
        Dim aryName2 As Array
        Dim aryRank As Array
        Dim aryRank1 As Array

        Dim sTmpName, sNewName As String
        Dim iStaLv, iEndLv, iCurLv, iNameLv, idx, iLvDiff, iNameCnt As Integer

        If sPos Is Nothing Then sPos = "－"
        If sRow & "" = "" Then sRow = ";"
        aryName1 = Split(sName & "", sRow)
        aryRank = Split(sRank & "", ",")

        sNewName = ""
        iNameCnt = UBound(aryName1) + 1
        iStaLv = iNameCnt
        ' iStaLv finds the last level with a non-empty name. If every level is empty it stays at
        ' the level count.
        For iCurLv = UBound(aryName1) To 0 Step -1
            If sCol <> "" Then
                aryName2 = Split(CStr(aryName1(iCurLv)), sCol)
            Else
                aryName2 = New String() {CStr(aryName1(iCurLv))}
            End If
            If aryName2(UBound(aryName2)) <> Nothing Then
                iStaLv = iCurLv + 1
                Exit For
            End If
        Next iCurLv

        For iCurLv = 0 To UBound(aryRank)
            aryRank1 = Split(CStr(aryRank(iCurLv)), "~")
            If IsNumeric(aryRank1(0)) Then
                iNameLv = CInt(aryRank1(0))
                If iNameLv <= 0 Then iNameLv = iNameCnt + iNameLv
            Else
                If aryRank1(0) = "Y" Then
                    iNameLv = iStaLv
                Else
                    iNameLv = iNameCnt
                End If
            End If
            If IsNumeric(aryRank1(UBound(aryRank1))) Then
                iEndLv = CInt(aryRank1(UBound(aryRank1)))
                If iEndLv <= 0 Then iEndLv = iNameCnt + iEndLv
            Else
                If aryRank1(UBound(aryRank1)) = "Y" Then
                    iEndLv = iStaLv
                Else
                    iEndLv = iNameCnt
                End If
            End If

            If iNameLv > iEndLv Then
                iLvDiff = -1
            Else
                iLvDiff = 1
            End If

            For idx = iNameLv To iEndLv Step iLvDiff
                If idx > 0 And idx <= iNameCnt Then
                    If sCol <> "" Then
                        aryName2 = Split(CStr(aryName1(idx - 1)), sCol)
                    Else
                        aryName2 = New String() {CStr(aryName1(idx - 1))}
                    End If
                    ' A name equal to the one just added is skipped. sTmpName starts as Nothing,
                    ' which VB compares equal to "", so an empty name is skipped while nothing has
                    ' been taken yet.
                    If sTmpName <> aryName2(UBound(aryName2)) Then
                        If sNewName <> "" Then
                            sNewName = sNewName + sPos + aryName2(UBound(aryName2))
                        Else
                            sNewName = aryName2(UBound(aryName2))
                        End If
                        sTmpName = aryName2(UBound(aryName2))
                    End If
                End If
            Next

        Next

        Return sNewName

    End Function

    Public Shared Function JoinStr(ByVal Str1 As String, ByVal Str2 As String _
                                        , Optional ByVal JoinSpc As String = "－") As String
        If Str1 = "" Then Return Str2
        If Str2 = "" Then Return Str1
        Return Str1 & JoinSpc & Str2
    End Function

    ''' <summary>
    ''' Does the same as the string overload, but over rows: row i is level StartLvl + i. Names come
    ''' from NameField, which defaults to a "Name" column, else the last column, else column 0.
    ''' NameLvl, which defaults to the row count, anchors 0, negative and non-numeric range ends.
    ''' The result is prefixed with UpName, joined by UpNamePos or else sPos. LvlCntMax, when
    ''' non-zero, stops after that many names. An empty row set returns UpName unchanged.
    ''' </summary>
    Public Shared Function GetNameRank(ByVal NameRows As Object, ByVal sRank As String _
                                  , Optional ByVal sPos As String = "－" _
                                  , Optional ByVal NameField As Object = Nothing _
                                  , Optional ByVal NameLvl As Integer = 0 _
                                  , Optional ByVal StartLvl As Integer = 0 _
                                  , Optional ByVal UpName As String = Nothing _
                                  , Optional ByVal UpNamePos As String = Nothing _
                                  , Optional ByVal LvlCntMax As Integer = 0) As String
        Dim aryRank As Array
        Dim aryRank1 As Array
        Dim TmpObj As Object

        Dim sTmpName, sNewName, sCurName As String
        Dim iMaxLv, iEndLv, idx, iLvDiff, iCurLvCnt As Integer
        Dim iNameLv, iNameRows, iCurLv As Integer

        Select Case NameRows.GetType().Name
            Case "DataSet"
                NameRows = CType(NameRows, DataSet).Tables(0).Rows
            Case "DataTable"
                NameRows = CType(NameRows, DataTable).Rows
        End Select

        iNameRows = 0
        Try
            ' Arrays and ArrayLists answer Length or Count through late binding. An object with
            ' neither counts as empty.
            iNameRows = NameRows.Length
        Catch ex As Exception
            Try
                iNameRows = NameRows.Count
            Catch ex1 As Exception
            End Try
        End Try
        If iNameRows = 0 Then
            Return UpName
        End If

        If sPos Is Nothing Then sPos = "－"
        If NameField Is Nothing Then
            NameField = "Name"
            Try
                TmpObj = NameRows(0)(NameField)
            Catch ex As Exception
                Try
                    NameField = (NameRows(0).Table.Columns.Count - 1)
                Catch ex1 As Exception
                    NameField = 0
                End Try
            End Try
        End If
        aryRank = Split(sRank & "", ",")
        sNewName = ""

        If NameLvl <= 0 Then NameLvl = iNameRows
        If StartLvl <= 0 Then
            StartLvl = 1
        End If
        iMaxLv = StartLvl + iNameRows - 1
        iCurLvCnt = 0

        For iCurLv = 0 To UBound(aryRank)

            ' A rank entry starting with "^" is used only while no name has been collected yet, so
            ' it acts as a fallback for the entries before it.
            If Not (sNewName <> "" AndAlso aryRank(iCurLv).ToString.StartsWith("^")) Then

                aryRank1 = Split(CStr(aryRank(iCurLv)), "~")
                If IsNumeric(aryRank1(0)) Then
                    iNameLv = CInt(aryRank1(0))
                    If iNameLv <= 0 Then iNameLv = NameLvl + iNameLv
                Else
                    iNameLv = NameLvl
                End If
                If IsNumeric(aryRank1(UBound(aryRank1))) Then
                    iEndLv = CInt(aryRank1(UBound(aryRank1)))
                    If iEndLv <= 0 Then iEndLv = NameLvl + iEndLv
                Else
                    iEndLv = NameLvl
                End If

                If iNameLv > iEndLv Then
                    iLvDiff = -1
                Else
                    iLvDiff = 1
                End If

                For idx = iNameLv To iEndLv Step iLvDiff
                    If idx >= StartLvl And idx <= iMaxLv Then
                        Try
                            ' Errors on a row are swallowed, so a DBNull name, which CStr rejects,
                            ' or a missing column simply skips that level.
                            sCurName = CStr(NameRows(idx - StartLvl)(NameField))
                            If sTmpName <> sCurName AndAlso sCurName <> "" Then
                                If sNewName <> "" Then
                                    sNewName = sNewName & sPos & sCurName
                                Else
                                    sNewName = sCurName
                                End If
                                iCurLvCnt = iCurLvCnt + 1
                                If LvlCntMax <> 0 AndAlso iCurLvCnt >= LvlCntMax Then
                                    Return JoinStr(UpName, sNewName, IIf(UpNamePos Is Nothing, sPos, UpNamePos))
                                End If
                                sTmpName = sCurName
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                Next

            End If

        Next

        Return JoinStr(UpName, sNewName, IIf(UpNamePos Is Nothing, sPos, UpNamePos))

    End Function

    ''' <summary>
    ''' RowsAry holds one array of rows per table level, as built by GetNameRowsAry. NameRank is a
    ''' ";" list of entries shaped "target~max&amp;sep?cond=ranks". The target is a 1-based table
    ''' number (0 or negative counts from the last), "#Name" for a table name, "#" for the entry's
    ''' own position, or "#*" for all tables merged. The ranks, max and sep go to GetNameRank as
    ''' sRank, LvlCntMax and UpNamePos. Each entry's output is passed as UpName to the next, so the
    ''' names accumulate into OutName.
    ''' </summary>
    Public Shared Function GetNameRanks(ByVal RowsAry As Object, ByVal NameRank As String _
                                      , Optional ByVal sPos As String = "－" _
                                      , Optional ByVal NameField As Object = Nothing _
                                       ) As String
        Dim aryRank() As String
        Dim aryRank1() As String
        Dim aryRank2() As String
        Dim Val As String
        Dim sName As String
        Dim sTblName As String
        Dim TmpObj As Object

        Dim Name As ArrayList

        Dim bChk() As Boolean
        Dim iRowAryCnt, iRowAryIdx, iRankAryIdx, idx, i As Integer

        Dim OutName As String

        OutName = ""
        Try
            iRowAryCnt = RowsAry.Length
        Catch ex As Exception
            Try
                iRowAryCnt = RowsAry.Count
            Catch ex1 As Exception
                Return OutName
            End Try
        End Try

        ' If the first element has neither Length nor Count, RowsAry is a single row list rather
        ' than a list of them, so it is wrapped into a one-element array.
        Try
            iRankAryIdx = RowsAry(0).Length
        Catch ex As Exception
            Try
                RowsAry(iRankAryIdx).Count()
            Catch ex1 As Exception
                Dim t(0) As Object
                t(0) = RowsAry
                iRowAryCnt = 1
                RowsAry = t
            End Try
        End Try

        aryRank = NameRank.Split(";"c)
        Name = Nothing
        If NameRank.Length > 1 AndAlso NameField Is Nothing Then
            NameField = "Name"
            Try
                TmpObj = RowsAry(0)(0)(NameField)
            Catch ex As Exception
                Try
                    NameField = (RowsAry(0)(0).Table.Columns.Count - 1)
                Catch ex1 As Exception
                    NameField = 0
                End Try
            End Try
        End If
        Val = Nothing
        ' bChk has one extra slot: index 0 stands for the merged tables and 1..n for each table.
        ' It records which targets have already passed a condition.
        ReDim bChk(iRowAryCnt)
        For iRankAryIdx = 0 To UBound(aryRank)
            idx = 0 : sName = Nothing : Val = Nothing
            If aryRank(iRankAryIdx).IndexOf("=") >= 0 Then
                aryRank1 = StrSplitTwo(aryRank(iRankAryIdx))
                If aryRank1(0).IndexOf("?") >= 0 Then
                    aryRank2 = StrSplitTwo(aryRank1(0), "?")
                    sName = aryRank2(1)
                    aryRank1(0) = aryRank2(0)
                End If
                If aryRank1(0).IndexOf("&") >= 0 Then
                    aryRank2 = StrSplitTwo(aryRank1(0), "&")
                    Val = aryRank2(1)
                    If Val = "" Then
                        Val = Nothing
                    End If
                    aryRank1(0) = aryRank2(0)
                End If
                If aryRank1(0).IndexOf("~") >= 0 Then
                    aryRank2 = StrSplitTwo(aryRank1(0), "~")
                    idx = atoi(aryRank2(1))
                    aryRank1(0) = aryRank2(0)
                End If
                ' The "?", "&" and "~" parts have been removed from aryRank1(0) by now, leaving
                ' only the target. atoi reads its number, and a "#" target reads as 0 before the
                ' name handling below.
                iRowAryIdx = atoi(aryRank1(0))
                If aryRank1(0).StartsWith("#") Then
                    sTblName = aryRank1(0).Substring(1)
                    If sTblName = "" Then
                        iRowAryIdx = iRankAryIdx + 1
                    ElseIf sTblName = "*" Then
                        iRowAryIdx = 0
                    Else
                        iRowAryIdx = -1
                        For i = 0 To iRowAryCnt - 1
                            Try
                                ' Tables are matched through their first row, so a table without
                                ' rows cannot be found by name. When names repeat, the last match
                                ' wins.
                                If CType(RowsAry(i)(0), DataRow).Table.TableName = sTblName Then
                                    iRowAryIdx = i + 1
                                End If
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                Else
                    If iRowAryIdx <= 0 Then
                        If aryRank1(0) = "" Then
                            iRowAryIdx = iRankAryIdx + 1
                        Else
                            ' With 3 tables, target "0" selects table 3 and "-1" selects table 2.
                            iRowAryIdx = iRowAryIdx + iRowAryCnt
                        End If
                    End If
                End If
                If iRowAryIdx > iRowAryCnt Then
                    iRowAryIdx = -1
                End If
                ' A condition is a ChkRank filter on the Code of the table's last row. A failing
                ' condition, or a table without rows, skips the entry, and a table that already
                ' passed one is skipped by later conditional entries.
                If sName <> "" Then
                    If iRowAryIdx >= 0 AndAlso bChk(iRowAryIdx) Then
                        iRowAryIdx = -1
                    ElseIf iRowAryIdx = 0 Then
                        Dim sTmpName1 As String
                        For i = 0 To iRowAryCnt - 1
                            ' The Codes of each non-empty table's last row are joined with ".",
                            ' for example "01.0102", and tested without the leading dot.
                            If CType(RowsAry(i), DataRow()).Length > 0 Then sTmpName1 = sTmpName1 & "." & RowsAry(i)(CType(RowsAry(i), DataRow()).Length - 1)("Code")
                        Next
                        If sTmpName1 <> "" AndAlso ChkRank(sTmpName1.Substring(1), sName) = False Then
                            iRowAryIdx = -1
                        Else
                            bChk(0) = True
                        End If
                    ElseIf iRowAryIdx > 0 Then
                        If CType(RowsAry(iRowAryIdx - 1), DataRow()).Length = 0 OrElse ChkRank(RowsAry(iRowAryIdx - 1)(CType(RowsAry(iRowAryIdx - 1), DataRow()).Length - 1)("Code"), sName) = False Then
                            iRowAryIdx = -1
                        Else
                            bChk(iRowAryIdx) = True
                        End If
                    End If
                End If
            End If
            If iRowAryIdx > 0 Then
                OutName = GetNameRank(RowsAry(iRowAryIdx - 1), aryRank1(1), sPos, NameField, 0, 0, OutName, Val, idx)
            ElseIf iRowAryIdx = 0 Then
                ' The merged list concatenates every table's rows once and is reused by later
                ' merged entries. For an entry without "=", the whole entry is the rank text.
                If Name Is Nothing Then
                    Name = New ArrayList
                    For i = 0 To iRowAryCnt - 1
                        Name.AddRange(RowsAry(i))
                    Next
                End If
                OutName = GetNameRank(Name, If(aryRank(iRankAryIdx).IndexOf("=") >= 0, aryRank1(1), aryRank(iRankAryIdx)), sPos, NameField, 0, 0, OutName, Val, idx)
            End If
        Next iRankAryIdx

        Return OutName
    End Function

    ''' <summary>
    ''' Returns, for each level, the rows of table i whose Code is a prefix of Codes(i), i.e. the
    ''' code's ancestors in that table. "010203" on Codes "01", "0102", "010203", "02" selects the
    ''' first three. Single quotes are doubled so the code stays a literal in the filter expression.
    ''' A positive CodeVer further limits rows to that CodeVer value when the table has such a
    ''' column.
    ''' </summary>
    Public Shared Function GetNameRowsAry(ByVal CodeDTs As Object, ByVal CodeVer As Object _
                                         , ByVal ParamArray Codes() As String) As DataRow()()
        Dim aryCodeVer() As String

        Dim iNameRows, iCurLv As Integer
        Dim iCodeVer, iCodeVerTmp As Integer

        If TypeOf CodeDTs Is DataSet Then
            CodeDTs = CType(CodeDTs, DataSet).Tables
        End If
        Try
            iNameRows = CodeDTs.Length
        Catch ex As Exception
            Try
                iNameRows = CodeDTs.Count
            Catch ex1 As Exception
                iNameRows = 0
            End Try
        End Try

        iCodeVer = atoi(CodeVer)
        ' A non-positive CodeVer is instead read as follows. If the first code looks like
        ' "2:0101", its leading number 2 becomes the default version. A single code containing the
        ' CodeVer text is split on it into one code per level.
        If iCodeVer <= 0 AndAlso Codes.Length > 0 Then
            If (Codes.Length > 1 OrElse CodeVer <> ":") AndAlso Codes(0).IndexOf(":") > 0 Then
                iCodeVerTmp = atoi(Codes(0))
            End If
            If Codes.Length = 1 AndAlso Codes(0).IndexOf(CodeVer) >= 0 Then
                Codes = Split(Codes(0), CodeVer)
            End If
        End If

        ' The result has as many levels as the smaller of the table count and the code count. Zero
        ' levels give an empty array.
        If Codes.Length < iNameRows Then
            iNameRows = Codes.Length
        End If

        ReDim GetNameRowsAry(iNameRows - 1)
        For iCurLv = 0 To iNameRows - 1
            If iCodeVer > 0 AndAlso CType(CodeDTs(iCurLv), DataTable).Columns.Contains("CodeVer") Then
                GetNameRowsAry.SetValue(CodeDTs(iCurLv).Select("CodeVer=" & iCodeVer & " AND '" & Replace(Codes(iCurLv), "'", "''") & "' LIKE Code + '%'"), iCurLv)
            ElseIf iCodeVerTmp > 0 Then
                ' A code carrying its own "ver:" prefix uses that version, or none if the prefix
                ' is not positive. A code without one falls back to the version taken from the
                ' first code.
                If Codes(iCurLv).IndexOf(":") > 0 Then
                    aryCodeVer = StrSplitTwo(Codes(iCurLv), ":")
                    If atoi(aryCodeVer(0)) > 0 AndAlso CType(CodeDTs(iCurLv), DataTable).Columns.Contains("CodeVer") Then
                        GetNameRowsAry.SetValue(CodeDTs(iCurLv).Select("CodeVer=" & atoi(aryCodeVer(0)) & " AND '" & Replace(aryCodeVer(1), "'", "''") & "' LIKE Code + '%'"), iCurLv)
                    Else
                        GetNameRowsAry.SetValue(CodeDTs(iCurLv).Select("'" & Replace(aryCodeVer(1), "'", "''") & "' LIKE Code + '%'"), iCurLv)
                    End If
                Else
                    If CType(CodeDTs(iCurLv), DataTable).Columns.Contains("CodeVer") Then
                        GetNameRowsAry.SetValue(CodeDTs(iCurLv).Select("CodeVer=" & iCodeVerTmp & " AND '" & Replace(Codes(iCurLv), "'", "''") & "' LIKE Code + '%'"), iCurLv)
                    Else
                        GetNameRowsAry.SetValue(CodeDTs(iCurLv).Select("'" & Replace(Codes(iCurLv), "'", "''") & "' LIKE Code + '%'"), iCurLv)
                    End If
                End If
            Else
                GetNameRowsAry.SetValue(CodeDTs(iCurLv).Select("'" & Replace(Codes(iCurLv), "'", "''") & "' LIKE Code + '%'"), iCurLv)
            End If
        Next

        Return GetNameRowsAry

    End Function

    ''' <summary>
    ''' Evaluates Rank as a DataTable filter expression against a one-row table whose single column,
    ''' named ValName or "$", holds Val. For example, "[$] LIKE '01%'" with Val "0102" gives True.
    ''' The column takes Val's runtime type, so comparisons follow that type. A Nothing, empty or
    ''' "*" Rank passes. An invalid expression throws from Select to the caller.
    ''' </summary>
    Public Shared Function ChkRank(ByVal Val As Object, ByVal Rank As String, Optional ByVal ValName As String = Nothing) As Boolean
        Dim Tbl As DataTable
        Dim Row As DataRow

        If Rank = Nothing OrElse Rank = "*" Then
            Return True
        End If

        If Val Is Nothing Then Val = ""
        Tbl = New DataTable
        If ValName = "" Then ValName = "$"
        Tbl.Columns.Add(New DataColumn(ValName, Val.GetType))
        Row = Tbl.NewRow()
        Row(0) = Val
        Tbl.Rows.Add(Row)
        If Tbl.Select(Rank).Length = 0 Then
            Return False
        End If

        Return True

    End Function

End Class

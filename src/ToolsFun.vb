' Shared helper routines for building SQL text from a command's parameters, editing DataTables,
' reading a command timeout, copying parameters, comparing strings without regard to case, and
' reading text files and appSettings values from XML config files. Each method works on its own,
' so no call order is needed. The only state they keep is the CompareInfo held by
' IgnoreCaseComparer.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Xml.XPath
Imports System.Globalization
Imports System.Configuration.ConfigurationSettings

Public Class DbFun
    Public Shared Function GetSQL(Params As IDataParameterCollection, Optional SQLType As String = "I", Optional TableName As String = Nothing, _
                                  Optional KeyCnt As Integer = 0, Optional GetParamNameStart As Integer = 2) As String 'SQLType= "I","U","D","S"
        SQLType = UCase(Left(SQLType, 1))
        Dim Param As IDataParameter
        Dim i As Integer, sSql1 As String, sSql2 As String
        Dim sSql As String

        ' Mid needs a start of at least 1, so smaller values are raised to 1 and keep the whole
        ' name.
        If GetParamNameStart < 1 Then GetParamNameStart = 1

        For i = 0 To Params.Count - 1
            Param = Params(i)
            Select Case SQLType
                Case "I"
                    If sSql1 = Nothing Then sSql1 = Mid(Param.ParameterName, GetParamNameStart) : sSql2 = Param.ParameterName Else sSql1 &= ", " & Mid(Param.ParameterName, GetParamNameStart) : sSql2 &= ", " & Param.ParameterName
                Case "U"
                    ' The first KeyCnt parameters become the WHERE key and the rest go into SET;
                    ' for @Id, @Name with KeyCnt=1 this gives SET "Name=@Name" and WHERE "Id=@Id".
                    ' KeyCnt=0 puts every parameter in WHERE.
                    If i < KeyCnt Or KeyCnt = 0 Then
                        If sSql2 = Nothing Then sSql2 = Mid(Param.ParameterName, GetParamNameStart) & "=" & Param.ParameterName Else sSql2 &= " AND " & Mid(Param.ParameterName, GetParamNameStart) & "=" & Param.ParameterName
                    Else
                        If sSql1 = Nothing Then sSql1 = Mid(Param.ParameterName, GetParamNameStart) & "=" & Param.ParameterName Else sSql1 &= ", " & Mid(Param.ParameterName, GetParamNameStart) & "=" & Param.ParameterName
                    End If
                Case Else
                    If i < KeyCnt Or KeyCnt = 0 Then
                        If sSql2 = Nothing Then sSql2 = Mid(Param.ParameterName, GetParamNameStart) & "=" & Param.ParameterName Else sSql2 &= " AND " & Mid(Param.ParameterName, GetParamNameStart) & "=" & Param.ParameterName
                    End If
            End Select
        Next

        ' With no table name only the two pieces come back, joined by "|", for example "Id,
        ' Name|@Id, @Name" for an insert.
        If TableName = Nothing Then
            Return sSql1 & "|" & sSql2
        Else
            Select Case SQLType
                Case "I"
                    sSql = "INSERT INTO " & TableName & " (" & sSql1 & ") VALUES (" & sSql2 & ")"
                Case "U"
                    sSql = "UPDATE " & TableName & " SET " & sSql1
                    If sSql2 <> Nothing Then sSql &= " WHERE " & sSql2
                Case "D"
                    sSql = "DELETE " & TableName & " WHERE " & sSql2
                ' Only the first letter of SQLType, uppercased, is kept, so "select", "S" or any
                ' unknown letter builds a SELECT.
                Case Else
                    sSql = "SELECT * FROM " & TableName & " WHERE " & sSql2
            End Select
            Return sSql
        End If
    End Function

    ''' <summary>
    ''' Values fill the new row's columns by position. A value that cannot be stored, or that has no
    ''' column at its index, is skipped silently. The row is then placed at index 0, and the same
    ''' table is returned.
    ''' </summary>
    Public Shared Function AddTopRowDT(ByRef DT As DataTable, ParamArray FieldVal() As String) As DataTable
        If DT Is Nothing OrElse FieldVal Is Nothing Then Return DT
        Dim DR As DataRow = DT.NewRow
        Dim i As Integer
        For i = 0 To FieldVal.Length - 1
            Try
                DR(i) = FieldVal(i)
            Catch ex As Exception

            End Try
        Next
        DT.Rows.InsertAt(DR, 0)

        Return DT
    End Function

    ''' <summary>
    ''' A "Command Timeout" key, found without regard to case, is read up to the next ";" or the end
    ''' of the string. For "Command Timeout=60;" the result is 60. The CommandTimeout app setting is
    ''' used only when the key is absent; -1 means no numeric value was found.
    ''' </summary>
    Public Shared Function GetCmdTimeOut(ConnStr As String) 'sConnect
        Dim cmdTOstart As Integer, cmdTOend As Integer, cmdTO As String
        cmdTOstart = InStr(ConnStr, "Command Timeout", CompareMethod.Text)
        If cmdTOstart > 0 Then
            ' InStr is 1-based, so subtracting 1 gives the 0-based index that IndexOf needs.
            cmdTOstart = ConnStr.IndexOf("=", cmdTOstart - 1)
            If cmdTOstart > 0 Then
                cmdTOend = ConnStr.IndexOf(";", cmdTOstart + 1)
                If cmdTOend > 0 Then cmdTO = Trim(ConnStr.Substring(cmdTOstart + 1, cmdTOend - cmdTOstart - 1)) Else cmdTO = Trim(ConnStr.Substring(cmdTOstart + 1))
                ' A value written as '60' has its quotes removed before the number check.
                If cmdTO.StartsWith("'") AndAlso cmdTO.EndsWith("'") Then cmdTO = Mid(cmdTO, 2, cmdTO.Length - 2)
            End If
        Else
            cmdTO = Trim(AppSettings("CommandTimeout"))
        End If
        If cmdTO <> "" AndAlso IsNumeric(cmdTO) Then Return CInt(cmdTO) Else Return -1 'MaxPoolSize=100;Max Pool Size=100;Min Pool Size=5;Connection Reset=false

    End Function

    ' Copies of the parameters, free of the command that holds them, for the RunLast* calls.
    Friend Shared Function CloneParams(ByVal Params As IDataParameterCollection) As DbClass.ParameterCollection
        If Params Is Nothing Then Return Nothing
        CloneParams = New DbClass.ParameterCollection
        ' Every parameter must implement ICloneable, or the loop's cast fails.
        For Each Param As ICloneable In Params
            CloneParams.Add(Param.Clone())
        Next
    End Function

    '資料表新增上層欄位 PrvFieldName:自動尋找所屬上層值: _Prv_FieldName, iChildFieldName:自己所屬一階上層所包含的項目數: _iChild_FieldName
    Public Shared Function TableAddPrv(ByRef DT As DataTable, _
        FieldName As String, Optional PrvFieldName As String = Nothing, Optional iChildFieldName As String = Nothing) As DataTable
        ' Each row's parent is the nearest earlier row whose value is a prefix of its own. For
        ' "01", "0101", "010101" the parents are "01" and "0101". Parents must come before their
        ' children, and the parent's child count goes up by one.
        If DT Is Nothing OrElse Not DT.Columns.Contains(FieldName) Then Return DT
        If PrvFieldName Is Nothing Then PrvFieldName = "_Prv_" & FieldName
        If Not DT.Columns.Contains(PrvFieldName) Then DT.Columns.Add(PrvFieldName, Type.GetType("System.String"))
        ' An empty name asks for the default count column, while Nothing adds no count at all.
        If iChildFieldName IsNot Nothing AndAlso iChildFieldName = "" Then iChildFieldName = "_iChild_" & FieldName
        If iChildFieldName IsNot Nothing AndAlso Not DT.Columns.Contains(iChildFieldName) Then
            Dim DC As New DataColumn(iChildFieldName, Type.GetType("System.Int32"))
            DC.DefaultValue = 0
            DT.Columns.Add(DC)
        End If
        Dim iRow As Integer, i As Integer
        For iRow = 0 To DT.Rows.Count - 1
            For i = iRow - 1 To 0 Step -1
                If CStr(DT.Rows(iRow)(FieldName)).StartsWith(CStr(DT.Rows(i)(FieldName))) Then
                    DT.Rows(iRow)(PrvFieldName) = CStr(DT.Rows(i)(FieldName))
                    If iChildFieldName IsNot Nothing Then DT.Rows(i)(iChildFieldName) += 1
                    Exit For
                End If
            Next
        Next

        Return DT
    End Function

End Class

Namespace DbClass
''' <summary>
''' Two strings are compared case-insensitively with invariant-culture rules; any other pair goes to
''' the default comparer.
''' </summary>
Public Class IgnoreCaseComparer
    Implements IComparer

    Private m_compareInfo As CompareInfo

    Public Sub New()
        m_compareInfo = CultureInfo.InvariantCulture.CompareInfo
    End Sub

    Public Function Compare(a As Object, b As Object) As Integer Implements IComparer.Compare
        Dim s1 As String = CType(a, String)
        Dim s2 As String = CType(b, String)
        If Not s1 Is Nothing And Not s2 Is Nothing Then
            Return m_compareInfo.Compare(s1, s2, CompareOptions.IgnoreCase)
        Else
            Return Comparer.Default.Compare(a, b)
        End If
    End Function

End Class
End Namespace 'DbClass

Public Class FileFun
    ''' <summary>
    ''' The text is decoded with Encoding.Default. An empty file gives "", and a missing file or any
    ''' error gives Nothing.
    ''' </summary>
    Public Shared Function ReadTextFile(FName As String) As String
        Try
            If File.Exists(FName) Then
                Dim TextfileStream = File.OpenRead(FName)  '2007/01/08 change
                If TextfileStream.Length > 0 Then
                    Dim B(TextfileStream.Length - 1) As Byte
                    TextfileStream.Read(B, 0, TextfileStream.Length)
                    TextfileStream.Close()
                    Return Encoding.Default.GetString(B)
                End If
                TextfileStream.Close()
                Return ""
            End If
        Catch ex As Exception
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' XmlFile may list several paths separated by "|". The first file with a matching key wins,
    ''' and an unreadable file is skipped. A name containing an apostrophe is refused because it
    ''' would end the quoted XPath literal.
    ''' </summary>
    Public Shared Function GetAppSet(AppSettingName As String, Optional XmlFile As String = "Web.config") As String 'AppSettings, ConnectionStrings
        If AppSettingName <> "" AndAlso Not AppSettingName.Contains("'") Then
            Dim XmlFiles As String() = XmlFile.Split("|")
            For i As Integer = 0 To XmlFiles.Length - 1
                Try
                    Dim settings As New XmlReaderSettings()
                    ' DTDs are refused and no resolver is set, so no external content is loaded
                    ' while parsing.
                    settings.DtdProcessing = DtdProcessing.Prohibit
                    settings.XmlResolver = Nothing
                    Using reader As XmlReader = XmlReader.Create(XmlFiles(i), settings)
                        Dim doc As New XPathDocument(reader)
                        Dim nav As XPathNavigator = doc.CreateNavigator()
                        Dim iter As XPathNodeIterator = nav.Select("/configuration/appSettings/add[@key='" & AppSettingName & "']")
                        ' MoveNext moves to the first matching add element, whose value attribute
                        ' is returned.
                        If iter.Current.HasChildren AndAlso iter.MoveNext() Then
                            Return iter.Current.GetAttribute("value", "")
                        End If
                    End Using

                Catch ex As Exception

                End Try
            Next
        End If

        Return Nothing
    End Function

End Class

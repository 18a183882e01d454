Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports Xunit

Public Class DbFunTests

    Private Shared Function Params() As DbClass.ParameterCollection
        Dim P As New DbClass.ParameterCollection
        P.Add(New SqlParameter("@Id", 1))
        P.Add(New SqlParameter("@Name", "A"))
        Return P
    End Function

    <Fact>
    Public Sub GetSQLBuildsEachStatement()
        Assert.Equal("INSERT INTO T (Id, Name) VALUES (@Id, @Name)", DbFun.GetSQL(Params(), "Insert", "T"))
        Assert.Equal("UPDATE T SET Name=@Name WHERE Id=@Id", DbFun.GetSQL(Params(), "u", "T", 1))
        Assert.Equal("DELETE T WHERE Id=@Id", DbFun.GetSQL(Params(), "D", "T", 1))
        Assert.Equal("SELECT * FROM T WHERE Id=@Id AND Name=@Name", DbFun.GetSQL(Params(), "S", "T"))
        Assert.Equal("Id, Name|@Id, @Name", DbFun.GetSQL(Params()))
        Assert.Equal("Name=@Name|Id=@Id", DbFun.GetSQL(Params(), "U", Nothing, 1))
        Assert.Equal("|Id=@Id AND Name=@Name", DbFun.GetSQL(Params(), "D"))
        Assert.Equal("INSERT INTO T (@Id, @Name) VALUES (@Id, @Name)", DbFun.GetSQL(Params(), "I", "T", 0, 0))
    End Sub

    <Fact>
    Public Sub ParameterCollectionFindsNamesIgnoringCase()
        Dim P As DbClass.ParameterCollection = Params()
        Assert.Equal("@Name", CType(P("@NAME"), SqlParameter).ParameterName)
        Assert.Null(P("@None"))
        Assert.True(P.Contains("@id"))
        Assert.False(P.Contains("@x"))
        Assert.Equal(1, P.IndexOf("@name"))
        Assert.Equal(-1, P.IndexOf("@x"))
        P("@name") = New SqlParameter("@Name", "B")
        Assert.Equal(2, P.Count)
        Assert.Equal("B", CType(P("@Name"), SqlParameter).Value)
        P.RemoveAt("@ID")
        P.RemoveAt("@x")
        Assert.Equal(1, P.Count)
        Assert.Equal(0, P.IndexOf("@Name"))
    End Sub

    <Fact>
    Public Sub ParameterCollectionObjectMembersUseEntries()
        Dim P As DbClass.ParameterCollection = Params()
        Dim Name As SqlParameter = P("@Name"), Other As New SqlParameter("@id", 1)
        Assert.True(P.Contains(Name))
        Assert.Equal(1, P.IndexOf(Name))
        Assert.False(P.Contains(Other))
        Assert.Equal(-1, P.IndexOf(Other))
        P.Insert(0, New SqlParameter("@Z", 2))
        Assert.Equal(0, P.IndexOf("@z"))
        P.Remove(P("@Id"))
        Assert.Equal(2, P.Count)
        Dim Ary(1) As SqlParameter
        P.CopyTo(Ary, 0)
        Assert.Equal({"@Z", "@Name"}, Ary.Select(Function(x) x.ParameterName).ToArray())
    End Sub

    <Fact>
    Public Sub AddTopRowDTInsertsFirstRow()
        Dim DT As New DataTable
        DT.Columns.Add("Id", GetType(Integer)) : DT.Columns.Add("Name")
        DT.Rows.Add(5, "E")
        DbFun.AddTopRowDT(DT, "0", "(all)")
        Assert.Equal("0,(all);5,E", StrFun.DTToStr(DT))
        DbFun.AddTopRowDT(DT, "x", "bad id", "no column")
        Assert.Equal(",bad id", StrFun.FDToStr(DT.Rows(0)))
        Assert.Equal(3, DT.Rows.Count)
        Assert.Null(DbFun.AddTopRowDT(Nothing, "1"))
    End Sub

    <Fact>
    Public Sub GetCmdTimeOutReadsConnStrThenAppSettings()
        Assert.Equal(60, DbFun.GetCmdTimeOut("Data Source=x;Command Timeout=60;User ID=u"))
        Assert.Equal(30, DbFun.GetCmdTimeOut("Data Source=x;command timeout = '30'"))
        Assert.Equal(-1, DbFun.GetCmdTimeOut("Data Source=x;Command Timeout=abc"))
        Assert.Equal(45, DbFun.GetCmdTimeOut("Data Source=x"))
    End Sub

    Private Shared Function Tree(ParamArray Codes() As String) As DataTable
        Dim DT As New DataTable
        DT.Columns.Add("Code")
        For Each C As String In Codes : DT.Rows.Add(C) : Next
        Return DT
    End Function

    <Fact>
    Public Sub TableAddPrvLinksParentsAndCountsChildren()
        Dim DT As DataTable = DbFun.TableAddPrv(Tree("01", "0101", "010101", "0102", "02"), "Code", , "")
        Assert.Equal(";01;0101;01;", StrFun.DTToStr(DT, "_Prv_Code"))
        Assert.Equal("2;1;0;0;0", StrFun.DTToStr(DT, "_iChild_Code"))
        DT = DbFun.TableAddPrv(Tree("1", "11", "2"), "Code", "Up", "Kids")
        Assert.Equal(",1;1,0;,0", StrFun.DTToStr(DT, "Up,Kids"))
        DT = DbFun.TableAddPrv(Tree("1", "11"), "Code")
        Assert.Equal(2, DT.Columns.Count)
        Assert.Equal(1, DbFun.TableAddPrv(Tree("1"), "NoSuch").Columns.Count)
    End Sub

    <Fact>
    Public Sub ConfigAndTextFiles()
        Dim Dir As String = Path.Combine(Path.GetTempPath(), "tf_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Dir)
        Dim F1 As String = Path.Combine(Dir, "a.config"), F2 As String = Path.Combine(Dir, "b.config")
        File.WriteAllText(F1, "<configuration><appSettings><add key=""One"" value=""1""/></appSettings></configuration>")
        File.WriteAllText(F2, "<configuration><appSettings><add key=""One"" value=""x""/><add key=""Two"" value=""2""/></appSettings></configuration>")
        Dim Files As String = Path.Combine(Dir, "missing.config") & "|" & F1 & "|" & F2
        Assert.Equal("1", FileFun.GetAppSet("One", Files))
        Assert.Equal("2", FileFun.GetAppSet("Two", Files))
        Assert.Null(FileFun.GetAppSet("Three", Files))
        Assert.Null(FileFun.GetAppSet("O'ne", Files))

        Dim T As String = Path.Combine(Dir, "t.txt")
        File.WriteAllText(T, "line1" & vbCrLf & "line2")
        Assert.Equal("line1" & vbCrLf & "line2", FileFun.ReadTextFile(T))
        File.WriteAllText(T, "")
        Assert.Equal("", FileFun.ReadTextFile(T))
        Assert.Null(FileFun.ReadTextFile(Path.Combine(Dir, "none.txt")))
        Directory.Delete(Dir, True)
    End Sub

    <Fact>
    Public Sub IgnoreCaseComparerOrdersKeys()
        Dim L As New SortedList(New DbClass.IgnoreCaseComparer)
        L.Add("b", 2) : L.Add("A", 1)
        Assert.Equal("A", L.GetKey(0))
        Assert.Equal(2, L("B"))
        Assert.Throws(Of ArgumentException)(Sub() L.Add("a", 3))
        Assert.True(New DbClass.IgnoreCaseComparer().Compare(Nothing, "a") < 0)
    End Sub

End Class

Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports Xunit

' MsDbFun against the SQL Server stand-in (stubs/SqlServer), started by SqlServerHost.
Public Class MsDbFunTests
    Implements IDisposable

    Public Sub New()
        SqlServerHost.Use()
        MsDbFun.GetDbExec("CREATE TABLE Person (Id int, Name nvarchar(20), Born datetime, Score float)")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SqlServerHost.Use()
        MsDbFun.GetDbExec("DROP TABLE Person")
        MsDbFun.DefConnStr = Nothing
    End Sub

    Friend Shared Function P(ParamArray NameValues() As Object) As DbClass.ParameterCollection
        Dim C As New DbClass.ParameterCollection
        For i As Integer = 0 To NameValues.Length - 1 Step 2
            C.Add(New SqlParameter(CStr(NameValues(i)), NameValues(i + 1)))
        Next
        Return C
    End Function

    <Fact>
    Public Sub SqlTextWithParameters()
        Assert.Equal(1, MsDbFun.GetDbExec("INSERT INTO Person (Id, Name, Born, Score) VALUES (@Id, @Name, @Born, @Score)", P("@Id", 1, "@Name", "Ann", "@Born", #3/5/1990 10:20:30 AM#, "@Score", 1.5)))
        Assert.Equal(1, MsDbFun.GetDbExec("INSERT INTO Person (Id, Name) VALUES (@Id, @Name)", P("@Id", 2, "@Name", DBNull.Value)))
        Assert.Equal(2, MsDbFun.GetDbExec("UPDATE Person SET Score = 2"))
        Assert.Equal(2, MsDbFun.GetDbVal("SELECT COUNT(*) FROM Person"))
        Dim Row As SortedList = MsDbFun.GetDbRow("SELECT * FROM Person WHERE Id=@Id", P("@Id", 1))
        Assert.Equal("Ann", Row("NAME"))
        Assert.Equal(#3/5/1990 10:20:30 AM#, Row("born"))
        Assert.Equal(2.0, Row("Score"))
        Assert.Equal("Born,Id,Name,Score", String.Join(",", Row.Keys.Cast(Of String)))
        Row = MsDbFun.GetDbRow("SELECT Name, Id AS name FROM Person WHERE Id=1")
        Assert.Equal(1, Row.Count)
        Assert.Equal("Ann", Row("Name"))
        Row = MsDbFun.GetDbRow("SELECT Id, Name FROM Person WHERE Id=@Id", P("@Id", 9))
        Assert.Equal(2, Row.Count)
        Assert.True(IsDBNull(Row("id")) AndAlso IsDBNull(Row("name")))
        Assert.Equal("1,Ann;2,", StrFun.DTToStr(MsDbFun.GetDbTable("SELECT Id, Name FROM Person WHERE Id >= @Id ORDER BY Id", P("@Id", 1), , , 30)))
        Assert.Equal(208, Assert.Throws(Of SqlException)(Function() MsDbFun.GetDbVal("SELECT * FROM NoTable")).Number)
    End Sub

    <Fact>
    Public Sub CallersConnectionTransactionAndStopFlag()
        Dim Conn As SqlConnection = MsDbFun.NewConn()
        Conn.Open()
        Dim Tr As SqlTransaction = Conn.BeginTransaction()
        MsDbFun.GetDbExec("INSERT INTO Person (Id) VALUES (@Id)", P("@Id", 7), Conn, Tr)
        Assert.Equal(1, MsDbFun.GetDbVal("SELECT COUNT(*) FROM Person", , Conn, Tr))
        Tr.Rollback()
        Assert.Equal(ConnectionState.Open, Conn.State)
        Assert.Equal(0, MsDbFun.GetDbVal("SELECT COUNT(*) FROM Person"))
        Tr = Conn.BeginTransaction()
        MsDbFun.GetDbExec("INSERT INTO Person (Id) VALUES (8)", , Conn, Tr)
        Tr.Commit()
        Assert.True(MsDbFun.CloseConn(Conn))
        Assert.Null(Conn)
        Assert.Equal(8, MsDbFun.GetDbVal("SELECT Id FROM Person"))

        MsDbFun.DbStopFlag = True
        Assert.Equal(0, MsDbFun.GetDbExec("DELETE FROM Person"))
        Assert.Equal(0, MsDbFun.GetDbRow("SELECT * FROM Person").Count)
        Assert.Null(MsDbFun.GetDbTable("SELECT * FROM Person"))
        Assert.Equal("SELECT * FROM Person", MsDbFun.LastSQL)
        MsDbFun.DbStopFlag = False
        Assert.Equal(1, MsDbFun.GetDbVal("SELECT COUNT(*) FROM Person"))
    End Sub

    <Fact>
    Public Sub PreparedCommands()
        Dim Cmd As New SqlCommand("INSERT INTO Person (Id, Name) VALUES (@Id, @Name)")
        Cmd.Parameters.AddWithValue("@Id", 3) : Cmd.Parameters.AddWithValue("@Name", "Cy")
        Assert.Equal(1, MsDbFun.GetDbExec(Cmd))
        Cmd = New SqlCommand("SELECT Name FROM Person WHERE Id=@Id")
        Cmd.Parameters.AddWithValue("@Id", 3)
        Assert.Equal("Cy", MsDbFun.GetDbVal(Cmd))
        Dim Conn As SqlConnection = MsDbFun.NewConn()
        Cmd = New SqlCommand("SELECT Id, Name FROM Person")
        Assert.Equal("Cy", MsDbFun.GetDbRow(Cmd, Conn)("NAME"))
        Assert.Same(Conn, Cmd.Connection)
        Assert.Equal("3,Cy", StrFun.DTToStr(MsDbFun.GetDbTable(New SqlCommand("SELECT Id, Name FROM Person"), Conn)))
        Assert.Equal("Cy", MsDbFun.GetDbVal(New SqlCommand("SELECT Name FROM Person"), Conn, , -2))
        Assert.Equal("Cy", MsDbFun.GetDbVal(New SqlCommand("SELECT Name FROM Person"), , , -2))
        MsDbFun.CloseConn(Conn)
    End Sub

    <Fact>
    Public Sub GeneratedStatements()
        Assert.Equal(1, MsDbFun.GetDbExec(P("@Id", 4, "@Name", "Di"), "Person"))
        Assert.Equal(1, MsDbFun.GetDbExec(P("@Id", 5, "@Name", "Ed"), "Person", "I"))
        Assert.Equal(1, MsDbFun.GetDbExec(P("@Id", 4, "@Name", "Dee"), "Person", "U", 1))
        Assert.Equal(4, MsDbFun.GetDbVal(P("@Id", 4), "Person", "S"))
        Assert.Equal("Dee", MsDbFun.GetDbRow(P("@Id", 4), "Person", "S")("Name"))
        Assert.Equal(1, MsDbFun.GetDbTable(P("@Name", "Ed"), "Person", "S").Rows.Count)
        Assert.Equal(1, MsDbFun.GetDbExec(P("@Id", 5), "Person", "D", 1))
        Assert.Equal("4,Dee", StrFun.DTToStr(MsDbFun.GetDbTable("SELECT Id, Name FROM Person")))
    End Sub

    <Fact>
    Public Sub LastStatementAgain()
        MsDbFun.GetDbExec("INSERT INTO Person (Id, Name) VALUES (@Id, @Name)", P("@Id", 6, "@Name", "Fa"))
        Assert.Equal(1, MsDbFun.RunLastDbExec())
        Assert.Equal(2, MsDbFun.GetDbVal("SELECT COUNT(*) FROM Person WHERE Id=@Id", P("@Id", 6)))
        MsDbFun.GetDbExec("INSERT INTO Person (Id, Name) VALUES (7, 'Go')")
        Assert.Equal(1, MsDbFun.RunLastDbExec())
        MsDbFun.GetDbVal("SELECT COUNT(*) FROM Person WHERE Id=@Id", P("@Id", 7))
        Assert.Equal(2, MsDbFun.RunLastDbVal())
        MsDbFun.GetDbRow("SELECT Name FROM Person WHERE Id=@Id", P("@Id", 6))
        Assert.Equal("Fa", MsDbFun.RunLastDbRow()("Name"))
        MsDbFun.GetDbTable("SELECT Id FROM Person WHERE Id>@Id ORDER BY Id", P("@Id", 6))
        Assert.Equal("7;7", StrFun.DTToStr(MsDbFun.RunLastDbTable()))
        Dim Cmd As New SqlCommand("SELECT COUNT(*) FROM Person WHERE Id=@Id")
        Cmd.Parameters.AddWithValue("@Id", 7)
        MsDbFun.GetDbVal(Cmd)
        Assert.Equal(2, MsDbFun.RunLastDbVal())
        ' Each thread has its own last statement.
        Dim Other As New Threading.Thread(Sub() MsDbFun.GetDbVal("SELECT 1"))
        Other.Start() : Other.Join()
        Assert.Equal(2, MsDbFun.RunLastDbVal())
    End Sub

    <Fact>
    Public Sub FailedStatementsReleaseTheirConnection()
        MsDbFun.DefConnStr = SqlServerHost.ConnStr & ";Max Pool Size=1;Connect Timeout=3"
        Assert.Throws(Of SqlException)(Function() MsDbFun.GetDbVal("SELECT * FROM NoTable"))
        Assert.Throws(Of SqlException)(Function() MsDbFun.GetDbRow("SELECT * FROM NoTable"))
        Assert.Throws(Of SqlException)(Function() MsDbFun.GetDbExec(New SqlCommand("SELECT * FROM NoTable")))
        Assert.Equal(0, MsDbFun.GetDbVal("SELECT COUNT(*) FROM Person"))
    End Sub

    <Fact>
    Public Sub SequenceNumbers()
        For Id As Integer = 1 To 3 : MsDbFun.GetDbExec("INSERT INTO Person (Id) VALUES (" & Id & ")") : Next
        Assert.Equal(4, MsDbFun.GetDbTableInc("Person", "Id"))
        Assert.Equal(4, MsDbFun.GetDbVal("SELECT Id FROM Person_Id_Inc"))
        Assert.Equal(5, MsDbFun.GetDbTableInc("Person", "Id"))
        Assert.Equal(10, MsDbFun.GetDbTableInc("Person", "Id", 10))
        Assert.Equal(4, MsDbFun.GetDbTableInc("Person", "Id", 1, True))
        Assert.Equal(5, MsDbFun.GetDbTableInc("Person", "Id"))
        MsDbFun.GetDbExec("DROP TABLE Person_Id_Inc")
    End Sub

    <Fact>
    Public Sub SequenceNumbersAYear()
        MsDbFun.GetDbExec("CREATE TABLE Doc (Yr smallint, No int); INSERT INTO Doc VALUES (2024, 1); INSERT INTO Doc VALUES (2024, 2); INSERT INTO Doc VALUES (2025, 7)")
        Assert.Equal(3, MsDbFun.GetDbTableYearInc("Doc", "Yr", 2024, "No"))
        Assert.Equal(8, MsDbFun.GetDbTableYearInc("Doc", "Yr", 2025, "No"))
        Assert.Equal(4, MsDbFun.GetDbTableYearInc("Doc", "Yr", 2024, "No"))
        Assert.Equal(1, MsDbFun.GetDbTableYearInc("Doc", "Yr", 2026, "No"))
        Assert.Equal(1, MsDbFun.GetDbVal("SELECT No FROM Doc_Yr_No_Inc WHERE Yr=2026"))
        MsDbFun.GetDbExec("DROP TABLE Doc; DROP TABLE Doc_Yr_No_Inc")
    End Sub

    <Fact>
    Public Sub DuplicateNumbersAndFieldValues()
        MsDbFun.GetDbExec("INSERT Person (Id, Name) VALUES (1, 'A''n'); INSERT Person (Id, Name) VALUES (2, 'Bo')")
        Assert.Equal(1, MsDbFun.ChkExistNo("Person", "Name", "A'n", Nothing, Nothing))
        Assert.Equal(0, MsDbFun.ChkExistNo("Person", "Name", "A'n", "Id", "2"))
        Assert.Equal(1, MsDbFun.ChkExistNo("Person", "Name", "Bo", "Id", "2", "Score IS NULL"))
        Assert.Equal(1, MsDbFun.ChkExistNo("Person", "Name", "A'n", Nothing, Nothing, Nothing, "Id", "2"))
        Assert.Null(MsDbFun.ChkExistNo("Person", "Name", "A'n", Nothing, Nothing, Nothing, "Id", "1"))
        Assert.Null(MsDbFun.ChkExistNo("Person", "Name", "Bo", Nothing, Nothing, Nothing, "Id", Nothing, "Id > 1"))

        Assert.Equal("Bo", MsDbFun.GetDbFieldVal("Name", "Person", "Id=2"))
        Assert.Equal(1, MsDbFun.GetDbFieldVal("Id", "Person", Nothing))
        Assert.Null(MsDbFun.GetDbFieldVal("NoField", "Person", Nothing))
        MsDbFun.GetDbExec("DELETE Person WHERE Id=1")
        Assert.Equal(2, MsDbFun.GetDbFieldVal("Id", "Person", ""))
    End Sub

End Class

' GetSqlConnStr's console rules, and connections opened on what they find.
Public Class SqlConnStrTests
    Inherits ConfigFolderTests

    <Fact>
    Public Sub WebConfigHereOrAbove()
        WriteConfig(Path.Combine(Root, "a", "Web.config"), "OleDBConnStr", "Provider=P;Data Source=o;Initial Catalog=d", "SqlDBConnStr", SqlServerHost.ConnStr)
        Directory.SetCurrentDirectory(Path.Combine(Root, "a"))
        Assert.Equal(SqlServerHost.ConnStr, MsDbFun.GetSqlConnStr())
        Directory.SetCurrentDirectory(Path.Combine(Root, "a", "b"))
        Dim Conn As SqlClient.SqlConnection = MsDbFun.NewConn(, "Other")
        Assert.Equal(SqlServerHost.ConnStr.Replace("Test", "Other"), Conn.ConnectionString)
        Conn.Open()
        Assert.Equal(ConnectionState.Open, Conn.State)
        Assert.True(MsDbFun.CloseConn(Conn))
        Assert.Null(Conn)
        WriteConfig(Path.Combine(Root, "a", "Web.config"), "OleDBConnStr", "Provider=P;Data Source=o;Initial Catalog=d")
        Assert.Equal("Provider=P;server=o;database=d", MsDbFun.GetSqlConnStr())
    End Sub

    <Fact>
    Public Sub DefConnStrRules()
        WriteConfig(Path.Combine(Root, "a", "my.config"), "Mine", "server=m;database=x")
        WriteConfig(Path.Combine(Root, "a", "Web.config"), "Mine", "server=w", "SqlDBConnStr", "server=s")
        Directory.SetCurrentDirectory(Path.Combine(Root, "a"))
        MsDbFun.DefConnStr = "@Mine=my.config"
        Assert.Equal("server=m;database=x", MsDbFun.GetSqlConnStr())
        Assert.Equal("server=m;database=x", MsDbFun.GetSqlConnStr())
        MsDbFun.DefConnStr = "@Mine"
        Assert.Equal("server=w", MsDbFun.GetSqlConnStr())
        MsDbFun.DefConnStr = "server=def;Initial Catalog=a"
        Assert.Equal("server=def;Initial Catalog=b", MsDbFun.GetSqlConnStr(, "b"))
        MsDbFun.DefDBName = "c"
        Assert.Equal("server=def;Initial Catalog=c", MsDbFun.GetSqlConnStr())
        Assert.Equal("server=given;database=c", MsDbFun.GetSqlConnStr("server=given;database=z"))
    End Sub

    <Fact>
    Public Sub BuiltInDefault()
        Directory.SetCurrentDirectory(Path.Combine(Root, "a", "b", "c", "d"))
        Assert.Equal("server='(local)'; user id='sa'; password=''; database='Northwind'; Connect Timeout='30'", MsDbFun.GetSqlConnStr())
        Assert.Equal("server='(local)'; user id='sa'; password=''; database=Shop; Connect Timeout='30'", MsDbFun.GetSqlConnStr(, "Shop"))
    End Sub

End Class

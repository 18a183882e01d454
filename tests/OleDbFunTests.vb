Imports System.IO
Imports Xunit

' A folder tree for config files; the current folder is restored and the connection settings cleared.
Public MustInherit Class ConfigFolderTests
    Implements IDisposable

    ''' <summary>
    ''' Captured when the fixture is constructed, before any test changes folder, so Dispose can put
    ''' the process back. The current directory is process-wide, and the assembly disables test
    ''' parallelization.
    ''' </summary>
    Protected ReadOnly OldDir As String = Directory.GetCurrentDirectory()
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets a fresh folder, and config files
    ''' written by one test are not seen by another.
    ''' </summary>
    Protected ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "tf_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        ' Creates the whole a/b/c/d chain in one call. Tests move to different depths to show that
        ' a config file in a parent folder is still found from below.
        Directory.CreateDirectory(Path.Combine(Root, "a", "b", "c", "d"))
        ClearSettings()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The current directory has to move out of the tree before Delete removes it, because
        ' tests leave it inside Root.
        Directory.SetCurrentDirectory(OldDir)
        Directory.Delete(Root, True)
        ClearSettings()
    End Sub

    Private Shared Sub ClearSettings()
        ' These settings are shared and outlive a test, so they are cleared both before and after
        ' each test.
        OleDbFun.DefConnStr = Nothing : OleDbFun.DefDBName = Nothing
        MsDbFun.DefConnStr = Nothing : MsDbFun.DefDBName = Nothing
    End Sub

    ''' <summary>
    ''' The arguments must come in key, value pairs.
    ''' </summary>
    Friend Shared Sub WriteConfig(FileName As String, ParamArray KeyValues() As String)
        Dim S As String = "<configuration><appSettings>"
        For i As Integer = 0 To KeyValues.Length - 1 Step 2
            S &= "<add key=""" & KeyValues(i) & """ value=""" & KeyValues(i + 1) & """/>"
        Next
        File.WriteAllText(FileName, S & "</appSettings></configuration>")
    End Sub
End Class

' OLE DB is not in Mono, so only the connection string rules run here; no OleDbConnection is made.
Public Class OleDbFunTests
    Inherits ConfigFolderTests

    <Fact>
    Public Sub GetOleConnStrReadsWebConfig()
        ' SqlDBConnStr is written too, and the assertions expect OleDBConnStr to win when both
        ' keys exist.
        WriteConfig(Path.Combine(Root, "a", "Web.config"), "OleDBConnStr", "Provider=SQLOLEDB;Data Source=s1;Initial Catalog=d1", "SqlDBConnStr", "server=s2")
        Directory.SetCurrentDirectory(Path.Combine(Root, "a"))
        Assert.Equal("Provider=SQLOLEDB;Data Source=s1;Initial Catalog=d1", OleDbFun.GetOleConnStr())
        ' A database name replaces only the Initial Catalog part. DefDBName does the same when no
        ' name is passed. A given string with an empty name comes back unchanged.
        Assert.Equal("Provider=SQLOLEDB;Data Source=s1;Initial Catalog=X", OleDbFun.GetOleConnStr(, "X"))
        OleDbFun.DefDBName = "Y"
        Assert.Equal("Provider=SQLOLEDB;Data Source=s1;Initial Catalog=Y", OleDbFun.GetOleConnStr())
        Assert.Equal("Data Source=given", OleDbFun.GetOleConnStr("Data Source=given", ""))
    End Sub

    <Fact>
    Public Sub GetOleConnStrTurnsSqlDBConnStrIntoOleDb()
        WriteConfig(Path.Combine(Root, "a", "Web.config"), "SqlDBConnStr", "server=s2;database=d2;uid=u")
        Directory.SetCurrentDirectory(Path.Combine(Root, "a", "b"))
        ' Run from a/b, this reads a/Web.config. The expected result renames server to Data Source
        ' and database to Initial Catalog, keeps uid in place and appends the provider last.
        Assert.Equal("Data Source=s2;Initial Catalog=d2;uid=u;Provider=SQLOLEDB", OleDbFun.GetOleConnStr())
        Assert.Equal("Data Source=s2;Initial Catalog=Z;uid=u;Provider=SQLOLEDB", OleDbFun.GetOleConnStr(, "Z"))
    End Sub

    <Fact>
    Public Sub GetOleConnStrFromDefConnStr()
        WriteConfig(Path.Combine(Root, "a", "other.config"), "Mine", "Provider=P;Data Source=m")
        WriteConfig(Path.Combine(Root, "a", "Web.config"), "Mine", "Provider=P;Data Source=w", "OleDBConnStr", "Provider=P;Data Source=o")
        Directory.SetCurrentDirectory(Path.Combine(Root, "a"))
        ' "@Key=file" reads Key from the named config file. "@Key" reads it from Web.config. Any
        ' other text is taken as the connection string itself.
        OleDbFun.DefConnStr = "@Mine=other.config"
        Assert.Equal("Provider=P;Data Source=m", OleDbFun.GetOleConnStr())
        Assert.Equal("Provider=P;Data Source=m", OleDbFun.GetOleConnStr())
        OleDbFun.DefConnStr = "@Mine"
        Assert.Equal("Provider=P;Data Source=w", OleDbFun.GetOleConnStr())
        OleDbFun.DefConnStr = "Provider=P;Data Source=def"
        Assert.Equal("Provider=P;Data Source=def", OleDbFun.GetOleConnStr())
    End Sub

    <Fact>
    Public Sub GetOleConnStrDefaultsWithoutConfig()
        ' No config file is written in this test, so the built-in default string is expected.
        Directory.SetCurrentDirectory(Path.Combine(Root, "a", "b", "c", "d"))
        Assert.Equal("Provider='SQLOLEDB';Data Source='(local)';User ID='sa';Password='';Initial Catalog='Northwind';Connect Timeout=30;Command Timeout=60;", OleDbFun.GetOleConnStr())
    End Sub

End Class

Imports System.IO

' Starts the SQL Server stand-in once, in-process, on a free port of 127.0.0.1.
Friend Module SqlServerHost
    Public ReadOnly DbFile As String = Path.Combine(Path.GetTempPath(), "toolsfun_" & Guid.NewGuid().ToString("N") & ".db")
    Public ReadOnly Port As Integer = New SqlServer.TdsServer(DbFile).Start(0)
    Public ReadOnly ConnStr As String = "Data Source=127.0.0.1," & Port & ";Initial Catalog=Test;User ID=sa;Password=x"

    ''' <summary>Points MsDbFun at the stand-in and clears its shared state.</summary>
    Public Sub Use()
        MsDbFun.DefConnStr = ConnStr : MsDbFun.DefDBName = Nothing : MsDbFun.DbStopFlag = False
    End Sub
End Module

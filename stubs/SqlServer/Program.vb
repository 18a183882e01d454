' Stand-in for Microsoft SQL Server, for the tests and the example: a TDS listener on 127.0.0.1
' that runs every statement on one SQLite database (see TdsServer.vb).
' Started as: mono SqlServer.exe PORT DBFILE
Imports System.Threading

Module Program
    Sub Main(Args As String())
        Dim Server As New TdsServer(Args(1))
        Console.WriteLine("Listening on 127.0.0.1:" & Server.Start(CInt(Args(0))))
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module

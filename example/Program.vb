' ToolsFun's example, a console caller: MsDbFun finds the connection string by its console rules
' (the Web.config in the current folder, or DefConnStr from the first argument), then the example
' creates a table, adds rows numbered by GetDbTableInc, reads them back and prints them.
Imports System.Data.SqlClient

Module Program
    Sub Main(Args As String())
        If Args.Length > 0 Then MsDbFun.DefConnStr = Args(0)
        MsDbFun.GetDbExec("CREATE TABLE Fruit (Id int, Name nvarchar(20), Price float)")
        For Each Name As String In {"Apple", "Banana", "Cherry"}
            Dim Params As New DbClass.ParameterCollection
            Params.Add(New SqlParameter("@Id", MsDbFun.GetDbTableInc("Fruit", "Id")))
            Params.Add(New SqlParameter("@Name", Name))
            Params.Add(New SqlParameter("@Price", Name.Length * 1.5))
            MsDbFun.GetDbExec(Params, "Fruit")
        Next
        Console.WriteLine(StrFun.DTToStr(MsDbFun.GetDbTable("SELECT Id, Name, Price FROM Fruit ORDER BY Id"), , vbLf, vbTab))
    End Sub
End Module

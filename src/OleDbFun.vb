Imports System
Imports System.Runtime.InteropServices
Imports System.Web
Imports System.Collections
Imports System.Data
Imports System.Data.SqlTypes
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO
Imports System.Configuration

''' <summary>
''' Shared helpers that run SQL through OleDb. They resolve connection strings and run statements in
''' four result shapes: affected-row count, scalar, first row or table. A statement can be given as
''' SQL text, as a prepared command or as a parameter collection. The helpers also record the last
''' statement per thread for logging and re-running, and keep per-table counter tables for sequence
''' numbers. Each execution function opens its own connection only when none is passed in, and
''' closes only a connection it opened itself.
''' </summary>
Public Class OleDbFun
    '最后执行的语句按线程保存,同时运行的请求各用自己的
    <ThreadStatic()> Public Shared LastSQL As String
    ''' <summary>
    ''' Holds the same collection object that was passed in, not a copy. For the command overloads
    ''' it is the command's own Parameters collection, so the RunLast functions clone it before
    ''' reusing it.
    ''' </summary>
    <ThreadStatic()> Public Shared LastParams As IDataParameterCollection
    <ThreadStatic()> Public Shared LastConnStr As String
    ''' <summary>
    ''' Set to Nothing whenever the function opened its own connection, because that connection is
    ''' closed on return. A re-run then builds a fresh connection instead of using a closed one.
    ''' </summary>
    <ThreadStatic()> Public Shared LastConn As OleDbConnection
    ''' <summary>
    ''' Shared by all threads, unlike the fields above. When True, every execution function still
    ''' resolves the connection and writes the log, but skips opening and running. It then returns
    ''' 0, Nothing, an empty SortedList or Nothing, depending on the function.
    ''' </summary>
    Public Shared DbStopFlag As Boolean

    '内建（预制）自定义配置项
    '若配置项为以下内建配置项,则数据库连接字符串可以简化只指定配置项
    '1.完整的数据库连接字符串,需采用标识符格式:Provider=...;Data Source=...;User ID=...;Password=...;Initial Catalog=...;
    '默认OleDB配置项为"OleDBConnStr",默认SQL Server配置项为"SqlDBConnStr"

    Public Shared DefDBName As String
    Public Shared DefConnStr As String

    '以下函数用于获取OleDb数据库连接信息（字符串，连接对象）
    Public Shared Function GetOleConnStr(Optional ByVal DBConnStr As String = Nothing, Optional ByVal DBName As String = Nothing) As String
        ' Set only when the string falls through to the SqlDBConnStr setting, so that the
        ' RepItemStr rewrite below is applied to it.
        Dim IsSQL As Boolean = False
        If DBConnStr = "" Then
            ' Taken only inside an HTTP request, and only when DefConnStr is empty or contains no
            ' '='. Any DefConnStr containing '=' goes to the file-based branch, even inside a
            ' request.
            If HttpContext.Current IsNot Nothing AndAlso (DefConnStr = Nothing OrElse DefConnStr.IndexOf("=") < 0) Then
                If DefConnStr <> "" Then
                    If DefConnStr.StartsWith("@") Then
                        ' For example, "@MainDb" reads the appSettings key MainDb of the running
                        ' application.
                        DBConnStr = ConfigurationSettings.AppSettings(DefConnStr.Substring(1)) '通过配置文件关键字获取连接字符串
                    Else
                        DBConnStr = DefConnStr    '直接取配置字符串
                    End If
                End If
                ' Fallback order is OleDBConnStr, then SqlDBConnStr. IsSQL becomes True whenever
                ' the first is empty, even if the second is empty too.
                If DBConnStr = "" Then
                    DBConnStr = ConfigurationSettings.AppSettings("OleDBConnStr")       'OleDB配置项
                    If DBConnStr = "" Then
                        DBConnStr = ConfigurationSettings.AppSettings("SqlDBConnStr")       'SQL Server配置项
                        IsSQL = True
                    End If
                End If
            Else
                ' A DefConnStr with '=' in it that does not start with '@' or '=' is taken whole
                ' as the connection string, in or out of a request.
                If DefConnStr <> "" AndAlso Not DefConnStr.StartsWith("@") AndAlso Not DefConnStr.StartsWith("=") Then
                    DBConnStr = DefConnStr
                End If
                If DBConnStr = "" Then
                    ' Without a request (or for a file-style DefConnStr), the config file is read
                    ' from disk. The path defaults to Web.config relative to the current
                    ' directory, and the key defaults to DefConnStr itself.
                    Dim WebPath As String = "Web.config", DefKey As String = DefConnStr
                    If DefConnStr <> "" AndAlso DefConnStr.IndexOf("=") >= 0 Then
                        ' The parts before and after the '=' become DefKey and WebPath. For
                        ' example, "@MainDb=conf\app.config" gives key "@MainDb" and file
                        ' "conf\app.config".
                        Dim Strs() As String = StrFun.StrSplitTwo(DefConnStr, "=", CompareMethod.Text)
                        DefKey = Strs(0)
                        WebPath = Strs(1)
                    End If
                    ' Tries the path, then "..\" and "..\..\" in front of it. If none exists, the
                    ' loop ends with "..\..\..\" prefixed and that path is used without a check.
                    Dim k As Integer = 1
                    While k < 4
                        If File.Exists(WebPath) Then Exit While
                        WebPath = "..\" & WebPath
                        k += 1
                    End While
                    ' The key is used only when it starts with '@'. An empty or other key goes
                    ' straight to the default setting names.
                    If DefKey <> "" AndAlso DefKey.StartsWith("@") Then
                        DBConnStr = FileFun.GetAppSet(DefKey.Substring(1), WebPath)
                    End If
                    If DBConnStr = "" Then
                        DBConnStr = FileFun.GetAppSet("OleDBConnStr", WebPath)
                        If DBConnStr = "" Then
                            DBConnStr = FileFun.GetAppSet("SqlDBConnStr", WebPath)
                            IsSQL = True
                        End If
                    End If
                End If
            End If
        End If
        If IsSQL Then
            ' Rewritten by StrFun.RepItemStr using the pairs server/Data Source and
            ' database/Initial Catalog, plus a Provider=SQLOLEDB item, with ';' and '=' as
            ' separators.
            DBConnStr = StrFun.RepItemStr(DBConnStr, "server=Data Source;database=Initial Catalog", "Provider=SQLOLEDB", ";", "=")
        End If
        ' Built-in fallback, used only when every source above produced nothing.
        If DBConnStr = "" Then
            DBConnStr = "Provider='SQLOLEDB';Data Source='(local)';User ID='sa';Password='';Initial Catalog='Northwind';Connect Timeout=30;Command Timeout=60;"
        End If
        ' An explicit DBName wins. Otherwise DefDBName applies to every string this function
        ' returns.
        If DBName = "" AndAlso DefDBName <> "" Then
            DBName = DefDBName
        End If
        If DBName <> "" Then
            ' Replaces the value of the Initial Catalog or database item. The same server settings
            ' can then target another database, and this holds even for a caller's explicit
            ' DBConnStr.
            DBConnStr = StrFun.RepItemStr(DBConnStr, "Initial Catalog;database", DBName, ";", "=")
        End If
        Return DBConnStr
    End Function
    ''' <summary>
    ''' Returns an unopened connection. The execution functions open it on demand and close it with
    ''' CloseConn afterwards.
    ''' </summary>
    Public Shared Function NewConn(Optional ByVal DBConnStr As String = Nothing, Optional ByVal DBName As String = Nothing) As OleDbConnection
        Return New OleDbConnection(GetOleConnStr(DBConnStr, DBName))
    End Function
    ''' <summary>
    ''' ByRef, so the caller's variable becomes Nothing on success. If disposal throws, it returns
    ''' False and leaves the variable unchanged. A Nothing argument returns True.
    ''' </summary>
    Public Shared Function CloseConn(ByRef Conn As OleDbConnection) As Boolean
        Try
            If Not Conn Is Nothing Then
                Conn.Dispose()
                Conn.Close()
                Conn = Nothing
            End If
        Catch ex As Exception
            CloseConn = False
            Exit Function
        End Try
        CloseConn = True
    End Function

    '以下函数用于重新执行最后执行的查询（为程序出错定位提供基础）
    Public Shared Function RunLastDbExec() As Integer
        ' Clones the recorded parameters, because the original objects may still sit in another
        ' collection. It uses LastConn, which makes a new connection when that is Nothing. No
        ' transaction or timeout is carried over, and the re-run itself overwrites the Last fields
        ' with the clone.
        If LastSQL <> Nothing Then
            Return GetDbExec(LastSQL, DbFun.CloneParams(LastParams), LastConn)
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Same re-run as RunLastDbExec, returning the scalar result.
    ''' </summary>
    Public Shared Function RunLastDbVal() As Object
        If LastSQL <> Nothing Then
            Return GetDbVal(LastSQL, DbFun.CloneParams(LastParams), LastConn)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Same re-run, returning the first row as a SortedList.
    ''' </summary>
    Public Shared Function RunLastDbRow() As SortedList
        If LastSQL <> Nothing Then
            Return GetDbRow(LastSQL, DbFun.CloneParams(LastParams), LastConn)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Same re-run, returning the full result table.
    ''' </summary>
    Public Shared Function RunLastDbTable() As DataTable
        If LastSQL <> Nothing Then
            Return GetDbTable(LastSQL, DbFun.CloneParams(LastParams), LastConn)
        End If
        Return Nothing
    End Function

    '以下函数用于执行数据库查询
    Public Shared Function GetDbExec(ByVal SQL As String, Optional ByVal Params As IDataParameterCollection = Nothing, Optional ByRef Conn As OleDbConnection = Nothing, Optional ByRef Transaction As OleDbTransaction = Nothing, Optional ByVal CommandTimeout As Integer = -1) As Integer
        ' Runs SQL as a non-query and returns the affected-row count. The Last fields are set
        ' before anything can fail, so the log and the RunLast functions see a statement even when
        ' it throws.
        Dim Param As OleDbParameter
        LastSQL = SQL
        LastParams = Params
        LastConn = Conn

        ' IsNewConn records ownership. Only a connection created here is closed in Finally.
        Dim IsNewConn As Boolean
        If Conn Is Nothing Then
            Conn = NewConn("")        '获取新的数据库连接
            IsNewConn = True
        Else
            IsNewConn = False
        End If

        LastConnStr = Conn.ConnectionString
        ' Logging happens before execution, so the log also holds statements that later fail or
        ' are skipped by DbStopFlag.
        WriteLog()

        Dim Cmd As OleDbCommand = Nothing
        Try
            If Not DbStopFlag Then
                ' A caller's connection that arrives closed is opened here and, since it is not
                ' owned, stays open after return.
                If Conn.State <> ConnectionState.Open Then
                    Conn.Open()
                End If
                Cmd = New OleDbCommand(SQL, Conn, Transaction)
                ' -1 looks up DbFun.GetCmdTimeOut for the connection string, and any value of 0 or
                ' more is applied. Other negatives, or a negative lookup result, keep the provider
                ' default: -5 changes nothing, while 15 sets 15 seconds.
                Dim nCommandTimeout As Integer = CommandTimeout
                If nCommandTimeout = -1 Then
                    nCommandTimeout = DbFun.GetCmdTimeOut(Conn.ConnectionString)
                End If
                If nCommandTimeout >= 0 Then Cmd.CommandTimeout = nCommandTimeout
                If Not Params Is Nothing Then
                    ' Parameter objects are attached directly, not copied, so a value change on
                    ' them after the call affects later use.
                    For Each Param In Params
                        Cmd.Parameters.Add(Param)
                    Next
                End If
                GetDbExec = Cmd.ExecuteNonQuery
            End If
        Finally
            '出错时也释放参数,并关闭本函数新建的连接
            If Cmd IsNot Nothing Then
                ' Clearing detaches the caller's parameters from this command, so the same
                ' collection can be bound to another command later, even after an error.
                Cmd.Parameters.Clear()
                Cmd.Dispose()
            End If
            If IsNewConn Then CloseConn(Conn)
        End Try
    End Function
    ''' <summary>
    ''' Same flow as GetDbExec but runs ExecuteScalar. It returns the first column of the first row,
    ''' Nothing when there are no rows and DBNull for a NULL value.
    ''' </summary>
    Public Shared Function GetDbVal(ByVal SQL As String, Optional ByVal Params As IDataParameterCollection = Nothing, Optional ByRef Conn As OleDbConnection = Nothing, Optional ByRef Transaction As OleDbTransaction = Nothing, Optional ByVal CommandTimeout As Integer = -1) As Object
        Dim Param As OleDbParameter
        LastSQL = SQL
        LastParams = Params
        LastConn = Conn

        Dim IsNewConn As Boolean
        If Conn Is Nothing Then
            Conn = NewConn("")        '获取新的数据库连接
            IsNewConn = True
        Else
            IsNewConn = False
        End If

        LastConnStr = Conn.ConnectionString
        WriteLog()

        Dim Cmd As OleDbCommand = Nothing
        Try
            If Not DbStopFlag Then
                If Conn.State <> ConnectionState.Open Then
                    Conn.Open()
                End If
                Cmd = New OleDbCommand(SQL, Conn, Transaction)
                Dim nCommandTimeout As Integer = CommandTimeout
                If nCommandTimeout = -1 Then
                    nCommandTimeout = DbFun.GetCmdTimeOut(Conn.ConnectionString)
                End If
                If nCommandTimeout >= 0 Then Cmd.CommandTimeout = nCommandTimeout
                If Not Params Is Nothing Then
                    For Each Param In Params
                        Cmd.Parameters.Add(Param)
                    Next
                End If
                GetDbVal = Cmd.ExecuteScalar
            End If
        Finally
            '出错时也释放参数,并关闭本函数新建的连接
            If Cmd IsNot Nothing Then
                Cmd.Parameters.Clear()
                Cmd.Dispose()
            End If
            If IsNewConn Then CloseConn(Conn)
        End Try
    End Function
    ''' <summary>
    ''' Reads only the first row into a SortedList with keys compared case-insensitively, so callers
    ''' can write row("name") in any case.
    ''' </summary>
    Public Shared Function GetDbRow(ByVal SQL As String, Optional ByVal Params As IDataParameterCollection = Nothing, Optional ByRef Conn As OleDbConnection = Nothing, Optional ByRef Transaction As OleDbTransaction = Nothing, Optional ByVal CommandTimeout As Integer = -1) As SortedList
        Dim Param As OleDbParameter
        LastSQL = SQL
        LastParams = Params
        LastConn = Conn

        ' The Last fields are still recorded for an empty SQL, but no connection is touched and
        ' Nothing is returned.
        If SQL = Nothing Then Return Nothing

        Dim IsNewConn As Boolean
        If Conn Is Nothing Then
            Conn = NewConn("")        '获取新的数据库连接
            IsNewConn = True
        Else
            IsNewConn = False
        End If

        LastConnStr = Conn.ConnectionString
        WriteLog()

        ' Created before the Try, so when DbStopFlag is set the caller gets an empty list, not
        ' Nothing.
        GetDbRow = New SortedList(New DbClass.IgnoreCaseComparer)
        Dim Cmd As OleDbCommand = Nothing, rs As OleDbDataReader = Nothing
        Try
            If Not DbStopFlag Then
                If Conn.State <> ConnectionState.Open Then
                    Conn.Open()
                End If
                Cmd = New OleDbCommand(SQL, Conn, Transaction)
                Dim nCommandTimeout As Integer = CommandTimeout
                If nCommandTimeout = -1 Then
                    nCommandTimeout = DbFun.GetCmdTimeOut(Conn.ConnectionString)
                End If
                If nCommandTimeout >= 0 Then Cmd.CommandTimeout = nCommandTimeout
                If Not Params Is Nothing Then
                    For Each Param In Params
                        Cmd.Parameters.Add(Param)
                    Next
                End If
                rs = Cmd.ExecuteReader
                Dim n As Integer
                '字段名只差大小写时,保留第一个
                If rs.HasRows AndAlso rs.Read Then
                    ' A column without a name, such as an unaliased COUNT(*), is keyed by its
                    ' Integer ordinal, so column 0 gets key 0. A later column whose name differs
                    ' from an earlier one only by case is dropped.
                    For n = 0 To rs.FieldCount - 1
                        If rs.GetName(n) = Nothing Then
                            GetDbRow.Add(n, rs(n))
                        ElseIf Not GetDbRow.Contains(rs.GetName(n)) Then
                            GetDbRow.Add(rs.GetName(n), rs(n))
                        End If
                    Next
                Else
                    ' With no row, every column still gets a key with a DBNull value, so lookups
                    ' by name work without first checking for rows.
                    For n = 0 To rs.FieldCount - 1
                        If rs.GetName(n) = Nothing Then
                            GetDbRow.Add(n, DBNull.Value)
                        ElseIf Not GetDbRow.Contains(rs.GetName(n)) Then
                            GetDbRow.Add(rs.GetName(n), DBNull.Value)
                        End If
                    Next
                End If
            End If
        Finally
            '出错时也关闭读取器、释放参数,并关闭本函数新建的连接
            If rs IsNot Nothing Then rs.Close()
            ' The reader is closed before the command is released and before an owned connection
            ' is closed.
            If Cmd IsNot Nothing Then
                Cmd.Dispose()
                Cmd.Parameters.Clear()
            End If
            If IsNewConn Then CloseConn(Conn)
        End Try
    End Function
    ''' <summary>
    ''' Fill opens a closed connection for its own duration and restores its state, which is why the
    ''' connection is not opened here.
    ''' </summary>
    Public Shared Function GetDbTable(ByVal SQL As String, Optional ByVal Params As IDataParameterCollection = Nothing, Optional ByRef Conn As OleDbConnection = Nothing, Optional ByRef Transaction As OleDbTransaction = Nothing, Optional ByVal CommandTimeout As Integer = -1) As DataTable
        Dim Param As OleDbParameter
        LastSQL = SQL
        LastParams = Params
        LastConn = Conn

        Dim IsNewConn As Boolean
        If Conn Is Nothing Then
            Conn = NewConn("")        '获取新的数据库连接
            IsNewConn = True
        Else
            IsNewConn = False
        End If

        LastConnStr = Conn.ConnectionString
        WriteLog()

        Dim da As OleDbDataAdapter = Nothing
        Try
            If Not DbStopFlag Then
                ' The adapter constructor takes only the SQL and the connection, so the timeout
                ' and the transaction are set on SelectCommand afterwards.
                da = New OleDbDataAdapter(SQL, Conn)
                Dim nCommandTimeout As Integer = CommandTimeout
                If nCommandTimeout = -1 Then
                    nCommandTimeout = DbFun.GetCmdTimeOut(Conn.ConnectionString)
                End If
                If nCommandTimeout >= 0 Then da.SelectCommand.CommandTimeout = nCommandTimeout
                da.SelectCommand.Transaction = Transaction
                If Not Params Is Nothing Then
                    For Each Param In Params
                        da.SelectCommand.Parameters.Add(Param)
                    Next
                End If
                ' Created inside the DbStopFlag check, so a stopped run returns Nothing rather
                ' than an empty table.
                GetDbTable = New DataTable
                da.Fill(GetDbTable)
            End If
        Finally
            '出错时也释放参数,并关闭本函数新建的连接
            If da IsNot Nothing Then da.SelectCommand.Parameters.Clear()
            If IsNewConn Then CloseConn(Conn)
        End Try
    End Function
    ''' <summary>
    ''' An explicit Conn replaces the command's connection. Transaction is assigned only when it is
    ''' not Nothing, so a transaction already set on the command is kept.
    ''' </summary>
    Public Shared Function GetDbExec(ByVal Cmd As OleDbCommand, Optional ByRef Conn As OleDbConnection = Nothing, Optional ByRef Transaction As OleDbTransaction = Nothing, Optional ByVal CommandTimeout As Integer = -1) As Integer
        Dim nCommandTimeout As Integer = CommandTimeout
        If Not Conn Is Nothing Then Cmd.Connection = Conn
        '-2在连接确定后取连接字符串的设定,新建的连接在下面取
        If nCommandTimeout = -2 AndAlso Cmd.Connection IsNot Nothing Then
            nCommandTimeout = DbFun.GetCmdTimeOut(Cmd.Connection.ConnectionString)
        End If
        If Not Transaction Is Nothing Then Cmd.Transaction = Transaction
        Dim IsNewConn As Boolean
        ' Timeout with an existing connection: -1 keeps the command's own CommandTimeout, -2 looks
        ' it up and a value of 0 or more is applied. With a new connection, any negative value is
        ' looked up. Passing the Cmd.Connection property to CloseConn ByRef writes Nothing back
        ' into it, so a command run on a self-opened connection comes back with no connection.
        If Cmd.Connection Is Nothing Then
            Cmd.Connection = NewConn("")                  '获取新的数据库连接
            If nCommandTimeout < 0 Then nCommandTimeout = DbFun.GetCmdTimeOut(Cmd.Connection.ConnectionString)
            If nCommandTimeout >= 0 Then
                Cmd.CommandTimeout = nCommandTimeout
            End If
            IsNewConn = True
        Else
            If nCommandTimeout >= 0 Then
                Cmd.CommandTimeout = nCommandTimeout
            End If
            IsNewConn = False
        End If

        LastSQL = Cmd.CommandText
        ' This is the command's live collection. RunLast clones it because those parameters stay
        ' owned by Cmd.
        LastParams = Cmd.Parameters
        ' Nothing when the connection was created here, because it is closed before return.
        LastConn = If(IsNewConn, Nothing, Cmd.Connection)

        LastConnStr = Cmd.Connection.ConnectionString
        WriteLog()

        Try
            If Not DbStopFlag Then
                If Cmd.Connection.State <> ConnectionState.Open Then
                    Cmd.Connection.Open()
                End If
                GetDbExec = Cmd.ExecuteNonQuery
                ' Disposed only after a successful run. After an exception, or when DbStopFlag is
                ' set, the command is left undisposed.
                Cmd.Dispose()
            End If
        Finally
            '出错时也关闭本函数新建的连接
            If IsNewConn Then CloseConn(Cmd.Connection)
        End Try
    End Function
    ''' <summary>
    ''' Same connection, timeout and ownership handling as the command overload of GetDbExec,
    ''' returning ExecuteScalar's result.
    ''' </summary>
    Public Shared Function GetDbVal(ByVal Cmd As OleDbCommand, Optional ByRef Conn As OleDbConnection = Nothing, Optional ByRef Transaction As OleDbTransaction = Nothing, Optional ByVal CommandTimeout As Integer = -1) As Object
        Dim nCommandTimeout As Integer = CommandTimeout
        If Not Conn Is Nothing Then Cmd.Connection = Conn
        '-2在连接确定后取连接字符串的设定,新建的连接在下面取
        If nCommandTimeout = -2 AndAlso Cmd.Connection IsNot Nothing Then
            nCommandTimeout = DbFun.GetCmdTimeOut(Cmd.Connection.ConnectionString)
        End If
        If Not Transaction Is Nothing Then Cmd.Transaction = Transaction
        Dim IsNewConn As Boolean
        If Cmd.Connection Is Nothing Then
            Cmd.Connection = NewConn("")                  '获取新的数据库连接
            If nCommandTimeout < 0 Then nCommandTimeout = DbFun.GetCmdTimeOut(Cmd.Connection.ConnectionString)
            If nCommandTimeout >= 0 Then
                Cmd.CommandTimeout = nCommandTimeout
            End If
            IsNewConn = True
        Else
            If nCommandTimeout >= 0 Then
                Cmd.CommandTimeout = nCommandTimeout
            End If
            IsNewConn = False
        End If

        LastSQL = Cmd.CommandText
        LastParams = Cmd.Parameters
        LastConn = If(IsNewConn, Nothing, Cmd.Connection)

        LastConnStr = Cmd.Connection.ConnectionString
        WriteLog()

        Try
            If Not DbStopFlag Then
                If Cmd.Connection.State <> ConnectionState.Open Then
                    Cmd.Connection.Open()
                End If
                GetDbVal = Cmd.ExecuteScalar
                Cmd.Dispose()
            End If
        Finally
            '出错时也关闭本函数新建的连接
            If IsNewConn Then CloseConn(Cmd.Connection)
        End Try
    End Function
    ''' <summary>
    ''' Same setup as the other command overloads, with the first-row mapping of the SQL overload of
    ''' GetDbRow.
    ''' </summary>
    Public Shared Function GetDbRow(ByVal Cmd As OleDbCommand, Optional ByRef Conn As OleDbConnection = Nothing, Optional ByRef Transaction As OleDbTransaction = Nothing, Optional ByVal CommandTimeout As Integer = -1) As SortedList
        Dim nCommandTimeout As Integer = CommandTimeout
        If Not Conn Is Nothing Then Cmd.Connection = Conn
        '-2在连接确定后取连接字符串的设定,新建的连接在下面取
        If nCommandTimeout = -2 AndAlso Cmd.Connection IsNot Nothing Then
            nCommandTimeout = DbFun.GetCmdTimeOut(Cmd.Connection.ConnectionString)
        End If
        If Not Transaction Is Nothing Then Cmd.Transaction = Transaction
        Dim IsNewConn As Boolean
        If Cmd.Connection Is Nothing Then
            Cmd.Connection = NewConn("")                  '获取新的数据库连接
            If nCommandTimeout < 0 Then nCommandTimeout = DbFun.GetCmdTimeOut(Cmd.Connection.ConnectionString)
            If nCommandTimeout >= 0 Then
                Cmd.CommandTimeout = nCommandTimeout
            End If
            IsNewConn = True
        Else
            If nCommandTimeout >= 0 Then
                Cmd.CommandTimeout = nCommandTimeout
            End If
            IsNewConn = False
        End If

        LastSQL = Cmd.CommandText
        LastParams = Cmd.Parameters
        LastConn = If(IsNewConn, Nothing, Cmd.Connection)

        LastConnStr = Cmd.Connection.ConnectionString
        WriteLog()

        GetDbRow = New SortedList(New DbClass.IgnoreCaseComparer)
        Dim rs As OleDbDataReader = Nothing
        Try
            If Not DbStopFlag Then
                If Cmd.Connection.State <> ConnectionState.Open Then
                    Cmd.Connection.Open()
                End If
                rs = Cmd.ExecuteReader
                Dim n As Integer
                '字段名只差大小写时,保留第一个
                If rs.HasRows AndAlso rs.Read Then
                    For n = 0 To rs.FieldCount - 1
                        If rs.GetName(n) = Nothing Then
                            GetDbRow.Add(n, rs(n))
                        ElseIf Not GetDbRow.Contains(rs.GetName(n)) Then
                            GetDbRow.Add(rs.GetName(n), rs(n))
                        End If
                    Next
                Else
                    For n = 0 To rs.FieldCount - 1
                        If rs.GetName(n) = Nothing Then
                            GetDbRow.Add(n, DBNull.Value)
                        ElseIf Not GetDbRow.Contains(rs.GetName(n)) Then
                            GetDbRow.Add(rs.GetName(n), DBNull.Value)
                        End If
                    Next
                End If
                ' The command is disposed here while the reader is still open; the reader is
                ' closed in Finally.
                Cmd.Dispose()
            End If
        Finally
            '出错时也关闭读取器,并关闭本函数新建的连接
            If rs IsNot Nothing Then rs.Close()
            If IsNewConn Then CloseConn(Cmd.Connection)
        End Try
    End Function
    ''' <summary>
    ''' Same setup as the other command overloads. The connection is opened before Fill, so a
    ''' caller's connection stays open afterwards.
    ''' </summary>
    Public Shared Function GetDbTable(ByVal Cmd As OleDbCommand, Optional ByRef Conn As OleDbConnection = Nothing, Optional ByRef Transaction As OleDbTransaction = Nothing, Optional ByVal CommandTimeout As Integer = -1) As DataTable
        Dim nCommandTimeout As Integer = CommandTimeout
        If Not Conn Is Nothing Then Cmd.Connection = Conn
        '-2在连接确定后取连接字符串的设定,新建的连接在下面取
        If nCommandTimeout = -2 AndAlso Cmd.Connection IsNot Nothing Then
            nCommandTimeout = DbFun.GetCmdTimeOut(Cmd.Connection.ConnectionString)
        End If
        If Not Transaction Is Nothing Then Cmd.Transaction = Transaction
        Dim IsNewConn As Boolean
        If Cmd.Connection Is Nothing Then
            Cmd.Connection = NewConn("")                  '获取新的数据库连接
            If nCommandTimeout < 0 Then nCommandTimeout = DbFun.GetCmdTimeOut(Cmd.Connection.ConnectionString)
            If nCommandTimeout >= 0 Then
                Cmd.CommandTimeout = nCommandTimeout
            End If
            IsNewConn = True
        Else
            If nCommandTimeout >= 0 Then
                Cmd.CommandTimeout = nCommandTimeout
            End If
            IsNewConn = False
        End If

        LastSQL = Cmd.CommandText
        LastParams = Cmd.Parameters
        LastConn = If(IsNewConn, Nothing, Cmd.Connection)

        LastConnStr = Cmd.Connection.ConnectionString
        WriteLog()

        Try
            If Not DbStopFlag Then
                If Cmd.Connection.State <> ConnectionState.Open Then
                    Cmd.Connection.Open()
                End If
                ' The caller's command becomes the adapter's select command, keeping its
                ' parameters, timeout and transaction.
                Dim da As OleDbDataAdapter = New OleDbDataAdapter
                da.SelectCommand = Cmd
                da.SelectCommand.Transaction = Cmd.Transaction
                GetDbTable = New DataTable
                da.Fill(GetDbTable)
            End If
        Finally
            '出错时也关闭本函数新建的连接
            If IsNewConn Then CloseConn(Cmd.Connection)
        End Try
    End Function
    ''' <summary>
    ''' Returns the next number for FieldName. It is kept in a one-column counter table named
    ''' TableName_FieldName_Inc, which is created on demand and seeded from the real table's
    ''' maximum. All counter statements share the caller's Conn and Transaction, except the CREATE
    ''' TABLE.
    ''' </summary>
    Public Shared Function GetDbTableInc(ByVal TableName As String, ByVal FieldName As String, Optional ByVal InitVal As Integer = 1, Optional ByVal ReSetFlag As Boolean = False, Optional ByRef Conn As OleDbConnection = Nothing, Optional ByRef Transaction As OleDbTransaction = Nothing) As Integer
        Dim IsNewConn As Boolean
        If Conn Is Nothing Then
            Conn = NewConn("")        '获取新的数据库连接
            IsNewConn = True
        Else
            IsNewConn = False
        End If
        Dim RowVal As SortedList
        Dim ret As Object
        Dim ret2 As Object
        Dim ProcStep As Integer = 0   '处理步骤：0已有记录，1需新增记录，2新建记录表出错
        Try
            ' One query gives both the stored value (Val) and the row count (Cnt). Comparing the
            ' row count decides whether the counter row must be inserted, reused or rebuilt.
            RowVal = GetDbRow("SELECT Max(" & FieldName & ") as Val,count(*) as Cnt FROM " & TableName & "_" & FieldName & "_Inc", Nothing, Conn, Transaction)
            ret = RowVal("Val")

            ' These comparisons on Object values rely on late binding.
            If RowVal("Cnt") = 0 Then
                ProcStep = 1
            ElseIf RowVal("Cnt") > 1 Then
                '数据重复处理
                ProcStep = 1
                ret = DBNull.Value
                ' More than one counter row is treated as corrupt. All rows are deleted, and the
                ' value is recomputed from the real table and inserted fresh.
                GetDbRow("DELETE FROM " & TableName & "_" & FieldName & "_Inc", Nothing, Conn, Transaction)
            End If
        Catch ex As OleDbException
            ProcStep = 1
            ' The table is created only when the first provider error carries native code 208. It
            ' is created through GetDbVal without Conn or Transaction, so on a separate connection
            ' outside the caller's transaction. Any other OleDbException still leads to an insert
            ' attempt.
            If ex.Errors(0).NativeError = 208 Then
                '新建Inc记录表
                Try
                    GetDbVal("CREATE TABLE " & TableName & "_" & FieldName & "_Inc (" & FieldName & " int) ")
                Catch ex3 As Exception
                    '新建记录表出错
                    ProcStep = 2
                End Try
            End If
            ret = DBNull.Value
        End Try

        '处理初始化要求，重新初始化Inc
        If ReSetFlag AndAlso InitVal = -99 Then
            ' ReSetFlag with InitVal -99 clears the counter to NULL, so the next normal call
            ' reseeds from the real table.
            Try
                GetDbVal("UPDATE " & TableName & "_" & FieldName & "_Inc SET " & FieldName & "=NULL ", Nothing, Conn, Transaction)
            Catch ex4 As Exception
                If IsNewConn Then CloseConn(Conn)
                ' ProcStep 0, 1 and 2 map to -2, -3 and -4, telling the caller how far setup got
                ' before the clear failed.
                GetDbTableInc = ProcStep * -1 - 2
                Exit Function
            End Try
            If IsNewConn Then CloseConn(Conn)
            ' Returns the value held before clearing, or -1 when there was none.
            If IsDBNull(ret) Then
                GetDbTableInc = -1
            Else
                GetDbTableInc = CInt(ret)
            End If
            Exit Function
        End If

        ' With no stored value, or on a reset, the real table's maximum plus one is used. For
        ' example, a counter at 41 with a table maximum of 50 gives 51 on reset and 42 otherwise.
        If IsDBNull(ret) Or ReSetFlag Then
            ret2 = GetDbVal("SELECT Max(" & FieldName & ") FROM " & TableName, Nothing, Conn, Transaction)

            '手动初始化（重新初始化）
            If IsDBNull(ret2) Then
                GetDbTableInc = InitVal
            Else
                GetDbTableInc = ret2 + 1
            End If
        Else
            GetDbTableInc = ret + 1
        End If
        ' InitVal is a floor. A computed 3 with InitVal 100 returns 100.
        If GetDbTableInc < InitVal Then GetDbTableInc = InitVal

        '更新Inc表(注意处理多次运行的问题）
        If ProcStep = 1 Then
            ' The returned number is stored as the counter, so the next call yields one more.
            GetDbVal("INSERT " & TableName & "_" & FieldName & "_Inc (" & FieldName & ") VALUES (" & GetDbTableInc & ")", Nothing, Conn, Transaction)
        ElseIf ProcStep = 0 Then
            ' On a reset, the counter is re-read before overwriting. If it still equals the value
            ' read at the start, or is below the new number, it is updated. Otherwise another
            ' caller moved it in between, and the function runs again without reset to take the
            ' next number from it.
            If ReSetFlag AndAlso Not IsDBNull(ret) Then
                Try
                    ret2 = GetDbVal("SELECT Max(" & FieldName & ") FROM " & TableName & "_" & FieldName & "_Inc", Nothing, Conn, Transaction)
                Catch ex2 As Exception
                    ret2 = DBNull.Value
                End Try
                If Not IsDBNull(ret2) AndAlso (ret = ret2 Or GetDbTableInc > ret2) Then
                    GetDbVal("UPDATE " & TableName & "_" & FieldName & "_Inc SET " & FieldName & "=" & GetDbTableInc, Nothing, Conn, Transaction)
                Else
                    '用函数重新运行一次,取得应有的内部序号数据!
                    GetDbTableInc = GetDbTableInc(TableName, FieldName, InitVal, False, Conn, Transaction)
                End If
            Else
                ' Normal path: the counter row is overwritten with the returned number.
                GetDbVal("UPDATE " & TableName & "_" & FieldName & "_Inc SET " & FieldName & "=" & GetDbTableInc, Nothing, Conn, Transaction)
            End If
        Else
            '新建记录表出错,返回0
            GetDbTableInc = 0
        End If

        ' Only a connection opened here is closed. The early exits above close it themselves.
        If IsNewConn Then CloseConn(Conn)
    End Function
    ''' <summary>
    ''' Same scheme as GetDbTableInc, but with one counter row per YearVal. The rows live in
    ''' TableName_YearFieldName_FieldName_Inc, and the seed is read from the real table filtered by
    ''' year, so numbering restarts each year.
    ''' </summary>
    Public Shared Function GetDbTableYearInc(ByVal TableName As String, ByVal YearFieldName As String, ByVal YearVal As Integer, ByVal FieldName As String, Optional ByVal InitVal As Integer = 1, Optional ByVal ReSetFlag As Boolean = False, Optional ByRef Conn As OleDbConnection = Nothing, Optional ByRef Transaction As OleDbTransaction = Nothing) As Integer
        Dim IsNewConn As Boolean
        If Conn Is Nothing Then
            Conn = NewConn("")        '获取新的数据库连接
            IsNewConn = True
        Else
            IsNewConn = False
        End If
        Dim RowVal As SortedList
        Dim ret As Object
        Dim ret2 As Object
        Dim ProcStep As Integer = 0   '处理步骤：0已有记录，1需新增记录，2新建记录表出错
        Try
            ' The WHERE on YearFieldName makes Cnt count only the counter rows of that year.
            RowVal = GetDbRow("SELECT Max(" & FieldName & ") as Val,count(*) as Cnt FROM " & TableName & "_" & YearFieldName & "_" & FieldName & "_Inc WHERE " & YearFieldName & "=" & YearVal, Nothing, Conn, Transaction)
            ret = RowVal("Val")

            If RowVal("Cnt") = 0 Then
                ProcStep = 1
            ElseIf RowVal("Cnt") > 1 Then
                '数据重复处理
                ProcStep = 1
                ret = DBNull.Value
                GetDbRow("DELETE FROM " & TableName & "_" & YearFieldName & "_" & FieldName & "_Inc WHERE " & YearFieldName & "=" & YearVal, Nothing, Conn, Transaction)
            End If
        Catch ex As OleDbException
            ProcStep = 1
            If ex.Errors(0).NativeError = 208 Then
                '新建Inc记录表
                Try
                    ' The counter table holds a smallint year column and an int value column.
                    GetDbVal("CREATE TABLE " & TableName & "_" & YearFieldName & "_" & FieldName & "_Inc (" & YearFieldName & " smallint," & FieldName & " int) ")
                Catch ex3 As Exception
                    '新建记录表出错
                    ProcStep = 2
                End Try
            End If
            ret = DBNull.Value
        End Try

        '处理初始化要求，重新初始化Inc
        If ReSetFlag AndAlso InitVal = -99 Then
            Try
                GetDbVal("UPDATE " & TableName & "_" & YearFieldName & "_" & FieldName & "_Inc SET " & FieldName & "=NULL WHERE " & YearFieldName & "=" & YearVal, Nothing, Conn, Transaction)
            Catch ex4 As Exception
                If IsNewConn Then CloseConn(Conn)
                GetDbTableYearInc = ProcStep * -1 - 2
                Exit Function
            End Try
            If IsNewConn Then CloseConn(Conn)
            If IsDBNull(ret) Then
                GetDbTableYearInc = -1
            Else
                GetDbTableYearInc = CInt(ret)
            End If
            Exit Function
        End If

        If IsDBNull(ret) Or ReSetFlag Then
            ret2 = GetDbVal("SELECT Max(" & FieldName & ") FROM " & TableName & " WHERE " & YearFieldName & "=" & YearVal, Nothing, Conn, Transaction)

            '手动初始化（重新初始化）
            If IsDBNull(ret2) Then
                GetDbTableYearInc = InitVal
            Else
                GetDbTableYearInc = ret2 + 1
            End If
        Else
            GetDbTableYearInc = ret + 1
        End If
        If GetDbTableYearInc < InitVal Then GetDbTableYearInc = InitVal

        '更新Inc表(注意处理多次运行的问题）
        If ProcStep <> 0 Then
            ' Before inserting, the counter is checked again for that year. If a row with a value
            ' now exists, for example one inserted by another caller in between, the function runs
            ' again without reset and continues from that row.
            Try
                RowVal = GetDbRow("SELECT Max(" & FieldName & ") as Val,count(*) as Cnt FROM " & TableName & "_" & YearFieldName & "_" & FieldName & "_Inc WHERE " & YearFieldName & "=" & YearVal, Nothing, Conn, Transaction)
            Catch ex5 As Exception
                RowVal = Nothing
            End Try
            If RowVal IsNot Nothing AndAlso Not IsDBNull(RowVal("Val")) AndAlso Not IsDBNull(RowVal("Cnt")) AndAlso RowVal("Cnt") > 0 Then
                GetDbTableYearInc = GetDbTableYearInc(TableName, YearFieldName, YearVal, FieldName, InitVal, False, Conn, Transaction)
            ElseIf ProcStep = 1 Then
                Try
                    ' Insert errors are swallowed, so the computed number is returned even if it
                    ' was not stored.
                    GetDbVal("INSERT " & TableName & "_" & YearFieldName & "_" & FieldName & "_Inc (" & YearFieldName & "," & FieldName & ") VALUES (" & YearVal & "," & GetDbTableYearInc & ")", Nothing, Conn, Transaction)
                Catch ex4 As Exception
                End Try
            Else
                '新建记录表出错,返回0
                GetDbTableYearInc = 0
            End If
        Else
            ' Same re-read check as the reset path of GetDbTableInc, with every statement limited
            ' to YearVal's row.
            If ReSetFlag AndAlso Not IsDBNull(ret) Then
                Try
                    ret2 = GetDbVal("SELECT Max(" & FieldName & ") FROM " & TableName & "_" & YearFieldName & "_" & FieldName & "_Inc WHERE " & YearFieldName & "=" & YearVal, Nothing, Conn, Transaction)
                Catch ex3 As Exception
                    ret2 = DBNull.Value
                End Try
                If Not IsDBNull(ret2) AndAlso (ret = ret2 Or GetDbTableYearInc > ret2) Then
                    GetDbVal("UPDATE " & TableName & "_" & YearFieldName & "_" & FieldName & "_Inc SET " & FieldName & "=" & GetDbTableYearInc & " WHERE " & YearFieldName & "=" & YearVal, Nothing, Conn, Transaction)
                Else
                    '用函数重新运行一次,取得应有的内部序号数据!
                    GetDbTableYearInc = GetDbTableYearInc(TableName, YearFieldName, YearVal, FieldName, InitVal, False, Conn, Transaction)
                End If
            Else
                GetDbVal("UPDATE " & TableName & "_" & YearFieldName & "_" & FieldName & "_Inc SET " & FieldName & "=" & GetDbTableYearInc & " WHERE " & YearFieldName & "=" & YearVal, Nothing, Conn, Transaction)
            End If
        End If

        If IsNewConn Then CloseConn(Conn)
    End Function
    '检查自定义编号是否重复的函数！
    Public Shared Function ChkExistNo(ByVal TableName As String, ByVal ChkFieldName As String, ByVal ChkNo As String, ByVal KeyField As String, ByVal KeyVal As String, Optional ByVal OtherKeySQL As String = Nothing, Optional ByVal NotKeyField As String = Nothing, Optional ByVal NotKeyVal As String = Nothing, Optional ByVal NotOtherKeySQL As String = Nothing, Optional ByRef Conn As OleDbConnection = Nothing, Optional ByRef Transaction As OleDbTransaction = Nothing) As Object
        ' Builds one query that checks ChkNo in ChkFieldName. KeyField/KeyVal and OtherKeySQL
        ' narrow the search with AND, and NotKeyField/NotKeyVal and NotOtherKeySQL exclude rows
        ' with AND NOT. Single quotes in the values are doubled, while the SQL fragments are
        ' inserted as given.
        Dim Rst As String
        Dim NotRst As String = Nothing, KeyRst As String
        If Not NotKeyField = Nothing Then
            ' With NotKeyField set, the result is that field's value from the first match rather
            ' than a count.
            Rst = "TOP 1 " & NotKeyField
            If Not NotKeyVal Is Nothing Then
                NotRst = NotKeyField & "='" & Replace(NotKeyVal, "'", "''") & "'"
            End If
        Else
            Rst = "ISNULL(COUNT(*),0) AS Cnt"
        End If
        If Not NotOtherKeySQL = Nothing Then
            If Not NotRst = Nothing Then NotRst &= " AND "
            NotRst &= NotOtherKeySQL
        End If

        If Not KeyField = Nothing Then
            KeyRst = KeyField & "='" & Replace(KeyVal, "'", "''") & "'"
        End If
        If Not OtherKeySQL = Nothing Then
            If Not KeyRst = Nothing Then KeyRst &= " AND "
            KeyRst &= OtherKeySQL
        End If

        ' For example, Orders, No, "A'1", Dept, "7" gives SELECT ISNULL(COUNT(*),0) AS Cnt FROM
        ' Orders WHERE No = 'A''1' AND (Dept='7').
        Dim SQL As String = "SELECT " & Rst & " FROM " & TableName & " WHERE  " & ChkFieldName & " = '" & Replace(ChkNo, "'", "''") & "' "
        If Not KeyRst = Nothing Then SQL &= " AND (" & KeyRst & ")"
        If Not NotRst = Nothing Then SQL &= " AND NOT (" & NotRst & ")"

        Dim nRst As Object = GetDbVal(SQL, Nothing, Conn, Transaction)
        ' DBNull becomes Nothing. ExecuteScalar also gives Nothing when TOP 1 finds no row, so
        ' Nothing means no match in the TOP 1 form.
        If IsDBNull(nRst) Then
            Return Nothing
        Else
            Return nRst
        End If
    End Function
    '根据字段名,表名和过滤条件获取记录内容！
    Public Shared Function GetDbFieldVal(ByVal Field As String, ByVal TableName As String, ByVal Filter As String, Optional ByRef Conn As OleDbConnection = Nothing, Optional ByRef Transaction As OleDbTransaction = Nothing) As Object
        ' Field, TableName and Filter are inserted as raw SQL. Without ORDER BY, the database
        ' decides which row TOP 1 returns.
        Dim SQL As String = "SELECT TOP 1 " & Field & " FROM " & TableName
        Try
            If Filter = Nothing Then
                Return GetDbVal(SQL, Nothing, Conn, Transaction)
            Else
                Return GetDbVal(SQL & " WHERE " & Filter, Nothing, Conn, Transaction)
            End If
        Catch ex As Exception
        End Try
        ' Any error, such as a bad field name, is swallowed and yields Nothing.
        Return Nothing
    End Function
    'Params：参数集
    'TableName：表名
    'SQLType：SQL语句类型，默认为“I”，可为“D”、“I”或“U”
    'KeyCnt：SQL中关键字段数目，字段名中已“*”结尾的为关键字段，不以“*”结尾，或长度为1、小于0的Key标记被认为不是关键字段。
    Public Shared Function GetDbExec(ByVal Params As IDataParameterCollection, ByVal TableName As String, Optional ByVal SQLType As String = "I", Optional ByVal KeyCnt As Integer = 0, Optional ByVal GetParamNameStart As Integer = 1, Optional ByRef Conn As OleDbConnection = Nothing, Optional ByRef Transaction As OleDbTransaction = Nothing) As Integer
        ' The same collection supplies both the SQL text built by DbFun.GetSQL and the values
        ' bound to it.
        Return GetDbExec(DbFun.GetSQL(Params, SQLType, TableName, KeyCnt, GetParamNameStart), Params, Conn, Transaction)
    End Function
    ''' <summary>
    ''' Scalar form of the collection-driven statement.
    ''' </summary>
    Public Shared Function GetDbVal(ByVal Params As IDataParameterCollection, ByVal TableName As String, Optional ByVal SQLType As String = "I", Optional ByVal KeyCnt As Integer = 0, Optional ByVal GetParamNameStart As Integer = 1, Optional ByRef Conn As OleDbConnection = Nothing, Optional ByRef Transaction As OleDbTransaction = Nothing) As Object
        Return GetDbVal(DbFun.GetSQL(Params, SQLType, TableName, KeyCnt, GetParamNameStart), Params, Conn, Transaction)
    End Function
    ''' <summary>
    ''' First-row form of the collection-driven statement.
    ''' </summary>
    Public Shared Function GetDbRow(ByVal Params As IDataParameterCollection, ByVal TableName As String, Optional ByVal SQLType As String = "I", Optional ByVal KeyCnt As Integer = 0, Optional ByVal GetParamNameStart As Integer = 1, Optional ByRef Conn As OleDbConnection = Nothing, Optional ByRef Transaction As OleDbTransaction = Nothing) As SortedList
        Return GetDbRow(DbFun.GetSQL(Params, SQLType, TableName, KeyCnt, GetParamNameStart), Params, Conn, Transaction)
    End Function
    ''' <summary>
    ''' Table form of the collection-driven statement.
    ''' </summary>
    Public Shared Function GetDbTable(ByVal Params As IDataParameterCollection, ByVal TableName As String, Optional ByVal SQLType As String = "I", Optional ByVal KeyCnt As Integer = 0, Optional ByVal GetParamNameStart As Integer = 1, Optional ByRef Conn As OleDbConnection = Nothing, Optional ByRef Transaction As OleDbTransaction = Nothing) As DataTable
        Return GetDbTable(DbFun.GetSQL(Params, SQLType, TableName, KeyCnt, GetParamNameStart), Params, Conn, Transaction)
    End Function

    ''' <summary>
    ''' Appends the current thread's last statement to the file named by the SQLLogFile setting.
    ''' With no setting, nothing is written. MapPath needs a request, so outside one the exception
    ''' is swallowed and nothing is logged. Each entry is a timestamp line, the parameter lines, the
    ''' SQL, and a dashed separator.
    ''' </summary>
    Public Shared Function WriteLog()
        Dim LogFileName As String
        Dim w As System.IO.StreamWriter
        '从web.config文件的appSettings节处获取日志文件名,如果不设置则不记录信息
        LogFileName = System.Configuration.ConfigurationSettings.AppSettings("SQLLogFile")
        If LogFileName <> Nothing Then
            Try
                w = New System.IO.StreamWriter(System.Web.HttpContext.Current.Server.MapPath(LogFileName), True)  'True表示日志文件如果存在,则记录附加在日志文件的尾部
                w.Write("--#" & Date.Now.ToString & "#" & vbCrLf)
                ' Parameter names in the SQL text are replaced by their values for the log only.
                ' String, date and Guid types are quoted, so "SET A=@A WHERE Id=@Id" with A "x"
                ' and Id 5 logs "SET A='x' WHERE Id=5".
                If Not LastParams Is Nothing Then
                    '生成一个参数值的样本
                    Dim SQL As String = LastSQL
                    w.Write("--[Parameter Count:" & LastParams.Count & "]" & vbCrLf)
                    Dim lParam As IDataParameter
                    ' A value that fails to convert skips only its own parameter; the rest of the
                    ' entry is still written.
                    For Each lParam In LastParams
                        Try
                            Select Case lParam.DbType
                                Case DbType.String, DbType.AnsiString, DbType.AnsiStringFixedLength, DbType.StringFixedLength, DbType.DateTime, DbType.Date, DbType.Guid
                                    SQL = SQL.Replace(lParam.ParameterName, "'" & lParam.Value & "'")
                                    w.Write("--" & lParam.ParameterName & "=" & "'" & lParam.Value & "'" & vbCrLf)
                                Case Else
                                    SQL = SQL.Replace(lParam.ParameterName, CStr(lParam.Value))
                                    w.Write("--" & lParam.ParameterName & "=" & lParam.Value & vbCrLf)
                            End Select
                        Catch ex As Exception
                        End Try
                    Next
                    w.Write(SQL)
                Else
                    w.Write(LastSQL)
                End If
                w.Write(vbCrLf & "-------------------------------------------------------------------------------" & vbCrLf)
                w.Close()
            Catch ex As Exception
            End Try
        End If
    End Function
End Class

Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web

Public Class MsDbFun

    ' The last statement is kept for each thread, so requests running at once keep their own.
    <ThreadStatic()> Public Shared LastSQL As String
    ''' <summary>
    ''' Holds the very collection passed to the last call, or the command's own Parameters
    ''' collection for the SqlCommand overloads. The RunLast methods attach what DbFun.CloneParams
    ''' returns for it.
    ''' </summary>
    <ThreadStatic()> Public Shared LastParams As IDataParameterCollection
    ''' <summary>
    ''' Records the string of the connection actually used, including a connection made and closed
    ''' inside the call, whose object is not kept in LastConn.
    ''' </summary>
    <ThreadStatic()> Public Shared LastConnStr As String
    ''' <summary>
    ''' Nothing when the call built its own connection. The SQL-text overloads store the argument
    ''' before a connection is made, and the SqlCommand overloads store Nothing explicitly. A
    ''' RunLast method then builds a fresh connection instead of reusing a closed one.
    ''' </summary>
    <ThreadStatic()> Public Shared LastConn As SqlConnection

    ''' <summary>
    ''' 是否完成所有的SQL执行(在执行To Delete or Update多个表时要一次执行完)
    ''' </summary>
    Public Shared DbStopFlag As Boolean
    ''' <summary>
    ''' 是否显示数据优化的错误
    ''' </summary>
    Public Shared DbShowFlag As Boolean

    ''' <summary>
    ''' When set, every string returned by GetSqlConnStr gets this database unless the caller names
    ''' one. E.g. DefDBName "Sales" with no DBName argument puts Sales into the database item.
    ''' </summary>
    Public Shared DefDBName As String
    Public Shared DefConnStr As String

    ''' <summary>
    ''' 取得int数据库连接字符串
    ''' </summary>
    ''' <param name="DBConnStr">数据库连接字符串</param>
    ''' <param name="DBName">数据库名称</param>
    ''' <returns>数据库连接字符串</returns>
    ''' <remarks>
    ''' 1.在web环境时取得DB连接字符串顺序
    ''' SqlDBConnStr或OleDBConnStr外部传入,
    ''' DefConnStr@后面为web.config里面的值,
    ''' DefConnStr,
    ''' SqlDBConnStr=服务器定义,取得注册表的:SqlDBConnStr(只取DataSource和PassWord),OleDBConnStr,
    ''' OleDBConnStr=服务器定义
    ''' 2.在Console环境时取得DB连接字符串顺序
    ''' SqlDBConnStr或OleDBConnStr外部传入,
    ''' DefConnStr@DefConnStr后面为Web.config所在路径,
    ''' DefConnStr,
    ''' SqlDBConnStr=服务器定义,取得config文件的:SqlDBConnStr(只取DataSource和PassWord),OleDBConnStr,
    ''' OleDBConnStr=服务器定义
    ''' </remarks>
    Public Shared Function GetSqlConnStr(Optional ByVal DBConnStr As String = Nothing, Optional ByVal DBName As String = Nothing) As String
        ' IsOle records that the string came from the OleDBConnStr key. DefKey starts as
        ' DefConnStr and is replaced only for the key=path form.
        Dim IsOle As Boolean = False, CfgFile As String, SS() As String, i As Integer, DefKey As String = DefConnStr
        ' In VB a Nothing string equals "", so both a Nothing and an empty argument start the
        ' search below; any non-empty argument skips the search and goes straight to the default
        ' check and the database override.
        If DBConnStr = "" Then
            ' The first branch is the web path. It runs only when HttpContext.Current exists and
            ' DefConnStr has no "=". A full connection string in DefConnStr, an "@key=path" value,
            ' or no request at all all go to the file-based branch below.
            If Not (HttpContext.Current Is Nothing OrElse (DefConnStr <> Nothing AndAlso DefConnStr.IndexOf("=") >= 0)) Then
                If DefConnStr <> "" Then
                    If DefConnStr.StartsWith("@") Then
                        ' E.g. "@SqlMain" reads appSettings key SqlMain from the running
                        ' application's config.
                        DBConnStr = ConfigurationSettings.AppSettings(DefConnStr.Substring(1))
                    Else
                        DBConnStr = DefConnStr
                    End If
                End If
                ' If neither DefConnStr nor its key gave a value, the fixed keys are tried in
                ' order, SqlDBConnStr before OleDBConnStr.
                If DBConnStr = "" Then
                    DBConnStr = ConfigurationSettings.AppSettings("SqlDBConnStr")
                    If DBConnStr = "" Then
                        DBConnStr = ConfigurationSettings.AppSettings("OleDBConnStr") : IsOle = True
                    End If
                End If
            Else
                ' A DefConnStr holding a full string (one not starting with "@" or "=") is used as
                ' it is. This is how a web request with a complete string in DefConnStr ends up in
                ' this branch.
                If DefConnStr <> "" AndAlso Not DefConnStr.StartsWith("@") AndAlso Not DefConnStr.StartsWith("=") Then DBConnStr = DefConnStr
                If DBConnStr = "" Then
                    CfgFile = "Web.config"
                    ' For the "@key=path" form, SS(0) becomes the key and SS(1) the config file to
                    ' read it from. Otherwise DefKey stays equal to DefConnStr and the file is
                    ' Web.config.
                    If DefConnStr <> "" AndAlso DefConnStr.IndexOf("=") >= 0 Then
                        SS = StrFun.StrSplitTwo(DefConnStr, "=", CompareMethod.Text)
                        DefKey = SS(0)
                        CfgFile = SS(1)
                    End If
                    ' Trace with no file found: Web.config is checked, then ..\Web.config, then
                    ' ..\..\Web.config. After the third miss the name is ..\..\..\Web.config, and
                    ' that name is passed on without a check.
                    For i = 1 To 3
                        If IO.File.Exists(CfgFile) Then Exit For
                        CfgFile = "..\" & CfgFile
                    Next 'for
                    ' Only a key written with a leading "@" is looked up here. With no DefConnStr,
                    ' DefKey is empty and only the fixed keys below are used.
                    If DefKey <> "" AndAlso DefKey.StartsWith("@") Then
                        DBConnStr = FileFun.GetAppSet(DefKey.Substring(1), CfgFile)
                    End If
                    If DBConnStr = "" Then
                        DBConnStr = FileFun.GetAppSet("SqlDBConnStr", CfgFile)
                        If DBConnStr = "" Then
                            DBConnStr = FileFun.GetAppSet("OleDBConnStr", CfgFile) : IsOle = True
                        End If
                    End If
                End If
            End If
        End If
        ' Only a string found under the OleDBConnStr key goes through this rewrite before use with
        ' SqlConnection. Strings from any other source are kept as found.
        If IsOle Then
            DBConnStr = StrFun.RepItemStr(DBConnStr, "Data Source=server;Initial Catalog=database", Nothing, ";", "=")
        End If
        ' This is reached when no argument, DefConnStr value or config key produced a string. The
        ' built-in local string is then used, still subject to the database override below.
        If DBConnStr = "" Then
            DBConnStr = "server='(local)'; user id='sa'; password=''; database='Northwind'; Connect Timeout='30'"
        End If
        ' A DBName argument wins over DefDBName. With both empty, the string keeps whatever
        ' database it already names. Both common spellings of the database item are listed because
        ' connection strings may use either.
        If DBName = "" AndAlso DefDBName <> "" Then DBName = DefDBName
        If DBName <> "" Then
            DBConnStr = StrFun.RepItemStr(DBConnStr, "Initial Catalog;database", DBName, ";", "=")
        End If
        Return DBConnStr
    End Function

    ''' <summary>
    ''' 获得一个新数据库连接
    ''' </summary>
    Public Shared Function NewConn(Optional ByVal DBConnStr As String = Nothing, Optional ByVal DBName As String = Nothing) As SqlConnection
        ' The connection is returned closed. Each Get method opens it only when needed, and closes
        ' it again only if that method made it.
        NewConn = New SqlConnection(GetSqlConnStr(DBConnStr, DBName))
    End Function

    ''' <summary>
    ''' 关闭连接
    ''' </summary>
    ''' <param name="Conn">连接句柄</param>
    ''' <returns></returns>
    Public Shared Function CloseConn(ByRef Conn As SqlConnection) As Boolean
        ' Conn is ByRef, so the caller's variable is set to Nothing on success. A Nothing input
        ' returns True. An exception while disposing returns False and leaves the variable as it
        ' was.
        Try
            If Not Conn Is Nothing Then
                Conn.Dispose() : Conn.Close() : Conn = Nothing
            End If
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' 执行最后一个SQL提交语句
    ''' </summary>
    ''' <returns>是否成功</returns>
    Public Shared Function RunLastDbExec() As Integer
        ' With no recorded statement the function ends without Return and gives 0. Otherwise the
        ' statement is rerun on LastConn, or on a new connection if LastConn is Nothing, with
        ' parameters from DbFun.CloneParams. The rerun then records itself as the new last
        ' statement.
        If LastSQL <> Nothing Then
            Return GetDbExec(LastSQL, DbFun.CloneParams(LastParams), LastConn)
        End If
    End Function

    ''' <summary>
    ''' 返回第一行第一列数值
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RunLastDbVal() As Object
        ' Same pattern as RunLastDbExec, returning Nothing when no statement was recorded.
        If LastSQL <> Nothing Then
            Return GetDbVal(LastSQL, DbFun.CloneParams(LastParams), LastConn)
        End If
    End Function

    ''' <summary>
    ''' 执行最后一个SQL返回字段集合
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RunLastDbRow() As SortedList
        ' Same pattern, returning Nothing when no statement was recorded, and otherwise a list
        ' keyed by column as GetDbRow builds it.
        If LastSQL <> Nothing Then
            Return GetDbRow(LastSQL, DbFun.CloneParams(LastParams), LastConn)
        End If
    End Function

    ''' <summary>
    ''' 执行最后一个SQL返回表
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function RunLastDbTable() As DataTable
        ' Same pattern, returning Nothing when no statement was recorded.
        If LastSQL <> Nothing Then
            Return GetDbTable(LastSQL, DbFun.CloneParams(LastParams), LastConn)
        End If
    End Function

    ''' <summary>
    ''' 优化执行一个SQL提交
    ''' </summary>
    ''' <param name="SQL">SQL语句</param>
    ''' <param name="Params">参数额外集合</param>
    ''' <param name="Conn">连接,没有则新建,检查只增加后关闭</param>
    ''' <param name="Transaction">处理事物</param>
    ''' <param name="CommandTimeout">超时限制(秒数)为空或-1查config文件,0为没有限制</param>
    ''' <returns>影响的行数</returns>
    ''' <remarks>
    ''' 备注:CommandTimeout Timeout (sec). The range of -1 to Int32.MaxValue.  -1 means "use configuration file entry".  0 means "no timeout".
    ''' </remarks>
    Public Shared Function GetDbExec(ByVal SQL As String, Optional ByVal Params As IDataParameterCollection = Nothing _
    , Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Transaction As SqlTransaction = Nothing _
    , Optional ByVal CommandTimeout As Integer = -1) As Integer
        ' Cmd starts as Nothing so that the Finally block can tell whether a command was built
        ' before a failure.
        Dim NewConnFlag As Boolean, Cmd As SqlCommand = Nothing
        ' The call is recorded before anything can fail, so WriteLog and the RunLast methods see
        ' it even if opening or running throws. LastConn is stored before a connection is made
        ' here, so it stays Nothing in that case.
        LastSQL = SQL : LastParams = Params : LastConn = Conn
        ' NewConnFlag marks ownership. A connection made here is closed in Finally. A caller's
        ' connection is opened if needed and left open for further calls in the same transaction.
        If Conn Is Nothing Then
            Conn = NewConn() : NewConnFlag = True
        Else
            NewConnFlag = False
        End If
        ' Logging happens before execution, so a statement that then fails still reaches the SQL
        ' log file.
        LastConnStr = Conn.ConnectionString : WriteLog()
        Try
            ' While DbStopFlag is True, nothing is opened or run and the function returns 0,
            ' although the statement was already recorded and logged.
            If Not DbStopFlag Then
                If Conn.State <> ConnectionState.Open Then Conn.Open()
                Cmd = New SqlCommand(SQL, Conn, Transaction) : Dim ttm As Integer = CommandTimeout
                ' Timeout rules: -1 asks DbFun.GetCmdTimeOut for the connection's value; 0 is set
                ' and means no limit; e.g. 60 gives 60 seconds. Any value still negative leaves
                ' SqlCommand's own default in place.
                If ttm = -1 Then ttm = DbFun.GetCmdTimeOut(Conn.ConnectionString)
                If ttm >= 0 Then Cmd.CommandTimeout = ttm
                If Not Params Is Nothing Then
                    Dim Param As SqlParameter
                    ' For Each casts each item to SqlParameter, so the collection must hold
                    ' SqlParameter objects. They are added by reference and removed again in
                    ' Finally, which lets the same objects be attached to a later command.
                    For Each Param In Params
                        Cmd.Parameters.Add(Param)
                    Next
                End If
                ' ExecuteNonQuery returns the number of rows affected, or -1 for statements that
                ' report none.
                GetDbExec = Cmd.ExecuteNonQuery()
            End If
        Finally
            ' Also on an error: the parameters are freed, and a connection made here is closed.
            If Cmd IsNot Nothing Then Cmd.Parameters.Clear() : Cmd.Dispose()
            ' CloseConn sets the ByRef Conn back to Nothing, so a caller who passed no connection
            ' does not get a closed one back.
            If NewConnFlag Then CloseConn(Conn)
        End Try
    End Function

    ''' <summary>
    ''' 优化获得第一行第一列数值
    ''' </summary>
    ''' <param name="SQL"></param>
    ''' <param name="Params"></param>
    ''' <param name="Conn"></param>
    ''' <param name="Transaction"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' 1.查找(没有System.Data.IDataParameterCollection可以使用)
    ''' 2.备注:CommandTimeout Timeout (sec). The range of -1 to Int32.MaxValue.  -1 means "use configuration file entry".  0 means "no timeout".
    ''' </remarks>
    Public Shared Function GetDbVal(ByVal SQL As String _
    , Optional ByVal Params As IDataParameterCollection = Nothing _
    , Optional ByRef Conn As SqlConnection = Nothing _
    , Optional ByRef Transaction As SqlTransaction = Nothing _
    , Optional ByVal CommandTimeout As Integer = -1) As Object
        Dim NewConnFlag As Boolean, Cmd As SqlCommand = Nothing
        ' Same recording, ownership and timeout rules as the SQL-text GetDbExec.
        LastSQL = SQL : LastParams = Params : LastConn = Conn
        If Conn Is Nothing Then
            Conn = NewConn() : NewConnFlag = True
        Else
            NewConnFlag = False
        End If
        LastConnStr = Conn.ConnectionString : WriteLog()
        Try
            If Not DbStopFlag Then
                If Conn.State <> ConnectionState.Open Then Conn.Open()
                Cmd = New SqlCommand(SQL, Conn, Transaction) : Dim ttm As Integer = CommandTimeout
                If ttm = -1 Then ttm = DbFun.GetCmdTimeOut(Conn.ConnectionString)
                If ttm >= 0 Then Cmd.CommandTimeout = ttm
                If Not Params Is Nothing Then
                    Dim Param As SqlParameter
                    For Each Param In Params
                        Cmd.Parameters.Add(Param)
                    Next
                End If
                ' ExecuteScalar gives the first column of the first row. It returns Nothing when
                ' no row comes back and DBNull.Value when that cell is NULL; callers such as
                ' ChkExistNo tell these apart.
                GetDbVal = Cmd.ExecuteScalar()
            End If
        Finally
            ' Also on an error: the parameters are freed, and a connection made here is closed.
            If Cmd IsNot Nothing Then Cmd.Parameters.Clear() : Cmd.Dispose()
            If NewConnFlag Then CloseConn(Conn)
        End Try
    End Function

    ''' <summary>
    ''' 优化获得第一行所有列的集合
    ''' </summary>
    ''' <param name="SQL"></param>
    ''' <param name="Params"></param>
    ''' <param name="Conn"></param>
    ''' <param name="Transaction"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' 1.查找(没有System.Data.IDataParameterCollection可以使用)
    ''' 2.备注:CommandTimeout Timeout (sec). The range of -1 to Int32.MaxValue.  -1 means "use configuration file entry".  0 means "no timeout".
    ''' </remarks>
    Public Shared Function GetDbRow(ByVal SQL As String _
    , Optional ByVal Params As IDataParameterCollection = Nothing _
    , Optional ByRef Conn As SqlConnection = Nothing _
    , Optional ByRef Transaction As SqlTransaction = Nothing _
    , Optional ByVal CommandTimeout As Integer = -1) As SortedList
        Dim NewConnFlag As Boolean, Cmd As SqlCommand = Nothing, dr As SqlDataReader = Nothing
        LastSQL = SQL : LastParams = Params : LastConn = Conn
        ' Empty SQL returns Nothing at once, after the call has already been recorded, and no
        ' connection is made.
        If SQL = Nothing Then Return Nothing
        If Conn Is Nothing Then
            Conn = NewConn() : NewConnFlag = True
        Else
            NewConnFlag = False
        End If
        LastConnStr = Conn.ConnectionString : WriteLog()
        ' The list is created before the Try, so a DbStopFlag call, or a statement with no result
        ' columns, returns an empty list rather than Nothing. Keys are compared through
        ' DbClass.IgnoreCaseComparer.
        GetDbRow = New SortedList(New DbClass.IgnoreCaseComparer)
        Try
            If Not DbStopFlag Then
                If Conn.State <> ConnectionState.Open Then Conn.Open()
                Cmd = New SqlCommand(SQL, Conn, Transaction) : Dim ttm As Integer = CommandTimeout
                If ttm = -1 Then ttm = DbFun.GetCmdTimeOut(Conn.ConnectionString)
                If ttm >= 0 Then Cmd.CommandTimeout = ttm
                If Not Params Is Nothing Then
                    Dim Param As SqlParameter
                    For Each Param In Params
                        Cmd.Parameters.Add(Param)
                    Next
                End If
                dr = Cmd.ExecuteReader() : Dim i As Integer
                ' Of columns whose names differ only in case, the first is kept.
                If dr.HasRows AndAlso dr.Read() Then
                    ' Columns without a name, such as an expression with no alias, are keyed by
                    ' their position. E.g. SELECT Id, COUNT(*) gives the keys "Id" and 1.
                    For i = 0 To dr.FieldCount - 1
                        If dr.GetName(i) = Nothing Then
                            GetDbRow.Add(i, dr(i))
                        ElseIf Not GetDbRow.Contains(dr.GetName(i)) Then
                            GetDbRow.Add(dr.GetName(i), dr(i))
                        End If
                    Next 'for
                Else
                    ' With no row, each column is still present with DBNull.Value, so callers can
                    ' read RowD("Val") without checking that the key exists.
                    For i = 0 To dr.FieldCount - 1
                        If dr.GetName(i) = Nothing Then
                            GetDbRow.Add(i, DBNull.Value)
                        ElseIf Not GetDbRow.Contains(dr.GetName(i)) Then
                            GetDbRow.Add(dr.GetName(i), DBNull.Value)
                        End If
                    Next 'for
                End If
            End If
        Finally
            ' Also on an error: the reader and the parameters are freed, and a connection made here is closed.
            If dr IsNot Nothing Then dr.Close()
            If Cmd IsNot Nothing Then Cmd.Dispose() : Cmd.Parameters.Clear()
            If NewConnFlag Then CloseConn(Conn)
        End Try
    End Function

    ''' <summary>
    ''' 优化获得表
    ''' </summary>
    ''' <param name="SQL"></param>
    ''' <param name="Params"></param>
    ''' <param name="Conn"></param>
    ''' <param name="Transaction"></param>
    ''' <returns></returns>
    ''' <remarks>
    ''' 1.查找(没有System.Data.IDataParameterCollection可以使用)
    ''' 2.备注:CommandTimeout Timeout (sec). The range of -1 to Int32.MaxValue.  -1 means "use configuration file entry".  0 means "no timeout".
    ''' </remarks>
    Public Shared Function GetDbTable(ByVal SQL As String _
    , Optional ByVal Params As IDataParameterCollection = Nothing _
    , Optional ByRef Conn As SqlConnection = Nothing _
    , Optional ByRef Transaction As SqlTransaction = Nothing _
    , Optional ByVal CommandTimeout As Integer = -1) As DataTable
        Dim NewConnFlag As Boolean, da As SqlDataAdapter = Nothing
        LastSQL = SQL : LastParams = Params : LastConn = Conn
        If Conn Is Nothing Then
            Conn = NewConn() : NewConnFlag = True
        Else
            NewConnFlag = False
        End If
        LastConnStr = Conn.ConnectionString : WriteLog()
        Try
            If Not DbStopFlag Then
                ' SqlDataAdapter.Fill opens a closed connection itself and closes it again
                ' afterwards, so this overload never opens Conn.
                da = New SqlDataAdapter(SQL, Conn) : Dim ttm As Integer = CommandTimeout
                If ttm = -1 Then ttm = DbFun.GetCmdTimeOut(Conn.ConnectionString)
                If ttm >= 0 Then da.SelectCommand.CommandTimeout = ttm
                ' Assigned even when Nothing. When the caller's connection has a pending
                ' transaction, SqlClient requires the command to carry it.
                da.SelectCommand.Transaction = Transaction
                If Not Params Is Nothing Then
                    Dim Param As SqlParameter
                    For Each Param In Params
                        da.SelectCommand.Parameters.Add(Param)
                    Next
                End If
                ' Under DbStopFlag this line is not reached and the function returns Nothing
                ' rather than an empty table.
                GetDbTable = New DataTable()
                da.Fill(GetDbTable)
            End If
        Finally
            ' Also on an error: the parameters are freed, and a connection made here is closed.
            If da IsNot Nothing Then da.SelectCommand.Parameters.Clear()
            If NewConnFlag Then CloseConn(Conn)
        End Try
    End Function

    ''' <summary>
    ''' 优化执行一个SQL提交
    ''' </summary>
    ''' <param name="Cmd">SQL语句</param>
    ''' <param name="Conn">连接,没有则新建,检查只增加后关闭</param>
    ''' <param name="Transaction">处理事物</param>
    ''' <param name="CommandTimeout">
    ''' 超时限制(秒数) -2是用Conn的ConnectionString,其他是用常数 The range of -1 to Int32.MaxValue.  -1 means "use configuration file entry".  0 means "no timeout".
    ''' </param>
    ''' <returns>影响的行数</returns>
    ''' <remarks>
    ''' 备注:CommandTimeout Timeout (sec). The range of -1 to Int32.MaxValue.  -1 means "use configuration file entry".  0 means "no timeout".
    ''' </remarks>
    Public Shared Function GetDbExec(ByVal Cmd As SqlCommand _
    , Optional ByRef Conn As SqlConnection = Nothing _
    , Optional ByRef Transaction As SqlTransaction = Nothing _
    , Optional ByVal CommandTimeout As Integer = -1) As Integer
        'Timeout (sec). The range of -1 to Int32.MaxValue.  -1 means "use configuration file entry".  0 means "no timeout".
        Dim NewConnFlag As Boolean, ttm As Integer = CommandTimeout
        ' A Conn argument replaces any connection already on the command. Without one, the
        ' command's own connection is used, and a new one is made only if it has none.
        If Conn IsNot Nothing Then Cmd.Connection = Conn
        ' -2 reads the connection's string once the connection is known; a new one is read below.
        If ttm = -2 AndAlso Cmd.Connection IsNot Nothing Then
            ttm = DbFun.GetCmdTimeOut(Cmd.Connection.ConnectionString)
        End If
        ' A Transaction argument replaces the command's transaction. With none, whatever
        ' transaction the command already carries is kept.
        If Transaction IsNot Nothing Then Cmd.Transaction = Transaction
        ' Timeout trace: -1 with an existing connection leaves ttm at -1, so the command keeps its
        ' own CommandTimeout. Either -1 or -2 with no connection reads DbFun.GetCmdTimeOut for the
        ' new connection. A value of 0 or more is set directly.
        If Cmd.Connection Is Nothing Then
            Cmd.Connection = NewConn()
            If ttm < 0 Then ttm = DbFun.GetCmdTimeOut(Cmd.Connection.ConnectionString)
            If ttm >= 0 Then Cmd.CommandTimeout = ttm
            NewConnFlag = True
        Else
            If ttm >= 0 Then Cmd.CommandTimeout = ttm
            NewConnFlag = False
        End If
        ' LastParams here is the command's own Parameters collection, which this overload does not
        ' clear. LastConn is Nothing for a connection made here, since that connection is closed
        ' before the method returns.
        LastSQL = Cmd.CommandText : LastParams = Cmd.Parameters : LastConn = If(NewConnFlag, Nothing, Cmd.Connection) : LastConnStr = Cmd.Connection.ConnectionString : WriteLog()
        Try
            If Not DbStopFlag Then
                If Cmd.Connection.State <> ConnectionState.Open Then Cmd.Connection.Open()
                ' Finally passes Cmd.Connection ByRef to CloseConn, and VB writes the Nothing back
                ' into the property. A command that got its connection here therefore ends with
                ' none, and a later call makes another.
                GetDbExec = Cmd.ExecuteNonQuery() : Cmd.Dispose()
            End If
        Finally
            ' Also on an error, a connection made here is closed.
            If NewConnFlag Then CloseConn(Cmd.Connection)
        End Try
    End Function

    ''' <summary>
    ''' 优化获得第一行第一列数值
    ''' </summary>
    ''' <param name="Cmd">SQL语句</param>
    ''' <param name="Conn">连接,没有则新建,检查只增加后关闭</param>
    ''' <param name="Transaction">处理事物</param>
    ''' <param name="CommandTimeout">
    ''' 超时限制(秒数) -2是用Conn的ConnectionString,其他是用常数 The range of -1 to Int32.MaxValue.  -1 means "use configuration file entry".  0 means "no timeout".
    ''' </param>
    ''' <returns></returns>
    ''' <remarks>
    ''' 1.查找(没有System.Data.IDataParameterCollection可以使用)
    ''' </remarks>
    Public Shared Function GetDbVal(ByVal Cmd As SqlCommand _
    , Optional ByRef Conn As SqlConnection = Nothing _
    , Optional ByRef Transaction As SqlTransaction = Nothing _
    , Optional ByVal CommandTimeout As Integer = -1) As Object
        'Timeout (sec). The range of -1 to Int32.MaxValue.  -1 means "use configuration file entry".  0 means "no timeout".
        Dim NewConnFlag As Boolean, ttm As Integer = CommandTimeout
        ' Connection, transaction and timeout are chosen exactly as in the SqlCommand overload of
        ' GetDbExec.
        If Conn IsNot Nothing Then Cmd.Connection = Conn
        ' -2 reads the connection's string once the connection is known; a new one is read below.
        If ttm = -2 AndAlso Cmd.Connection IsNot Nothing Then
            ttm = DbFun.GetCmdTimeOut(Cmd.Connection.ConnectionString)
        End If
        If Transaction IsNot Nothing Then Cmd.Transaction = Transaction
        If Cmd.Connection Is Nothing Then
            Cmd.Connection = NewConn()
            If ttm < 0 Then ttm = DbFun.GetCmdTimeOut(Cmd.Connection.ConnectionString)
            If ttm >= 0 Then Cmd.CommandTimeout = ttm
            NewConnFlag = True
        Else
            If ttm >= 0 Then Cmd.CommandTimeout = ttm
            NewConnFlag = False
        End If
        LastSQL = Cmd.CommandText : LastParams = Cmd.Parameters : LastConn = If(NewConnFlag, Nothing, Cmd.Connection) : LastConnStr = Cmd.Connection.ConnectionString : WriteLog()
        Try
            If Not DbStopFlag Then
                If Cmd.Connection.State <> ConnectionState.Open Then Cmd.Connection.Open()
                ' Same ExecuteScalar results as the SQL-text overload: Nothing for no row and
                ' DBNull.Value for a NULL cell.
                GetDbVal = Cmd.ExecuteScalar() : Cmd.Dispose()
            End If
        Finally
            ' Also on an error, a connection made here is closed.
            If NewConnFlag Then CloseConn(Cmd.Connection)
        End Try
    End Function

    ''' <summary>
    ''' 获得第一行所有列的集合
    ''' </summary>
    ''' <param name="Cmd">SQL语句</param>
    ''' <param name="Conn">连接,没有则新建,检查只增加后关闭</param>
    ''' <param name="Transaction">处理事物</param>
    ''' <param name="CommandTimeout">
    ''' 超时限制(秒数) -2是用Conn的ConnectionString,其他是用常数 The range of -1 to Int32.MaxValue.  -1 means "use configuration file entry".  0 means "no timeout".
    ''' </param>
    ''' <returns></returns>
    ''' <remarks>
    ''' 1.查找(没有System.Data.IDataParameterCollection可以使用)
    ''' </remarks>
    Public Shared Function GetDbRow(ByVal Cmd As SqlCommand _
    , Optional ByRef Conn As SqlConnection = Nothing _
    , Optional ByRef Transaction As SqlTransaction = Nothing _
    , Optional ByVal CommandTimeout As Integer = -1) As SortedList
        'Timeout (sec). The range of -1 to Int32.MaxValue.  -1 means "use configuration file entry".  0 means "no timeout".
        Dim NewConnFlag As Boolean, ttm As Integer = CommandTimeout, dr As SqlDataReader = Nothing
        ' Connection, transaction and timeout follow the SqlCommand overload of GetDbExec. The
        ' connection property is likewise left as Nothing afterwards when it was made here.
        If Conn IsNot Nothing Then Cmd.Connection = Conn
        ' -2 reads the connection's string once the connection is known; a new one is read below.
        If ttm = -2 AndAlso Cmd.Connection IsNot Nothing Then
            ttm = DbFun.GetCmdTimeOut(Cmd.Connection.ConnectionString)
        End If
        If Transaction IsNot Nothing Then Cmd.Transaction = Transaction
        If Cmd.Connection Is Nothing Then
            Cmd.Connection = NewConn()
            If ttm < 0 Then ttm = DbFun.GetCmdTimeOut(Cmd.Connection.ConnectionString)
            If ttm >= 0 Then Cmd.CommandTimeout = ttm
            NewConnFlag = True
        Else
            If ttm >= 0 Then Cmd.CommandTimeout = ttm
            NewConnFlag = False
        End If
        LastSQL = Cmd.CommandText : LastParams = Cmd.Parameters : LastConn = If(NewConnFlag, Nothing, Cmd.Connection) : LastConnStr = Cmd.Connection.ConnectionString : WriteLog()
        ' Built before the Try, so an empty list comes back under DbStopFlag.
        GetDbRow = New SortedList(New DbClass.IgnoreCaseComparer)
        Try
            If Not DbStopFlag Then
                If Cmd.Connection.State <> ConnectionState.Open Then Cmd.Connection.Open()
                dr = Cmd.ExecuteReader() : Dim i As Integer
                ' Of columns whose names differ only in case, the first is kept.
                If dr.HasRows AndAlso dr.Read() Then
                    ' Keys follow the SQL-text overload: the column name, or the position for
                    ' unnamed columns. Each column gets DBNull.Value when no row is read.
                    For i = 0 To dr.FieldCount - 1
                        If dr.GetName(i) = Nothing Then
                            GetDbRow.Add(i, dr(i))
                        ElseIf Not GetDbRow.Contains(dr.GetName(i)) Then
                            GetDbRow.Add(dr.GetName(i), dr(i))
                        End If
                    Next 'for
                Else
                    For i = 0 To dr.FieldCount - 1
                        If dr.GetName(i) = Nothing Then
                            GetDbRow.Add(i, DBNull.Value)
                        ElseIf Not GetDbRow.Contains(dr.GetName(i)) Then
                            GetDbRow.Add(dr.GetName(i), DBNull.Value)
                        End If
                    Next 'for
                End If
                Cmd.Dispose()
            End If
        Finally
            ' Also on an error, the reader is closed, and so is a connection made here.
            If dr IsNot Nothing Then dr.Close()
            If NewConnFlag Then CloseConn(Cmd.Connection)
        End Try
    End Function

    ''' <summary>
    ''' 优化获得表
    ''' </summary>
    ''' <param name="Cmd">SQL语句</param>
    ''' <param name="Conn">连接,没有则新建,检查只增加后关闭</param>
    ''' <param name="Transaction">处理事物</param>
    ''' <param name="CommandTimeout">
    ''' 超时限制(秒数) -2是用Conn的ConnectionString,其他是用常数 The range of -1 to Int32.MaxValue.  -1 means "use configuration file entry".  0 means "no timeout".
    ''' </param>
    ''' <returns></returns>
    ''' <remarks>
    ''' 备注:CommandTimeout Timeout (sec). The range of -1 to Int32.MaxValue.  -1 means "use configuration file entry".  0 means "no timeout".
    ''' </remarks>
    Public Shared Function GetDbTable(ByVal Cmd As SqlCommand _
    , Optional ByRef Conn As SqlConnection = Nothing _
    , Optional ByRef Transaction As SqlTransaction = Nothing _
    , Optional ByVal CommandTimeout As Integer = -1) As DataTable
        'Timeout (sec). The range of -1 to Int32.MaxValue.  -1 means "use configuration file entry".  0 means "no timeout".
        Dim NewConnFlag As Boolean, ttm As Integer = CommandTimeout
        ' Connection, transaction and timeout follow the SqlCommand overload of GetDbExec.
        If Conn IsNot Nothing Then Cmd.Connection = Conn
        ' -2 reads the connection's string once the connection is known; a new one is read below.
        If ttm = -2 AndAlso Cmd.Connection IsNot Nothing Then
            ttm = DbFun.GetCmdTimeOut(Cmd.Connection.ConnectionString)
        End If
        If Transaction IsNot Nothing Then Cmd.Transaction = Transaction
        If Cmd.Connection Is Nothing Then
            Cmd.Connection = NewConn()
            If ttm < 0 Then ttm = DbFun.GetCmdTimeOut(Cmd.Connection.ConnectionString)
            If ttm >= 0 Then Cmd.CommandTimeout = ttm
            NewConnFlag = True
        Else
            If ttm >= 0 Then Cmd.CommandTimeout = ttm
            NewConnFlag = False
        End If
        LastSQL = Cmd.CommandText : LastParams = Cmd.Parameters : LastConn = If(NewConnFlag, Nothing, Cmd.Connection) : LastConnStr = Cmd.Connection.ConnectionString : WriteLog()
        Try
            If Not DbStopFlag Then
                ' The connection is opened before Fill, and Fill leaves an already open connection
                ' open, so a caller's connection stays open afterwards.
                If Cmd.Connection.State <> ConnectionState.Open Then Cmd.Connection.Open()
                Dim da As New SqlDataAdapter()
                ' The caller's command itself becomes the adapter's SelectCommand, carrying its
                ' parameters and the transaction set above.
                da.SelectCommand = Cmd : da.SelectCommand.Transaction = Cmd.Transaction
                GetDbTable = New DataTable()
                da.Fill(GetDbTable)
            End If
        Finally
            ' Also on an error, a connection made here is closed.
            If NewConnFlag Then CloseConn(Cmd.Connection)
        End Try
    End Function


    '计数模块=======================================================================================
    ''' <summary>
    ''' 取得一个从表中取得下一个增加数字顺序号
    ''' </summary>
    ''' <param name="TableName">存放编号的表的表名</param>
    ''' <param name="FieldName">存放编号的表的字段名称</param>
    ''' <param name="Conn">数据库连接句柄变量</param>
    ''' <returns>返回的是Numbric数字类型，0是出错，其他为大于1的整数</returns>
    ''' <remarks>
    ''' 初始最小值在此固定为1<br/>
    ''' 此函数的特点：
    ''' 1.存放的表目前只支持int类型，不支持bigint类型，bigint类型数值存放很大在支持并发更新上问题很多
    ''' 2.用此函数之前并不需要锁定此表由此函数自动控制
    ''' 3.附加的计数表名是TableName_FieldName_Inc，自动增加,有表或字段时自动添加,请不要变动结构为使用方便
    ''' 4.此函数必须使用同一个事务处理(即Transaction)才有用
    ''' </remarks>
    Public Overloads Shared Function GetDbTableInc(ByVal TableName As String _
    , ByVal FieldName As String _
    , Optional ByVal InitVal As Integer = 1 _
    , Optional ByVal ReSetFlag As Boolean = False _
    , Optional ByRef Conn As SqlConnection = Nothing _
    , Optional ByRef Transaction As SqlTransaction = Nothing _
    ) As Integer
        '================================================
        'if InitVal<0 是从表取值,
        'ReSetFlag=false 只取最大的一个
        'ReSetFlag=true 将所有记录取最大的一个，将其他所有值弄成NULL
        '================================================
        Dim Val As Object, NewVal As Integer, IncTableName As String, T As Object _
        , CheckValFlag As Integer = 0, RowD As SortedList, NewConnFlag As Boolean
        '判断是否有INC表存在，不存在就创建==============================
        If Conn Is Nothing Then Conn = NewConn() : NewConnFlag = True Else NewConnFlag = False
        ' The counter lives in a separate table named from both arguments. E.g. Orders and No give
        ' Orders_No_Inc, with one int column No that is expected to hold a single row.
        IncTableName = TableName & "_" & FieldName & "_Inc"
        Try
            '不支持with(Ttablockx)，人多并发时将因为加锁过多急剧变慢
            RowD = GetDbRow("SELECT Max(" & FieldName & ") as Val,count(*) as Cnt " & _
            "FROM " & IncTableName, , Conn, Transaction)
            ' CheckValFlag meanings: 0 means one counter row exists and will be updated; 1 means a
            ' row must be inserted; 2 means the counter table could not be made and 0 is returned.
            ' With two or more rows, all are deleted and the counter is rebuilt from the data
            ' table.
            Val = RowD("Val")
            If RowD("Cnt") = 0 Then
                CheckValFlag = 1
            ElseIf RowD("Cnt") > 1 Then
                CheckValFlag = 1 : Val = DBNull.Value
                GetDbRow("DELETE FROM " & IncTableName, , Conn, Transaction)
            End If
        Catch ex As SqlException
            ' Any SqlException from the read means a row must be inserted. Number 208 is SQL
            ' Server's invalid object name, i.e. the counter table is missing. The table is then
            ' created with Conn and Transaction both Nothing, so it is made on its own new
            ' connection outside the caller's transaction.
            CheckValFlag = 1
            If ex.Number = 208 Then
                Try
                    GetDbVal("CREATE TABLE " & IncTableName & " (" & FieldName & " int) ", , Nothing, Nothing)
                Catch ex3 As Exception
                    CheckValFlag = 2
                End Try
            End If
            Val = DBNull.Value
        End Try
        '=============================================
        If ReSetFlag AndAlso InitVal < 0 Then
            ' With ReSetFlag and a negative InitVal, the call only empties the counter and returns
            ' the value it held, or -1 if it held none. If that UPDATE fails, the result is
            ' -CheckValFlag-2, i.e. -2, -3 or -4 for flags 0, 1 and 2.
            Try
                GetDbVal("UPDATE " & IncTableName & " SET " & FieldName & "=NULL ", , Conn, Transaction)
            Catch ex As Exception
                If NewConnFlag Then CloseConn(Conn)
                GetDbTableInc = CheckValFlag * (-1) - 2 : Exit Function
            End Try
            If NewConnFlag Then CloseConn(Conn)
            If IsDBNull(Val) Then
                GetDbTableInc = -1 : Exit Function
            Else
                GetDbTableInc = Val : Exit Function
            End If
        ElseIf InitVal < 0 Then
            ' Without ReSetFlag, a negative InitVal is used by its size; e.g. -5 becomes a floor
            ' of 5.
            InitVal = InitVal * (-1)
        End If
        ' A missing counter value, or a reset, restarts from the data table: its max + 1, or
        ' InitVal when the table has no rows. E.g. a max of 41 gives 42. Otherwise the counter's
        ' value + 1 is taken.
        If IsDBNull(Val) Or ReSetFlag Then
            '原始时或重新计数时，就使用原来表的最大值
            Dim ValT As Object = GetDbVal("SELECT Max(" & FieldName & ") FROM " & TableName, , Conn, Transaction)
            If IsDBNull(ValT) Then
                NewVal = InitVal
            Else
                NewVal = ValT + 1
            End If
        Else
            NewVal = Val + 1
        End If
        ' InitVal acts as a floor: a counter of 3 with InitVal 100 gives 100.
        If NewVal < InitVal Then NewVal = InitVal
        ' Flag 1 inserts the first counter row with the new number, flag 0 updates the existing
        ' row, and flag 2 returns 0.
        If CheckValFlag = 1 Then
            GetDbVal("INSERT " & IncTableName & " (" & FieldName & ") VALUES (" & NewVal & ")", , Conn, Transaction)
        ElseIf CheckValFlag = 0 Then
            If ReSetFlag AndAlso Not IsDBNull(Val) Then
                Try
                    T = GetDbVal("SELECT Max(" & FieldName & ") FROM " & IncTableName, , Conn, Transaction)
                Catch ex As Exception
                    T = DBNull.Value
                End Try
                ' On reset the counter is read again. If it still holds the value first read, or
                ' the new number is above it, this call updates it. Otherwise the function calls
                ' itself without reset to take counter + 1. E.g. first read 10, table max 7 gives
                ' 8: a reread of 10 writes 8, while a reread of 12 recurses.
                If Not IsDBNull(T) AndAlso (Val = T Or NewVal > T) Then '最后一个相等，说明控制权由自己控制，直接判断更新
                    GetDbVal("UPDATE " & IncTableName & " SET " & FieldName & "=" & NewVal, , Conn, Transaction)
                Else '发现控制权不在自己手上需要重新获取
                    NewVal = GetDbTableInc(TableName, FieldName, InitVal, False, Conn, Transaction)
                End If
            Else
                ' Plain case: the counter row is set to the number being returned, within the
                ' caller's transaction.
                GetDbVal("UPDATE " & IncTableName & " SET " & FieldName & "=" & NewVal, , Conn, Transaction)
            End If
        Else '计数表建立出错,返回0
            NewVal = 0
        End If
        ' A connection made at the top is closed here, or on the early return of the reset path.
        If NewConnFlag Then CloseConn(Conn)
        GetDbTableInc = NewVal
    End Function

    ''' <summary>
    ''' 取得一个从表中取得下一个增加数字顺序号(指定年份序号)
    ''' </summary>
    ''' <param name="TableName">存放编号的表的表名</param>
    ''' <param name="YearFieldName">Year字段名称</param>
    ''' <param name="YearVal">Year值</param>
    ''' <param name="FieldName">存放编号的表的字段名称</param>
    ''' <param name="Conn">数据库连接句柄变量</param>
    ''' <returns>返回的是Numbric数字类型，0是出错，其他为大于1的整数</returns>
    ''' <remarks>
    ''' 初始最小值在此固定为1<br/>
    ''' 此函数的特点：
    ''' 1.存放的表目前只支持int类型，不支持bigint类型，bigint类型数值存放很大在支持并发更新上问题很多
    ''' 2.用此函数之前并不需要锁定此表由此函数自动控制
    ''' 3.附加的计数表名是TableName_YearFieldName_FieldName_Inc，自动增加,有表或字段时自动添加,请不要变动结构为使用方便
    ''' 4.此函数必须使用同一个事务处理(即Transaction)才有用
    ''' </remarks>
    Public Overloads Shared Function GetDbTableYearInc(ByVal TableName As String _
    , ByVal YearFieldName As String _
    , ByVal YearVal As Integer _
    , ByVal FieldName As String _
    , Optional ByVal InitVal As Integer = 1 _
    , Optional ByVal ReSetFlag As Boolean = False _
    , Optional ByRef Conn As SqlConnection = Nothing _
    , Optional ByRef Transaction As SqlTransaction = Nothing _
    ) As Integer
        '================================================
        'if InitVal<0 是从表取值,
        'ReSetFlag=false 只取最大的一个
        'ReSetFlag=true 将所有记录取最大的一个，将其他所有值弄成NULL
        '================================================
        Dim Val As Object, NewVal As Integer, IncTableName As String, T As Object _
        , CheckValFlag As Integer = 0, RowD As SortedList, NewConnFlag As Boolean
        '判断是否有INC表存在，不存在就创建==============================
        If Conn Is Nothing Then Conn = NewConn() : NewConnFlag = True Else NewConnFlag = False
        ' Same scheme as GetDbTableInc, but one counter table holds a row per year value. E.g.
        ' Orders, FY and No give Orders_FY_No_Inc, with a smallint year column and an int counter
        ' column. Every read and write below is filtered to YearVal.
        IncTableName = TableName & "_" & YearFieldName & "_" & FieldName & "_Inc"
        Try
            '不支持with(Ttablockx)，人多并发时将因为加锁过多急剧变慢
            RowD = GetDbRow("SELECT Max(" & FieldName & ") as Val,count(*) as Cnt " & _
            "FROM " & IncTableName & " WHERE " & YearFieldName & "=" & YearVal, , Conn, Transaction)
            Val = RowD("Val")
            If RowD("Cnt") = 0 Then
                CheckValFlag = 1
            ElseIf RowD("Cnt") > 1 Then
                CheckValFlag = 1 : Val = DBNull.Value
                ' Duplicate rows are deleted only for this year; counters for other years stay.
                GetDbRow("DELETE FROM " & IncTableName & " WHERE " & YearFieldName & "=" & YearVal, , Conn, Transaction)
            End If
        Catch ex As SqlException
            CheckValFlag = 1
            If ex.Number = 208 Then
                Try
                    ' Created on its own new connection, outside the caller's transaction. The
                    ' year column is smallint, so YearVal must fit in -32768 to 32767.
                    GetDbVal("CREATE TABLE " & IncTableName & " (" & YearFieldName & " smallint," & FieldName & " int) ", , Nothing, Nothing)
                Catch ex3 As Exception
                    CheckValFlag = 2
                End Try
            End If
            Val = DBNull.Value
        End Try
        '=============================================
        If ReSetFlag AndAlso InitVal < 0 Then
            Try
                GetDbVal("UPDATE " & IncTableName & " SET " & FieldName & "=NULL WHERE " & YearFieldName & "=" & YearVal, , Conn, Transaction)
            Catch ex As Exception
                If NewConnFlag Then CloseConn(Conn)
                GetDbTableYearInc = CheckValFlag * (-1) - 2 : Exit Function
            End Try
            If NewConnFlag Then CloseConn(Conn)
            If IsDBNull(Val) Then
                GetDbTableYearInc = -1 : Exit Function
            Else
                GetDbTableYearInc = Val : Exit Function
            End If
        ElseIf InitVal < 0 Then
            InitVal = InitVal * (-1)
        End If
        If IsDBNull(Val) Or ReSetFlag Then
            '原始时或重新计数时，就使用原来表的最大值
            Dim ValT As Object = GetDbVal("SELECT Max(" & FieldName & ") FROM " & TableName & " WHERE " & YearFieldName & "=" & YearVal, , Conn, Transaction)
            ' The fallback max is taken only over data-table rows of this year, so a year with no
            ' rows starts at InitVal.
            If IsDBNull(ValT) Then
                NewVal = InitVal
            Else
                NewVal = ValT + 1
            End If
        Else
            NewVal = Val + 1
        End If
        If NewVal < InitVal Then NewVal = InitVal
        ' Unlike GetDbTableInc, a pending insert first rereads this year's counter. If a row with
        ' a value now exists, the function calls itself without reset and continues from that
        ' counter.
        If CheckValFlag <> 0 Then
            Dim TmpVal As SortedList
            Try
                TmpVal = GetDbRow("SELECT Max(" & FieldName & ") as Val,count(*) as Cnt FROM " & IncTableName & " WHERE " & YearFieldName & "=" & YearVal, , Conn, Transaction)
            Catch ex As Exception
                TmpVal = Nothing
            End Try
            ' The recheck counts only when both Val and Cnt are present and Cnt is above 0. A
            ' failed read counts as no row.
            If TmpVal IsNot Nothing AndAlso Not IsDBNull(TmpVal("Val")) AndAlso Not IsDBNull(TmpVal("Cnt")) AndAlso TmpVal("Cnt") > 0 Then
                NewVal = GetDbTableYearInc(TableName, YearFieldName, YearVal, FieldName, InitVal, False, Conn, Transaction)
            Else
                If CheckValFlag = 1 Then
                    Try
                        ' Errors from this INSERT are discarded, and the computed number is
                        ' returned either way.
                        GetDbVal("INSERT " & IncTableName & " (" & YearFieldName & "," & FieldName & ") VALUES (" & YearVal & "," & NewVal & ")", , Conn, Transaction)
                    Catch ex3 As Exception
                    End Try
                Else '计数表建立出错,返回0
                    ' Flag 2 means the counter table could not be created, so 0 is returned.
                    NewVal = 0
                End If
            End If
        ElseIf CheckValFlag = 0 Then
            If ReSetFlag AndAlso Not IsDBNull(Val) Then
                Try
                    T = GetDbVal("SELECT Max(" & FieldName & ") FROM " & IncTableName & " WHERE " & YearFieldName & "=" & YearVal, , Conn, Transaction)
                Catch ex As Exception
                    T = DBNull.Value
                End Try
                ' Same reread rule as GetDbTableInc, limited to the row for YearVal.
                If Not IsDBNull(T) AndAlso (Val = T Or NewVal > T) Then '最后一个相等，说明控制权由自己控制，直接判断更新
                    GetDbVal("UPDATE " & IncTableName & " SET " & FieldName & "=" & NewVal & " WHERE " & YearFieldName & "=" & YearVal, , Conn, Transaction)
                Else '发现控制权不在自己手上需要重新获取
                    NewVal = GetDbTableYearInc(TableName, YearFieldName, YearVal, FieldName, InitVal, False, Conn, Transaction)
                End If
            Else
                GetDbVal("UPDATE " & IncTableName & " SET " & FieldName & "=" & NewVal & " WHERE " & YearFieldName & "=" & YearVal, , Conn, Transaction)
            End If
        End If
        If NewConnFlag Then CloseConn(Conn)
        GetDbTableYearInc = NewVal
    End Function


    ''' <summary>
    ''' 检查编号是否存在
    ''' </summary>
    ''' <param name="TableName">表</param>
    ''' <param name="ChkFieldName">编号字段</param>
    ''' <param name="KeyField">主键字段</param>
    ''' <param name="KeyVal">主键字值</param>
    ''' <param name="ChkNo">检查编号值</param>
    ''' <param name="OtherKeySQL">其他附加主键语法</param>
    ''' <param name="NotKeyField">不检查主键字段</param>
    ''' <param name="NotKeyVal">不检查主键字值</param>
    ''' <param name="NotOtherKeySQL">其他不检查主键语法</param>
    ''' <param name="Conn">连接</param>
    ''' <param name="Transaction">事务处理</param>
    ''' <returns>发现的第一个编号的非主键字段的值集合</returns>
    ''' <remarks></remarks>
    Public Shared Function ChkExistNo(ByVal TableName As String _
    , ByVal ChkFieldName As String _
    , ByVal ChkNo As String _
    , ByVal KeyField As String, ByVal KeyVal As String _
    , Optional ByVal OtherKeySQL As String = Nothing _
    , Optional ByVal NotKeyField As String = Nothing _
    , Optional ByVal NotKeyVal As String = Nothing _
    , Optional ByVal NotOtherKeySQL As String = Nothing _
    , Optional ByRef Conn As SqlConnection = Nothing _
    , Optional ByRef Transaction As SqlTransaction = Nothing _
    ) As Object
        Dim SQL As String
        Dim SQL1 As String
        Dim NotSQL As String
        ' With NotKeyField, the query returns that column from the first matching row, and
        ' NotKeyVal excludes rows holding that value. Without NotKeyField, a count is returned and
        ' NotKeyVal is ignored.
        If Not NotKeyField = Nothing Then
            SQL1 = "TOP 1 " & NotKeyField
            If Not NotKeyVal Is Nothing Then
                ' Quotes in values are doubled before being placed in the SQL text; e.g. it's
                ' becomes 'it''s'.
                NotSQL = NotKeyField & "='" & Replace(NotKeyVal, "'", "''") & "'"
            End If
        Else
            SQL1 = "ISNULL(COUNT(*),0) AS Cnt"
        End If

        ' OtherKeySQL and NotOtherKeySQL are raw SQL fragments. Each is joined with AND to its key
        ' condition and inserted without change.
        If Not NotOtherKeySQL = Nothing Then
            If Not NotSQL = Nothing Then NotSQL &= " AND "
            NotSQL &= NotOtherKeySQL
        End If
        If Not KeyField = Nothing Then
            SQL = KeyField & "='" & Replace(KeyVal, "'", "''") & "'"
        End If
        If Not OtherKeySQL = Nothing Then
            If Not SQL = Nothing Then SQL &= " AND "
            SQL &= OtherKeySQL
        End If
        ' Worked example: TableName T, ChkFieldName No, ChkNo A1, no KeyField, NotKeyField Id and
        ' NotKeyVal 7 give SELECT TOP 1 Id FROM T WHERE  No = 'A1'  AND NOT (Id='7'). This returns
        ' the Id of another row already using A1.
        SQL1 = "SELECT " & SQL1 & " FROM " & TableName & " WHERE  " & ChkFieldName & " = '" & Replace(ChkNo, "'", "''") & "' "
        If Not SQL = Nothing Then
            SQL1 &= " AND (" & SQL & ")"
        End If
        If Not NotSQL = Nothing Then
            SQL1 &= " AND NOT (" & NotSQL & ")"
        End If
        ChkExistNo = GetDbVal(SQL1, , Conn, Transaction)
        ' A NULL cell becomes Nothing. With no matching row, the TOP 1 form also gives Nothing,
        ' while the count form returns 0.
        If IsDBNull(ChkExistNo) Then
            ChkExistNo = Nothing
        End If
    End Function

    ''' <summary>
    ''' 根据过滤条件取第一行相应字段值
    ''' </summary>
    Public Overloads Shared Function GetDbFieldVal(ByVal Field As String _
        , ByVal TableName As String _
        , ByVal Filter As String _
        , Optional ByRef Conn As SqlConnection = Nothing _
        , Optional ByRef Transaction As SqlTransaction = Nothing _
    ) As Object
        ' Field, TableName and Filter are raw SQL pieces, and Filter is added after WHERE only
        ' when it is non-empty.
        Dim SQL As String = "SELECT TOP 1 " & Field & " FROM " & TableName
        ' Any error, and also no row, gives Nothing. A NULL cell comes back as DBNull.Value, since
        ' it is not converted here.
        Try
            If Filter = Nothing Then
                GetDbFieldVal = GetDbVal(SQL, , Conn, Transaction)
            Else
                GetDbFieldVal = GetDbVal(SQL & " WHERE " & Filter, , Conn, Transaction)
            End If
        Catch ex As Exception
            GetDbFieldVal = Nothing
        End Try
    End Function

    '=============================对应DbFun的功能===============================================

    ''' <summary>
    ''' 根据输入参数集自动产生INSERT、UPDATE、Delete语法
    ''' </summary>
    ''' <param name="Params">参数集合</param>
    ''' <param name="TableName">表名或视图名</param>
    ''' <param name="SQLType">数据更新类型I,U,D</param>
    ''' <param name="KeyCnt">主键个数用在D或U的Where部分</param>
    ''' <param name="GetParamNameStart">取得参数名称时所需要去掉的前导符号数目，SQLServer中有@则为1，Oracle为2(:+参数名),OleDB为0</param>
    ''' <remarks></remarks>
    Public Shared Function GetDbExec(ByVal Params As IDataParameterCollection, ByVal TableName As String, Optional ByVal SQLType As String = "I", _
        Optional ByVal KeyCnt As Integer = 0, Optional ByVal GetParamNameStart As Integer = 2, _
        Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Transaction As SqlTransaction = Nothing) As Integer
        Return GetDbExec(DbFun.GetSQL(Params, SQLType, TableName, KeyCnt, GetParamNameStart), Params, Conn, Transaction)
    End Function
    ''' <summary>
    ''' 返回第一行第一列数值(可根据Params产生SQL)
    ''' </summary>
    Public Shared Function GetDbVal(ByVal Params As IDataParameterCollection, ByVal TableName As String _
        , Optional ByVal SQLType As String = "I", Optional ByVal KeyCnt As Integer = 0, Optional ByVal GetParamNameStart As Integer = 2 _
        , Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Transaction As SqlTransaction = Nothing) As Object
        ' Same as the parameter-built GetDbExec, returning the first value instead of a row count.
        Return GetDbVal(DbFun.GetSQL(Params, SQLType, TableName, KeyCnt, GetParamNameStart), Params, Conn, Transaction)
    End Function
    ''' <summary>
    ''' 返回第一行所有列数值(可根据Params产生SQL)
    ''' </summary>
    Public Shared Function GetDbRow(ByVal Params As IDataParameterCollection, ByVal TableName As String _
        , Optional ByVal SQLType As String = "I", Optional ByVal KeyCnt As Integer = 0, Optional ByVal GetParamNameStart As Integer = 2 _
        , Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Transaction As SqlTransaction = Nothing) As SortedList
        ' Same as the parameter-built GetDbExec, returning the first row as a keyed list.
        Return GetDbRow(DbFun.GetSQL(Params, SQLType, TableName, KeyCnt, GetParamNameStart), Params, Conn, Transaction)
    End Function
    ''' <summary>
    ''' 返回数据表(可根据Params产生SQL)
    ''' </summary>
    Public Shared Function GetDbTable(ByVal Params As IDataParameterCollection, ByVal TableName As String _
        , Optional ByVal SQLType As String = "I", Optional ByVal KeyCnt As Integer = 0, Optional ByVal GetParamNameStart As Integer = 2 _
        , Optional ByRef Conn As SqlConnection = Nothing, Optional ByRef Transaction As SqlTransaction = Nothing) As DataTable
        ' Same as the parameter-built GetDbExec, returning the whole result as a table.
        Return GetDbTable(DbFun.GetSQL(Params, SQLType, TableName, KeyCnt, GetParamNameStart), Params, Conn, Transaction)
    End Function


    Public Shared Function WriteLog(Optional ByVal Msg As String = Nothing) As Object
        ' Every Get call logs here with no Msg, so SQLLogFile records each statement. SQLMsgFile
        ' is used only when SQLLogFile is unset and a message is given. With neither key set,
        ' nothing is written.
        Dim wrFile As String = System.Configuration.ConfigurationSettings.AppSettings("SQLLogFile")
        If wrFile = Nothing AndAlso Not Msg = Nothing Then wrFile = ConfigurationSettings.AppSettings("SQLMsgFile")
        If Not wrFile = Nothing Then
            Try
                ' The file path is mapped through the current request and opened for appending.
                ' Outside a web request HttpContext.Current is Nothing, so this line throws and
                ' the outer Catch drops the entry; console runs write no log.
                Dim sw As New System.IO.StreamWriter(HttpContext.Current.Server.MapPath(wrFile), True)
                sw.Write("--#" & DateTime.Now.ToString & "#")
                Try
                    ' The request URL is optional, and a failure here only leaves it out.
                    sw.Write("  " & HttpContext.Current.Request.Url.AbsoluteUri)
                Catch ex As Exception
                End Try
                sw.Write(vbCrLf)
                ' With parameters, each name in a copy of LastSQL is replaced by its value to give
                ' a readable statement, and each value is also listed on its own comment line.
                ' LastSQL itself is unchanged.
                If Not LastParams Is Nothing Then
                    Dim SQL As String = LastSQL, Param As SqlParameter
                    sw.Write("--[Parameter Count:" & LastParams.Count & "]" & vbCrLf)
                    For Each Param In LastParams
                        ' An error on one parameter skips that parameter, and the rest are still
                        ' written.
                        Try
                            If IsDBNull(Param.Value) Then
                                SQL = SQL.Replace(Param.ParameterName, "NULL")
                                sw.Write("--" & Param.ParameterName & "=NULL" & vbCrLf)
                            Else
                                ' Text, date and Guid types are written in quotes and other types
                                ' as plain text; e.g. @Name "Ann" becomes 'Ann' and @Qty 5 becomes
                                ' 5.
                                Select Case Param.DbType
                                    Case DbType.AnsiString, DbType.Date, DbType.DateTime, DbType.Guid, _
                                        DbType.String, DbType.AnsiStringFixedLength, DbType.StringFixedLength
                                        SQL = SQL.Replace(Param.ParameterName, "'" & Param.Value & "'")
                                        sw.Write("--" & Param.ParameterName & "=" & "'" & Param.Value & "'" & vbCrLf)
                                    Case Else
                                        SQL = SQL.Replace(Param.ParameterName, CStr(Param.Value))
                                        sw.Write("--" & Param.ParameterName & "=" & Param.Value & vbCrLf)
                                End Select
                            End If
                        Catch ex As Exception
                        End Try
                    Next 'for
                    sw.Write(SQL)
                Else
                    sw.Write(LastSQL)
                End If
                If Not Msg = Nothing Then
                    sw.Write(vbCrLf & "---Message---" & vbCrLf)
                    sw.Write(Msg)
                End If
                ' A dashed line ends each entry, and the writer is closed at the end of the entry.
                sw.Write(vbCrLf & "-------------------------------------------------------------------------------" & vbCrLf)
                sw.Close()
            Catch ex As Exception
            End Try
        End If
    End Function


End Class

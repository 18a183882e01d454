' Queues client-script fragments per page and writes them all out when that page unloads. Show and
' setFocus turn their input into "js:" fragments and pass them to Write. Write keeps one Queue per
' page in a shared Hashtable keyed by the current handler, and hooks Unload on the first fragment.
' The Unload handler writes the fragments in order, wraps "js:" and "vb:" fragments in script
' tags, and then drops the page's entry. OnlyRunCheck works separately: it keeps a timestamp token
' in Session so that a newer run can stop an older run of the same job.
Imports System
Imports System.Text
Imports System.Web
Imports System.Web.UI

Public Class WebScriptFun

#Region "<<傳出 方法function>>"

    ''' <summary>
    ''' 只執行一次檢查
    ''' </summary>
    ''' <param name="TimeStampStr">ByRef時間序變數字串,null:設新值*空:結果輸出</param>
    ''' <param name="RunName">"_OnlyRunCheck_"Session名</param>
    ''' <param name="ClearFlag">是否清值*空字串</param>
    ''' <returns>是否繼續執行</returns>
    ''' <remarks></remarks>
    Public Shared Function OnlyRunCheck(ByRef TimeStampStr As String, Optional ByVal RunName As String = "_OnlyRunCheck_", Optional ByVal ClearFlag As Boolean = False) As Boolean
        If HttpContext.Current.Handler Is Nothing Then Return True
        If RunName Is Nothing Then RunName = "_OnlyRunCheck_"
        ' A Nothing stamp starts a new run. The stamp, taken to seven fractional digits, is stored
        ' in Session and handed back through ByRef, so the caller passes it on later checks.
        If TimeStampStr Is Nothing Then
            TimeStampStr = Now().ToString("yyyy/MM/dd HH:mm:ss.fffffff")
            CType(HttpContext.Current.Handler, Page).Session(RunName) = TimeStampStr
        ElseIf TimeStampStr <> CType(HttpContext.Current.Handler, Page).Session(RunName) Then
            CType(HttpContext.Current.Handler, Page).Response.Clear()    '全清重新回應
            CType(HttpContext.Current.Handler, Page).Response.Write("已有新的工作(" + CType(HttpContext.Current.Handler, Page).Session(RunName) + ")取代本作業,本作業停止...")
            CType(HttpContext.Current.Handler, Page).Response.End()
            Return False
        End If
        ' Clearing removes the token after a passing check. Any other run that checks afterwards
        ' sees a mismatch and stops.
        If ClearFlag Then CType(HttpContext.Current.Handler, Page).Session.Remove(RunName)
        Return True 'continue
    End Function

    ''' <summary>
    ''' 顯示訊息
    ''' </summary>
    ''' <param name="sMessage">顯示訊息</param>
    ''' <remarks></remarks>
    Public Shared Sub Show(ByVal sMessage As String)
        Write("js:alert(""" + sMessage.Replace("\", "\\").Replace(vbCrLf, "\n").Replace("""", "\""").Replace("'", "\'").Replace("<", "\u003C").Replace(">", "\u003E") + """);")
    End Sub


    ''' <summary>
    ''' 輸出script,以起始符定VBscript:vb:,JavaScript:js:,其餘VBscript
    ''' </summary>
    ''' <param name="sScript">script:</param>
    ''' <remarks></remarks>
    Public Shared Sub Write(ByVal sScript As String)
        Dim VBcode As Queue
        If s_executingPages Is Nothing Then
            s_executingPages = New Hashtable()
        End If
        ' The first fragment for a page creates its queue and attaches the Unload handler once.
        ' Later fragments are added to the same queue.
        If Not s_executingPages.Contains(HttpContext.Current.Handler) Then
            Dim p As Page = CType(HttpContext.Current.Handler, Page)
            If p IsNot Nothing Then
                VBcode = New Queue()
                VBcode.Enqueue(sScript)
                s_executingPages.Add(HttpContext.Current.Handler, VBcode)
                AddHandler p.Unload, AddressOf s_ExecutingPage_Unload
            End If
        Else
            VBcode = DirectCast(s_executingPages(HttpContext.Current.Handler), Queue)
            VBcode.Enqueue(sScript)
        End If
    End Sub

    ''' <summary>
    ''' 設定控制項焦點
    ''' </summary>
    ''' <param name="Ctrl">控制項</param>
    ''' <remarks></remarks>
    Public Shared Sub setFocus(ByVal Ctrl As Control)
        ' The try/catch is inside the emitted script, so a missing element or the absence of
        ' document.all does not raise a browser script error.
        Write("js:try{document.all." & Ctrl.ClientID & ".focus();}catch (e){;}")
    End Sub

#End Region

#Region "<<私用 方法function>>"

    '加入Queue,Unload時回應 (synchronized for requests on several threads)
    Private Shared s_executingPages As Hashtable = Hashtable.Synchronized(New Hashtable())

    Private Shared Sub s_ExecutingPage_Unload(ByVal sender As Object, ByVal e As EventArgs)
        If s_executingPages IsNot Nothing Then
            Dim VBcode As Queue
            VBcode = DirectCast(s_executingPages(HttpContext.Current.Handler), Queue)  '執行的頁面-輸出Script
            If VBcode IsNot Nothing Then
                Dim sb As StringBuilder = New StringBuilder()
                ' The count is read before dequeuing, so the loop takes exactly the fragments that
                ' were queued.
                Dim iScriptCount As Integer = VBcode.Count
                For iScript As Integer = 1 To iScriptCount
                    Dim s As String = CType(VBcode.Dequeue(), String)
                    If s.StartsWith("js:") Then
                        ' Substring(3) strips the "js:" or "vb:" prefix. Fragments without either
                        ' prefix are written as they are.
                        sb.Append("<script language='javascript'>" + s.Substring(3) + "</script>")
                    ElseIf s.StartsWith("vb:") Then
                        sb.Append("<script language='vbscript'>" + s.Substring(3) + "</script>")
                    Else
                        sb.Append(s)
                    End If
                Next
                ' The entry is removed before writing, so the table no longer holds the page. The
                ' markup is written during Unload, after the page has rendered.
                s_executingPages.Remove(HttpContext.Current.Handler)
                HttpContext.Current.Response.Write(sb.ToString())
            End If
        End If
    End Sub

#End Region

End Class

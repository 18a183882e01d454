Imports System
Imports System.Text
Imports System.Web
Imports System.Web.UI

''' <summary>
''' 訊息處理(WebMsg:Show())
''' </summary>
''' <remarks></remarks>
Public Class WebMsgFun
    ''' <summary>
    ''' One table serves the whole application, keyed by page instance, and is synchronized for
    ''' requests on several threads. Each entry is removed on that page's Unload.
    ''' </summary>
    Private Shared m_executingPages As Hashtable = Hashtable.Synchronized(New Hashtable())

#Region "<<傳出 方法function>>"

    ''' <summary>
    ''' 顯示訊息, 加入Queue, Unload時以javascript顯示
    ''' </summary>
    ''' <param name="sMessage">顯示訊息</param>
    ''' <remarks></remarks>
    Public Shared Sub Show(ByVal sMessage As String)

        If (m_executingPages Is Nothing) Then

            m_executingPages = New Hashtable()
        End If
        ' 利用一個 Hashtable 儲存訊息
        ' Hashtable的 key 為該訊息所屬的 Page object, value 為訊息的 queue
        ' 這樣的好處是, 可讓單一頁面出現多個訊息

        If (Not m_executingPages.Contains(HttpContext.Current.Handler)) Then

            Dim p As Page = CType(HttpContext.Current.Handler, Page)

            If (Not p Is Nothing) Then

                Dim msgQueue As Queue = New Queue()
                msgQueue.Enqueue(sMessage)
                m_executingPages.Add(HttpContext.Current.Handler, msgQueue)
                ' The Unload handler is attached only with a page's first message, so it runs once
                ' per page.
                AddHandler p.Unload, AddressOf ExecutingPage_Unload
            End If
        Else


            Dim msgQueue As Queue = CType(m_executingPages(HttpContext.Current.Handler), Queue)
            msgQueue.Enqueue(sMessage)
        End If


    End Sub

#End Region

#Region "<<私用 方法function>>"


    Private Shared Sub ExecutingPage_Unload(ByVal sender As Object, ByVal e As EventArgs)
        ' 當頁面 Unload 時, 將訊息取出顯示
        
        If (m_executingPages IsNot Nothing) Then
            Dim msgQueue As Queue = CType(m_executingPages(HttpContext.Current.Handler), Queue)
            
            If msgQueue IsNot Nothing Then
                Dim sb As StringBuilder = New StringBuilder()
                Dim iMsgCount As Integer = msgQueue.Count
                sb.Append("<script language='javascript'>")

                For iMsg As Integer = 1 To iMsgCount
                    Dim s As String = CStr(msgQueue.Dequeue())
                    ' 避免訊息中帶有特殊符號而導致 javascript 錯誤
                    ' 所以先將特殊字元進行轉換

                    s = s.Replace("\", "\\").Replace(vbCrLf, "\n").Replace("""", "\""").Replace("'", "\'").Replace("<", "\u003C").Replace(">", "\u003E")
                    sb.Append("alert( """ + s + """ );")
                Next
                sb.Append("</script>")


                ' Removed before writing so the shared table does not hold the page instance.
                ' Unload comes after rendering, so the script follows the page markup.
                m_executingPages.Remove(HttpContext.Current.Handler)
                HttpContext.Current.Response.Write(sb.ToString())

            End If
        
        End If


    End Sub

#End Region

End Class

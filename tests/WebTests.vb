Imports System.Data
Imports System.IO
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Xunit

' Page helpers inside a request of the web app that WebHost runs (see JobPage).
Public Class WebTests

    Private Shared Function Before(Html As String) As String
        Return Html.Substring(0, Html.IndexOf("<p>markup</p>"))
    End Function

    <Fact>
    Public Sub MessagesComeOutOnceAfterTheMarkup()
        Dim Html As String = WebHost.Host.Run("Msg")
        Dim Script As String = "<script language='javascript'>alert( ""a\""b\n\u003Cc\u003E"" );alert( ""second"" );</script>"
        Assert.EndsWith("<p>end</p>" & Script, Html)
        ' Equal first and last positions prove the block is written only once, and the State
        ' request shows no alert, so messages do not carry into a later request.
        Assert.Equal(Html.IndexOf(Script), Html.LastIndexOf(Script))
        Assert.DoesNotContain("alert", WebHost.Host.Run("State"))
    End Sub

    <Fact>
    Public Sub ScriptsComeOutInOrder()
        ' Script blocks come out after the page markup in the order they were added, with
        ' javascript, vbscript and plain markup kept as given and the focus call wrapped in
        ' try/catch.
        Assert.EndsWith("<p>end</p><script language='javascript'>a();</script><script language='vbscript'>b</script><i>plain</i>" &
                        "<script language='javascript'>alert(""x\""y"");</script><script language='javascript'>try{document.all.box.focus();}catch (e){;}</script>",
                        WebHost.Host.Run("Script"))
    End Sub

    <Fact>
    Public Sub NewerRunReplacesTheResponse()
        ' The whole response equals the notice, so none of the page's own markup is left.
        Assert.Equal("已有新的工作(newer)取代本作業,本作業停止...", WebHost.Host.Run("RunCheck"))
    End Sub

    <Fact>
    Public Sub ViewStateStore()
        ' Before drops the page markup, so only the job's bracketed values are compared.
        Assert.Equal("[5|5|x|True|1][2|True]", Before(WebHost.Host.Run("State")))
    End Sub

    <Fact>
    Public Sub GridListsFromBoundRows()
        Assert.Equal("[True][1|A|Apple][1|B|Banana][1|C|Cherry]", Before(WebHost.Host.Run("GridRows")))
    End Sub

    <Fact>
    Public Sub ListsFromPostedValues()
        ' %24 is the URL-encoded "$", so grid rows post names like grid$ctl01$ddl, and each _KN_
        ' key pairs a posted value with its text, as B with Banana; the second grid row has no
        ' _KN_ entry.
        Dim Html As String = WebHost.Host.Run("Posted", "d1=B&d1_KN_=Banana&d2=C&t2=Cherry&d4=Q&grid%24ctl01%24ddl=Z&grid%24ctl01%24ddl_KN_=Zed&grid%24ctl02%24ddl=Y")
        Assert.Equal("[Banana|True|True|Q][C|Cherry|A|1][B|Banana|A|A-text][Q|Cherry|True][1|Z|Zed][0||][0||]", Before(Html))
    End Sub

    <Fact>
    Public Sub WorkDatesFromTheSession()
        Assert.Equal("[112|4|4|109][2023/05/31|2023/03/15|2023/04/05|2023/04/20|'2023/05/31']", Before(WebHost.Host.Run("SessionDates")))
    End Sub

    <Fact>
    Public Sub SqlLogOfTheRequest()
        ' The table is created before the request and dropped after it, and DefConnStr is reset so
        ' later tests do not inherit this connection.
        SqlServerHost.Use()
        MsDbFun.GetDbExec("CREATE TABLE WebLog (Id int, Name nvarchar(10))")
        Assert.Equal("[" & SqlServerHost.ConnStr & "][1]", Before(WebHost.Host.Run("Log")))
        Assert.Equal("Ann", MsDbFun.GetDbVal("SELECT Name FROM WebLog WHERE Id = 5"))
        Dim Log As String = File.ReadAllText(Path.Combine(WebHost.AppDir, "sql.log"))
        ' Each logged statement follows the request path, lists its parameter count and values,
        ' shows the values substituted into the SQL and ends with a dash line, all joined by CRLF.
        Assert.Contains("/job.aspx?job=Log" & vbCrLf & "--[Parameter Count:2]" & vbCrLf & "--@Id=5" & vbCrLf & "--@Name='Ann'" & vbCrLf &
                        "INSERT INTO WebLog (Id, Name) VALUES (5, 'Ann')" & vbCrLf & "-----", Log)
        MsDbFun.GetDbExec("DROP TABLE WebLog")
        MsDbFun.DefConnStr = Nothing
    End Sub

    ' The list helpers that need no request.
    <Fact>
    Public Sub FillingAList()
        Dim DDL As New DropDownList
        DDL.Items.Add(New ListItem("Bee", "B")) : DDL.SelectedIndex = 0
        ' The "(none)" entry gets an empty value ahead of A, B and C, so the kept selection B is
        ' returned at index 2.
        Assert.Equal(2, WebDDListFun.SetItems(DDL, JobPage.Codes(), "(none)"))
        Assert.Equal(",A,B,C", String.Join(",", DDL.Items.Cast(Of ListItem).Select(Function(I) I.Value)))
        Assert.Equal("Banana", DDL.SelectedItem.Text)
        DDL.Items.Clear() : DDL.Items.Add("BX") : DDL.SelectedIndex = 0
        ' An old value with no match, BX here, gives 0.
        Assert.Equal(0, WebDDListFun.SetItems(DDL, JobPage.Codes()))
        DDL.Items.Clear() : DDL.Items.Add("BX") : DDL.SelectedIndex = 0
        ' With the sixth argument True, BX matches B at index 1, as FindIdx does with True below.
        Assert.Equal(1, WebDDListFun.SetItems(DDL, JobPage.Codes(), , , , True))
        DDL.Items.Clear() : DDL.Items.Add(New ListItem("Zed", "Z")) : DDL.SelectedIndex = 0
        ' With the fifth argument True, the unmatched Zed is kept after A, B and C at index 3 and
        ' stays selected.
        Assert.Equal(3, WebDDListFun.SetItems(DDL, JobPage.Codes(), , , True))
        Assert.Equal("Zed", DDL.SelectedItem.Text)

        Dim Items As ListItem() = WebDDListFun.StrToItems("A:Apple;B:Banana", , ":")
        Assert.Equal("A=Apple,B=Banana", String.Join(",", Items.Select(Function(I) I.Value & "=" & I.Text)))
        Assert.Equal("Av=A:Apple", WebDDListFun.StrToItems("A:Apple", , ":v").Select(Function(I) I.Value & "=" & I.Text).Single())
        ' Without a separator, the whole entry serves as both value and text.
        Assert.Equal("x=x", WebDDListFun.StrToItems("x").Select(Function(I) I.Value & "=" & I.Text).Single())

        Dim L As ListItemCollection = DDL.Items
        Assert.Equal(1, WebDDListFun.FindIdx(L, "B"))
        Assert.Equal(-1, WebDDListFun.FindIdx(L, "BX"))
        Assert.Equal(1, WebDDListFun.FindIdx(L, "BX", True))
        ' With no text given, the value is used as the text, and position -2 puts it at index 3 of
        ' the four items.
        Assert.Equal(3, WebDDListFun.AddItem(L, "n", , -2))
        Assert.Equal("n", L(3).Text)
        ' Positions past either end append, so 9 gives 5 and -20 gives 6.
        Assert.Equal(5, WebDDListFun.AddItem(L, "m", "Em", 9))
        Assert.Equal(6, WebDDListFun.AddItem(L, "k", "Kay", -20))
        ' An existing value returns its index and leaves the text as it was.
        Assert.Equal(1, WebDDListFun.AddItem(L, "B", "ignored"))
        Assert.Equal("Banana", L(1).Text)
        Assert.Equal(7, WebDDListFun.SetItem(L, "s", "Ess"))
        Assert.True(L(7).Selected)
    End Sub

    <Fact>
    Public Sub ListsFromDataRows()
        Dim Row As DataRow = JobPage.Codes().Rows(1)
        Dim DDL As New DropDownList With {.DataValueField = "Code", .DataTextField = "Name"}
        DDL.Items.Add("old")
        ' The control's DataValueField and DataTextField pick the row's columns, and by default
        ' the old items are replaced, leaving one.
        Assert.Equal("Banana", WebDDListFun.SetDDListRow(DDL, Row).Text)
        Assert.Equal("B", DDL.SelectedValue)
        Assert.Equal(1, DDL.Items.Count)
        ' False keeps the existing items, so the list grows to two.
        Assert.Equal("B", WebDDListFun.SetDDListRow(DDL, Row, "Code", "Code", False).Text)
        Assert.Equal(2, DDL.Items.Count)
        Assert.Equal("v", WebDDListFun.SetDDListRow(DDL, Nothing, "v").Text)
        Assert.Equal("Vee", WebDDListFun.SetDDListRow(DDL, Nothing, "v", "Vee").Text)
        Assert.Null(WebDDListFun.SetDDListRow(DDL, Nothing))
        ' No DataValueField or a missing column gives Nothing and leaves the items untouched.
        Assert.Null(WebDDListFun.SetDDListRow(New DropDownList, Row))
        Dim NoColumn As New DropDownList With {.DataValueField = "NoColumn"}
        NoColumn.Items.Add("old")
        Assert.Null(WebDDListFun.SetDDListRow(NoColumn, Row))
        Assert.Equal(1, NoColumn.Items.Count)

        Dim Panel As New Panel, Inner As New Panel, D2 As New DropDownList With {.DataValueField = "Code"}
        Inner.Controls.Add(D2) : Panel.Controls.Add(Inner) : Panel.Controls.Add(New DropDownList With {.DataValueField = "Name"})
        ' Nested containers are searched too, so D2 inside Inner is set.
        WebDDListFun.SetAllDDListRow(Panel.Controls, Row)
        Assert.Equal("B", D2.SelectedValue)
        Assert.Equal("Banana", CType(Panel.Controls(1), DropDownList).SelectedValue)

        ' The last segment of the sibling's id is swapped for the given id, with ":" as the
        ' default separator, and a Nothing sibling returns the id unchanged.
        Assert.Equal("Grid1:_ctl2:txtA", WebDDListFun.GetGridName("txtA", "Grid1:_ctl2:ddlA"))
        Assert.Equal("g$t", WebDDListFun.GetGridName("t", "g$d", "$"))
        Assert.Equal("t", WebDDListFun.GetGridName("t", Nothing))
    End Sub

End Class

Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

' The tests' page, run inside the web app by WebHost: markup, a form as its second top-level
' control, and one public method a test, picked by the query string's "job".
Public Class JobPage
    Inherits Page
    Implements IRequiresSessionState

    Public ReadOnly Form1 As New HtmlForm With {.ID = "form1"}

    Protected Overrides Sub OnInit(e As EventArgs)
        Controls.Add(New LiteralControl("<p>markup</p>"))
        Controls.Add(Form1)
        Controls.Add(New LiteralControl("<p>end</p>"))
        MyBase.OnInit(e)
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        CallByName(Me, Request.QueryString("job"), CallType.Method)
    End Sub

    Private Sub Out(ParamArray Values() As Object)
        Response.Write("[" & String.Join("|", Values) & "]")
    End Sub

    Friend Shared Function Codes() As DataTable
        Dim DT As New DataTable
        DT.Columns.Add("Code") : DT.Columns.Add("Name")
        DT.Rows.Add("A", "Apple") : DT.Rows.Add("B", "Banana") : DT.Rows.Add("C", "Cherry")
        Return DT
    End Function

    ' A grid bound in this request whose template column holds a DropDownList "ddl".
    Private Function CodeGrid() As DataGrid
        Dim Grid As New DataGrid With {.ID = "grid", .AutoGenerateColumns = False}
        Dim Col As New TemplateColumn With {.ItemTemplate = New ListTemplate}
        Grid.Columns.Add(Col)
        Form1.Controls.Add(Grid)
        Grid.DataSource = Codes()
        Grid.DataBind()
        Return Grid
    End Function

    Private Class ListTemplate
        Implements ITemplate
        Public Sub InstantiateIn(Container As Control) Implements ITemplate.InstantiateIn
            Container.Controls.Add(New DropDownList With {.ID = "ddl", .DataValueField = "Code", .DataTextField = "Name"})
        End Sub
    End Class

    Private Function List(Id As String, ParamArray Values() As String) As DropDownList
        Dim DDL As New DropDownList With {.ID = Id}
        For Each V As String In Values : DDL.Items.Add(New ListItem(V & "-text", V)) : Next
        Form1.Controls.Add(DDL)
        Return DDL
    End Function

    ' Each grid row's list: item count, selected value and text.
    Private Sub OutGrid(Grid As DataGrid)
        For Each Item As DataGridItem In Grid.Items
            Dim DDL As DropDownList = Item.Controls(0).Controls(0)
            Out(DDL.Items.Count, DDL.SelectedValue, If(DDL.SelectedItem Is Nothing, "", DDL.SelectedItem.Text))
        Next
    End Sub

    Public Sub Msg()
        WebMsgFun.Show("a""b" & vbCrLf & "<c>")
        WebMsgFun.Show("second")
    End Sub

    Public Sub Script()
        Dim Box As New TextBox With {.ID = "box"}
        Form1.Controls.Add(Box)
        WebScriptFun.Write("js:a();")
        WebScriptFun.Write("vb:b")
        WebScriptFun.Write("<i>plain</i>")
        WebScriptFun.Show("x""y")
        WebScriptFun.setFocus(Box)
    End Sub

    Public Sub RunCheck()
        Dim Stamp As String = Nothing
        Out(WebScriptFun.OnlyRunCheck(Stamp), Stamp = Session("_OnlyRunCheck_"), WebScriptFun.OnlyRunCheck(Stamp, Nothing, True), Session("_OnlyRunCheck_") Is Nothing)
        Session("_OnlyRunCheck_") = "newer"
        WebScriptFun.OnlyRunCheck(Stamp)
        Out("not reached")
    End Sub

    Public Sub State()
        Dim S As New WebStateFun
        S("k") = 5
        S("j", "other") = "x"
        Out(S("k"), WebStateFun.GetState()("k"), S("j", "other"), S("k", "other") Is Nothing, S(Nothing).Count)
        Out(Form1.Controls.OfType(Of WebStateFun.StateCtrl)().Count(), WebStateFun.GetStateCtrl() Is Form1.FindControl("_State_"))
    End Sub

    Public Sub GridRows()
        Dim Grid As DataGrid = CodeGrid()
        Out(WebDDListFun.SetGridDDListRow(Grid) Is Nothing)
        OutGrid(Grid)
    End Sub

    Public Sub Posted()
        Dim D1 As DropDownList = List("d1", "A"), D2 As DropDownList = List("d2", "A"), D3 As DropDownList = List("d3", "A")
        Dim D4 As DropDownList = List("d4", "A")
        D2.Attributes("SLKeep") = "t2"
        Out(WebDDListFun.BindDDList(D1).Text, WebDDListFun.BindDDList(D1) Is Nothing, WebDDListFun.BindDDList(D4) Is Nothing, WebDDListFun.BindDDList(D4, False).Text)
        WebDDListFun.BindAllDDList(Form1.Controls)
        Out(D2.SelectedValue, D2.SelectedItem.Text, D3.SelectedValue, D3.Items.Count)
        Out(WebDDListFun.GetDDListValue(D1), WebDDListFun.GetDDListText(D1), WebDDListFun.GetDDListValue(D3), WebDDListFun.GetDDListText(D3))
        Out(WebDDListFun.GetCtrlRequest(D4), WebDDListFun.GetDDListTextRequest(D2), WebDDListFun.GetDDListTextRequest(D3) Is Nothing)
        Dim Grid As DataGrid = CodeGrid()
        WebDDListFun.BindGridDDList(Grid)
        OutGrid(Grid)
    End Sub

    Public Sub SessionDates()
        Session("default_Year") = 112
        Session("default_Month") = 4
        Out(WebDateFun.GetWorkCYear(), WebDateFun.GetWorkMonth(), WebDateFun.GetWorkMonth("x"), WebDateFun.GetWorkCYear("2020"))
        Out(WebDateFun.StrToDate("5"), WebDateFun.StrToDate("0315"), WebDateFun.StrToDate("", -5), WebDateFun.StrToDate("20"), WebDateFun.StrToDateSQL("5"))
    End Sub

    Public Sub Log()
        MsDbFun.DefConnStr = Nothing
        Out(MsDbFun.GetSqlConnStr())
        Dim P As New DbClass.ParameterCollection
        P.Add(New SqlParameter("@Id", 5)) : P.Add(New SqlParameter("@Name", "Ann"))
        Out(MsDbFun.GetDbExec("INSERT INTO WebLog (Id, Name) VALUES (@Id, @Name)", P))
    End Sub
End Class

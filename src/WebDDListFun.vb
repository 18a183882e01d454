' Shared helpers that fill, search and rewrite ASP.NET DropDownList items. SetItems binds a
' DataTable, then uses AddItem to insert an optional blank entry, and then uses SetItem or FindIdx
' to bring back the earlier selection. SetGridDDListRow walks every grid row, SetAllDDListRow
' recurses through the child controls, and SetDDListRow collapses each list to one item built from
' a data row. BindGridDDList follows the same path to reach BindDDList, which rebuilds a list from
' the posted form value and text. The posted text is read by GetDDListTextRequest, which uses
' GetGridName to build the key of a companion field.
Imports System.Web
Imports System.Web.UI

''' <summary>
''' DropDownList處理 (FindIdx,AddItem,SetItem,SetItems,BindDDList,BindAllDDList,BindGridDDList,SetDDListRow,SetAllDDListRow,SetGridDDListRow)
''' </summary>
''' <remarks></remarks>
Public Class WebDDListFun

#Region "<<傳出 方法function>>"

    ''' <summary>
    ''' DropDownList設定資料集
    ''' </summary>
    ''' <param name="Ctrl">DropDownList</param>
    ''' <param name="DT">datatable</param>
    ''' <param name="EmpText">空白文字,null無空白項</param>
    ''' <param name="EmpValue">空白值("")</param>
    ''' <param name="AddOldFlag">加入原項目</param>
    ''' <param name="FindPrvFlag">清單比對由長往下比對,否則由陣列後面往前比對</param>
    ''' <returns>資料回傳序號</returns>
    ''' <remarks></remarks>
    Public Shared Function SetItems(ByRef Ctrl As WebControls.DropDownList, ByRef DT As DataTable, _
                                    Optional ByVal EmpText As String = Nothing, Optional ByVal EmpValue As String = Nothing, _
                                    Optional ByVal AddOldFlag As Boolean = False, Optional ByVal FindPrvFlag As Boolean = False) As Integer
        ' The selected item is captured before DataBind replaces the items, and only when
        ' something is selected.
        Dim oldItem As WebControls.ListItem
        If Ctrl.SelectedIndex >= 0 Then
            oldItem = Ctrl.SelectedItem
        End If
        If DT IsNot Nothing Then
            ' The selection is cleared before rebinding; the earlier choice is restored afterwards
            ' from oldItem.
            Ctrl.SelectedIndex = -1
            Ctrl.DataSource = DT
            ' The first column supplies the values and the second supplies the text. A one-column
            ' table uses the same column for both.
            Ctrl.DataValueField = DT.Columns(0).ColumnName
            If DT.Columns.Count > 1 Then
                Ctrl.DataTextField = DT.Columns(1).ColumnName
            Else
                Ctrl.DataTextField = DT.Columns(0).ColumnName
            End If
            Ctrl.DataBind()
        End If
        If EmpText IsNot Nothing Then
            ' The blank item goes to index 0 only if no item already has that value. A Nothing
            ' EmpValue becomes "" through the concatenation.
            AddItem(Ctrl.Items, EmpValue & "", EmpText, 0)
        End If
        ' With AddOldFlag, the old item is appended when it is missing and then selected.
        ' Otherwise only an existing match is selected, and a result of -1 leaves nothing
        ' selected.
        If oldItem IsNot Nothing Then
            If AddOldFlag Then
                Ctrl.SelectedIndex = SetItem(Ctrl.Items, oldItem.Value, oldItem.Text)
            Else
                Ctrl.SelectedIndex = FindIdx(Ctrl.Items, oldItem.Value, FindPrvFlag)
            End If
        End If
        ' Returns the final selected index, or -1 when nothing is selected.
        SetItems = Ctrl.SelectedIndex
    End Function

    ''' <summary>
    ''' [*未用*]字串轉成Items資料列, 計算資料序號
    ''' </summary>
    ''' <param name="Str">字串</param>
    ''' <param name="sRow">列間隔符號(;)</param>
    ''' <param name="sCol">欄間隔符號(: or :v)</param>
    ''' <returns>Items資料列</returns>
    ''' <remarks></remarks>
    Public Shared Function StrToItems(ByVal Str As String, Optional ByVal sRow As String = Nothing, Optional ByVal sCol As String = Nothing) As WebControls.ListItem()
        Dim sa(), sb() As String
        Dim sItem() As WebControls.ListItem
        Dim iRow As Integer
        If Str Is Nothing Then Return Nothing
        ' The string comparison with Nothing is also true for "", so an empty row separator also
        ' falls back to ";".
        If sRow = Nothing Then sRow = ";"
        sa = Str.Split(sRow)
        ReDim sItem(sa.Length - 1)
        For iRow = 0 To sa.Length - 1
            ' With no column separator, each row becomes the item's text, and ListItem also
            ' reports that text as its value.
            If sCol = Nothing Then
                sItem(iRow) = New WebControls.ListItem(sa(iRow))
            Else
                sb = sa(iRow).Split(sCol)
                ' With a multi-character separator, the whole row is the text. The value is the
                ' first split piece followed by the rest of sCol after its first character,
                ' right-trimmed.
                If sCol.Length > 1 Then
                    sItem(iRow) = New WebControls.ListItem(sa(iRow), sb(0) & RTrim(Mid(sCol, 2)))
                Else
                    ' With a one-character separator, the first piece is the value and the last
                    ' piece is the text. For example, "01:Apple" with ":" gives value "01" and
                    ' text "Apple".
                    sItem(iRow) = New WebControls.ListItem(sb(sb.Length - 1), sb(0))
                End If
            End If
        Next
        Return sItem
    End Function

    ''' <summary>
    ''' Items尋找資料項目序號
    ''' </summary>
    ''' <param name="Items">DropDownList Items資料集</param>
    ''' <param name="Value">值</param>
    ''' <param name="FindPrvFlag">清單比對由長往下比對,否則由陣列後面往前比對</param>
    ''' <returns>資料項目序號(-1 無資料)</returns>
    ''' <remarks></remarks>
    Public Shared Function FindIdx(ByRef Items As WebControls.ListItemCollection, ByVal Value As String, Optional ByVal FindPrvFlag As Boolean = False) As Integer
        Dim item As WebControls.ListItem
        Dim iLen As Integer
        item = Items.FindByValue(Value)
        ' The prefix fallback drops characters from the end and tries the longest prefix first.
        ' For example, "A123" tries "A12" and then "A1", and stops at the first hit. An empty
        ' Value skips the loop.
        If item Is Nothing AndAlso FindPrvFlag Then
            For iLen = Value.Length - 1 To 1 Step -1
                item = Items.FindByValue(Left(Value, iLen))
                If item IsNot Nothing Then Exit For
            Next
        End If
        If item Is Nothing Then
            Return -1
        Else
            Return Items.IndexOf(item)
        End If
    End Function

    ''' <summary>
    ''' Items新增資料項目
    ''' </summary>
    ''' <param name="Items">DropDownList Items資料集</param>
    ''' <param name="Value">值</param>
    ''' <param name="Text">文字(可NULL)</param>
    ''' <param name="AddIdx">資料序號(&lt;0:由後面算,=Count:後面,&gt;Count:後面)</param>
    ''' <returns>資料項目序號</returns>
    ''' <remarks></remarks>
    Public Shared Function AddItem(ByRef Items As WebControls.ListItemCollection, ByVal Value As String, Optional ByVal Text As String = Nothing, Optional ByVal AddIdx As Integer = -1) As Integer
        ' Never inserts a duplicate value. When the value already exists, that item's index is
        ' returned, and both Text and AddIdx are ignored.
        Dim item As WebControls.ListItem
        ' A Nothing value becomes "", so it can be searched for and inserted.
        If Value Is Nothing Then Value = ""
        item = Items.FindByValue(Value)
        If item Is Nothing Then
            ' Negative positions count from the end. With 3 items, -1 becomes 3 (append) and -2
            ' becomes 2 (before the last item).
            If AddIdx < 0 Then AddIdx = AddIdx + (Items.Count + 1)
            ' Positions past the end are clamped to Count, so the item is appended.
            If AddIdx > Items.Count Then AddIdx = Items.Count
            ' A position that is still negative, such as -5 with 3 items giving -1, falls through
            ' to a plain append.
            If AddIdx >= 0 Then
                ' The comparison is true for Nothing and for "", so the value is added as a string
                ' and also serves as the text.
                If Text = Nothing Then
                    Items.Insert(AddIdx, Value)
                Else
                    item = New WebControls.ListItem(Text, Value)
                    Items.Insert(AddIdx, item)
                End If
                Return AddIdx
            Else
                If Text = Nothing Then
                    Items.Add(Value)
                Else
                    item = New WebControls.ListItem(Text, Value)
                    Items.Add(item)
                End If
                Return Items.Count - 1
            End If
        Else
            Return Items.IndexOf(item)
        End If
    End Function

    ''' <summary>
    ''' Items設定資料項目
    ''' </summary>
    ''' <param name="Items">DropDownList Items資料集</param>
    ''' <param name="Value">值</param>
    ''' <param name="Text">文字(可NULL)</param>
    ''' <param name="AddIdx">資料序號(&lt;0:由後面算,=Count:後面,&gt;Count:後面)</param>
    ''' <returns>資料項目序號</returns>
    ''' <remarks></remarks>
    Public Shared Function SetItem(ByRef Items As WebControls.ListItemCollection, ByVal Value As String, Optional ByVal Text As String = Nothing, Optional ByVal AddIdx As Integer = -1) As Integer
        Dim Idx As Integer
        Idx = AddItem(Items, Value, Text, AddIdx)
        ' Only indexes above 0 are marked Selected, so an item at position 0 is returned but left
        ' unselected here.
        If Idx > 0 Then Items(Idx).Selected = True
        Return Idx
    End Function

    ''' <summary>
    ''' (Grid-DropDownList)資料行設定資料 project-datasetname[index]
    ''' </summary>
    ''' <param name="Grid">grid</param>
    ''' <param name="DS">資料行(null:Datasource)</param>
    ''' <param name="ClearFlag">清除原選項</param>
    ''' <returns>更新資料</returns>
    ''' <remarks></remarks>
    Public Shared Function SetGridDDListRow(ByRef Grid As WebControls.DataGrid, Optional ByRef DS As Object = Nothing, Optional ByVal ClearFlag As Boolean = True) As String
        Dim iRow As Integer
        Dim Row As Object
        Try
            ' DS is ByRef, so when it is omitted the caller's variable receives the grid's
            ' DataSource.
            If DS Is Nothing Then
                DS = Grid.DataSource
            End If
            For iRow = 0 To Grid.Items.Count - 1
                If TypeOf DS Is DataTable Then
                    ' DataSetIndex maps each grid item back to its row, so paging or sorting does
                    ' not misalign the rows.
                    Row = CType(DS, DataTable).Rows(Grid.Items(iRow).DataSetIndex)
                    SetAllDDListRow(Grid.Items(iRow).Controls, Row, ClearFlag)
                Else
                    With Grid.Items(iRow)
                        ' Any other source is indexed late-bound. After the controls are set, the
                        ' row is stored back at the same index.
                        Row = DS(.DataSetIndex)
                        SetAllDDListRow(Grid.Items(iRow).Controls, Row, ClearFlag)
                        DS(.DataSetIndex) = Row
                    End With
                End If
            Next
            ' Returns Nothing on success or the exception's message on failure. Rows handled
            ' before the failure keep their changes.
            SetGridDDListRow = Nothing
        Catch ex As Exception
            SetGridDDListRow = ex.Message
        End Try
        Return SetGridDDListRow
    End Function

    ''' <summary>
    ''' 設定控制項資料行內容
    ''' </summary>
    ''' <param name="Ctrls">控制項</param>
    ''' <param name="Row">資料行</param>
    ''' <param name="ClearFlag">清除原選項</param>
    ''' <remarks></remarks>
    Public Shared Function SetAllDDListRow(ByRef Ctrls As ControlCollection, ByRef Row As Object, Optional ByVal ClearFlag As Boolean = True) As Object
        Dim iRow As Integer
        For iRow = 0 To Ctrls.Count - 1
            ' A control that has children is only descended into. Only childless DropDownLists are
            ' passed on to SetDDListRow.
            If Ctrls(iRow).HasControls Then
                SetAllDDListRow(Ctrls(iRow).Controls, Row, ClearFlag)
            ElseIf TypeOf Ctrls(iRow) Is WebControls.DropDownList Then
                ' No field names are passed, so each list keeps its own DataValueField and
                ' DataTextField.
                SetDDListRow(Ctrls(iRow), Row, , , ClearFlag)
            End If
        Next
    End Function

    ''' <summary>
    ''' DropDownList設定資料行
    ''' </summary>
    ''' <param name="DDL">DropDownList</param>
    ''' <param name="Row">資料行(null:ValueField,TextField)</param>
    ''' <param name="ValueField">找值欄位(Nothing:不修改原DataTable,"":預設)</param>
    ''' <param name="TextField">找文字欄位(Nothing:不修改原DataTable,其餘:找資料文字欄位)</param>
    ''' <param name="ClearFlag">清除原選項</param>
    ''' <remarks></remarks>
    Public Shared Function SetDDListRow(ByRef DDL As WebControls.DropDownList, ByRef Row As Object, _
                              Optional ByVal ValueField As String = Nothing, Optional ByVal TextField As String = Nothing, _
                              Optional ByVal ClearFlag As Boolean = True) As WebControls.ListItem
        Dim item As WebControls.ListItem
        Try
            ' With no row, ValueField itself becomes the item's value. If ValueField is also
            ' Nothing, nothing changes and Nothing is returned.
            If Row Is Nothing Then
                If ValueField IsNot Nothing Then
                    If ClearFlag Then
                        DDL.Items.Clear()
                    End If
                    item = New WebControls.ListItem
                    item.Value = ValueField
                    ' The check with "<> Nothing" is false for both Nothing and "", so an empty
                    ' TextField leaves the text unset.
                    If TextField <> Nothing Then
                        item.Text = TextField
                    End If
                    item.Selected = True
                    DDL.Items.Add(item)
                    SetDDListRow = item
                End If
            Else
                ' Non-empty field names overwrite the list's own field settings, and those
                ' settings stay in place for later calls.
                If TextField <> Nothing Then
                    DDL.DataTextField = TextField
                End If
                If ValueField <> Nothing Then
                    DDL.DataValueField = ValueField
                End If
                ' A list without a DataValueField is left as it is.
                If DDL.DataValueField <> Nothing Then
                    ' A data-bound list called without field names, as SetAllDDListRow does, is
                    ' left untouched.
                    If DDL.DataSource Is Nothing Or TextField <> Nothing Or ValueField <> Nothing Then
                        item = New WebControls.ListItem
                        With item
                            ' Row(...) is late-bound, so any row indexed by column name works. A
                            ' DBNull or missing column raises an error that the Catch swallows,
                            ' returning Nothing before the items are cleared.
                            .Value = Row(DDL.DataValueField)
                            If DDL.DataTextField <> Nothing Then
                                item.Text = Row(DDL.DataTextField)
                            End If
                            item.Selected = True
                        End With
                        If ClearFlag Then
                            DDL.Items.Clear()
                        End If
                        ' With ClearFlag the list ends up holding only this item. Otherwise the
                        ' item is appended and also marked Selected.
                        DDL.Items.Add(item)
                        SetDDListRow = item
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' (Grid-DropDownList)資料行分析設定資料列
    ''' </summary>
    ''' <param name="Grid">grid</param>
    ''' <remarks></remarks>
    Public Shared Function BindGridDDList(ByRef Grid As WebControls.DataGrid)
        Dim iRow As Integer
        For iRow = 0 To Grid.Items.Count - 1
            ' Each grid row's controls are searched recursively for DropDownLists.
            BindAllDDList(Grid.Items(iRow).Controls)
        Next
    End Function

    ''' <summary>
    ''' 取得控制項下所有DropDownList資料
    ''' </summary>
    ''' <param name="Ctrls">控制項</param>
    ''' <remarks></remarks>
    Public Shared Function BindAllDDList(ByRef Ctrls As ControlCollection)
        Dim iRow As Integer
        For iRow = 0 To Ctrls.Count - 1
            ' Uses the same descent rule as SetAllDDListRow: parents are walked, and only
            ' childless DropDownLists are rebound.
            If Ctrls(iRow).HasControls Then
                BindAllDDList(Ctrls(iRow).Controls)
            ElseIf TypeOf Ctrls(iRow) Is WebControls.DropDownList Then
                BindDDList(Ctrls(iRow))
            End If
        Next
    End Function

    ''' <summary>
    ''' 設定DropDownList資料列,值有變動才設定會改選項
    ''' </summary>
    ''' <param name="DDL">控制項</param>
    ''' <param name="NameFlag">有文字才更新</param>
    ''' <remarks></remarks>
    Public Shared Function BindDDList(ByRef DDL As WebControls.DropDownList, Optional ByVal NameFlag As Boolean = True) As WebControls.ListItem
        ' Request(...) searches the query string, form, cookies and server variables. Later reads
        ' use Form only.
        If HttpContext.Current.Request(DDL.UniqueID) IsNot Nothing Then
            Dim Value As String = DDL.SelectedValue
            ' The list is rebuilt only when the posted value differs from the current one. When
            ' NameFlag is set, posted text must also exist.
            If Value <> GetCtrlRequest(DDL) AndAlso (Not NameFlag Or GetDDListTextRequest(DDL) IsNot Nothing) Then  '有值變動且有文字更新
                Dim item As WebControls.ListItem
                DDL.Items.Clear()   '選項清除重設
                item = New WebControls.ListItem
                item.Value = GetCtrlRequest(DDL)
                item.Text = GetDDListTextRequest(DDL)
                ' With no posted text, the value is shown as the text.
                If item.Text = Nothing Then item.Text = item.Value
                item.Selected = True    '(注意Value無值會設最上層項目)
                DDL.Items.Add(item)
                Return item
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' 取DropDownList值
    ''' </summary>
    ''' <param name="DDL">DropDownList控制項</param>
    ''' <returns>新值或舊值</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDDListValue(ByRef DDL As WebControls.DropDownList) As String
        ' The posted form value is preferred. SelectedValue is used only when the form did not
        ' carry this control.
        Dim Val As String = GetCtrlRequest(DDL)
        If Val IsNot Nothing Then Return Val
        Return DDL.SelectedValue
    End Function

    ''' <summary>
    ''' 取控制項新資料
    ''' </summary>
    ''' <param name="DDL">控制項</param>
    ''' <returns>新資料</returns>
    ''' <remarks></remarks>
    Public Shared Function GetCtrlRequest(ByRef DDL As Control) As String
        ' Returns Nothing when the form holds no field under the control's UniqueID.
        Return HttpContext.Current.Request.Form(DDL.UniqueID)
    End Function

    ''' <summary>
    ''' 取DropDownList文字
    ''' </summary>
    ''' <param name="DDL">DropDownList控制項</param>
    ''' <returns>新文字或舊值選項</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDDListText(ByRef DDL As WebControls.DropDownList) As String
        Dim Val As String = GetDDListTextRequest(DDL)
        If Val IsNot Nothing Then Return Val
        ' The fallback requires the list to have a selected item.
        Return DDL.SelectedItem.Text
    End Function

    ''' <summary>
    ''' 取DropDownList文字新值
    ''' </summary>
    ''' <param name="DDL">DropDownList控制項</param>
    ''' <returns>更新資料</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDDListTextRequest(ByRef DDL As WebControls.DropDownList) As String
        Dim Val As String
        ' The SLKeep attribute names a companion field. Its key is the list's UniqueID with the
        ' last segment replaced, so "Grid1:_ctl2:ddlA" with "txtA" reads "Grid1:_ctl2:txtA".
        If DDL.Attributes("SLKeep") IsNot Nothing Then
            Val = HttpContext.Current.Request.Form(GetGridName(DDL.Attributes("SLKeep"), DDL.UniqueID))
        End If
        ' The "_KN_" key is tried when no SLKeep field exists or when that field was not posted.
        If Val Is Nothing Then Return HttpContext.Current.Request.Form(DDL.UniqueID & "_KN_")
        Return Val
    End Function

    ''' <summary>
    ''' 取DataGrid名子
    ''' </summary>
    ''' <param name="Name">Name</param>
    ''' <param name="refName">refName</param>
    ''' <param name="sp">GridName,SubName分隔符,':'</param>
    ''' <returns>名子</returns>
    ''' <remarks></remarks>
    Public Shared Function GetGridName(ByVal Name As String, ByVal refName As String, Optional ByVal sp As String = ":") As String
        ' A Nothing refName returns Name unchanged, and a Nothing sp falls back to ":".
        If refName Is Nothing Then Return Name
        If sp Is Nothing Then sp = ":"
        Dim Node() As String = refName.Split(sp)
        ' Only the last segment is replaced, so "a:b:c" with "x" gives "a:b:x". A refName without
        ' separators yields just Name.
        Node(Node.Length - 1) = Name
        Return String.Join(sp, Node)
    End Function

#End Region

End Class

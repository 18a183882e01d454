' Stores values in the ViewState of an invisible StateCtrl control placed on the page, so they
' travel with the page across postbacks. GetStateCtrl finds the control by ID under the page's
' control at index 1, creating and adding it when it is missing. GetState and the StateKeep
' property then read and write its StateBag. Several independent stores can exist on one page
' under different IDs.
Imports System
Imports System.Web
Imports System.Web.UI

''' <summary>
''' 控制項:State資料值 State["Key","ID"], StateCtrl[ID="_State_"]
''' </summary>
''' <remarks></remarks>
Public Class WebStateFun

#Region "<<傳出 變數屬性Property>>"

    ''' <summary>
    ''' 取資料
    ''' </summary>
    ''' <param name="key">key</param>
    ''' <param name="ID">id</param>
    ''' <returns>資料</returns>
    ''' <remarks></remarks>
    Public Default Property StateKeep(ByVal key As String, Optional ByVal ID As String = "_State_") As Object
        Get
            Dim ctrl As StateCtrl = GetStateCtrl(ID)
            If ctrl IsNot Nothing Then
                ' A Nothing key returns the whole StateBag instead of a single entry.
                If key Is Nothing Then Return ctrl.List
                Return ctrl.List(key)
            End If
            Return Nothing
        End Get
        Set(ByVal value As Object)
            Dim ctrl As StateCtrl = GetStateCtrl(ID)
            ' Assignments with a Nothing key are ignored.
            If ctrl IsNot Nothing AndAlso key IsNot Nothing Then
                ctrl.List(key) = value
            End If
        End Set
    End Property

#End Region

#Region "<<傳出 方法function>>"

    ''' <summary>
    ''' 取StateCtrl資料
    ''' </summary>
    ''' <returns>資料</returns>
    ''' <remarks></remarks>
    Public Shared Function GetState(Optional ByVal ID As String = "_State_") As StateBag
        Dim ctrl As StateCtrl = WebStateFun.GetStateCtrl(ID)
        If ctrl Is Nothing Then Return Nothing
        Return ctrl.List
    End Function

    ''' <summary>
    ''' 取StateCtrl控制項
    ''' </summary>
    ''' <returns>資料</returns>
    ''' <remarks></remarks>
    Public Shared Function GetStateCtrl(Optional ByVal ID As String = "_State_") As StateCtrl
        ' Requires the page to have a control at index 1, and searches within that control for the
        ' ID.
        Dim Ctrl As StateCtrl = CType(CType(HttpContext.Current.Handler, Page).Controls(1).FindControl(ID), StateCtrl)
        If Ctrl Is Nothing Then
            Ctrl = New StateCtrl(ID)
            CType(HttpContext.Current.Handler, Page).Controls(1).Controls.Add(Ctrl)
            ' The control is looked up again after it is added, so the returned instance is the
            ' one FindControl resolves.
            Ctrl = CType(CType(HttpContext.Current.Handler, Page).Controls(1).FindControl(ID), StateCtrl)
        End If
        Return Ctrl
    End Function

#End Region

#Region "<<類別 Class>>"

    ''' <summary>
    ''' 重設State控制項:無顯示資訊-可保有客戶端的資訊-可多類需求資料,判斷資料正確-可換頁不受影響
    ''' </summary>
    ''' <remarks></remarks>
    Public Class StateCtrl
        Inherits System.Web.UI.Control

        Public Sub New(Optional ByVal myID As String = Nothing)
            Me.ID = myID
        End Sub

        ''' <summary>
        ''' This constructor leaves ID unset, so GetStateCtrl cannot find such a control by ID.
        ''' </summary>
        Public Sub New(ByRef key As String, ByRef value As Object)
            Me.ViewState.Add(key, value)
        End Sub

        ''' <summary>
        ''' Exposes the protected ViewState so the shared helpers can read and write it.
        ''' </summary>
        Public ReadOnly Property List() As StateBag
            Get
                Return Me.ViewState
            End Get
        End Property

    End Class

#End Region

End Class

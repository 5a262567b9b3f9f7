' Shows the current user's work items fetched with the wiState_close state as a grid with manual
' paging, sorting and per-row open, redo and undo actions. setDbGrid is the single rebuild path:
' it loads every item, computes the page count, copies only the current page into a DataTable,
' sorts it and binds it, then calls ShowButton. ViewState keeps "CurrentPageIndex" (zero-based)
' and "PageCount" across postbacks, and the hidden txtSortField keeps the sort expression. The
' paging, sort and row handlers only adjust that state and call setDbGrid again.
Imports System
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data
Imports System.Drawing

Namespace Appfunc
Public Class haveDone
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Absolute address of this page, rebuilt on every Load because it is not persisted; it is
    ''' passed to main.aspx so the target page gets this page's address.
    ''' </summary>
    Dim aepUrl As String
    ''' <summary>
    ''' Taken from the application-wide "RM" item in Page_Init; setDbGrid reads column captions from
    ''' it.
    ''' </summary>
    Public mRm As Resources.ResourceManager 'RM reference

    Protected WithEvents dbGrid As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblRecordNum As System.Web.UI.WebControls.Label
    Protected WithEvents btnFirst As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblFirst As System.Web.UI.WebControls.Label
    Protected WithEvents btnPre As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblPre As System.Web.UI.WebControls.Label
    Protected WithEvents btnNext As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblNext As System.Web.UI.WebControls.Label
    Protected WithEvents btnLast As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblLast As System.Web.UI.WebControls.Label
    Protected WithEvents lblCurPage As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNum As System.Web.UI.WebControls.Label
    Protected WithEvents txtCurPage As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnGo As System.Web.UI.WebControls.Button
    ''' <summary>
    ''' Holds the active sort as "field asc" or "field desc"; it is used directly as DataView.Sort
    ''' and survives postbacks as a form value.
    ''' </summary>
    Protected WithEvents txtSortField As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblTitle As System.Web.UI.WebControls.Label

    '注意: 在所提示的位置放置创建窗体控件所需的代码
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: 该方法调用是 ASP.NET Web 窗体设计器所必需的。
        '不要使用代码编辑器修改它。
        InitializeComponent()

        'Localization
        mRm = Application.Item("RM")    'Instantiate RM
        ' Without resources every caption lookup in setDbGrid would fail, so an error is reported
        ' as early as Init.
        If mRm Is Nothing Then errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
    End Sub

    ' 显示分页按钮
    Public Sub ShowButton()
        btnGo.Visible = True
        ' The label shows a one-based page, so index 0 is displayed as 1; PageChange later reads
        ' this label back as the current page.
        lblCurPage.Text = ViewState("CurrentPageIndex") + 1
        lblPageNum.Text = ViewState("PageCount")

        ' On the first page the plain labels replace the First and Previous links; with a single
        ' page both this and the next block show labels only.
        If lblCurPage.Text = 1 Then
            lblFirst.Visible = True
            lblPre.Visible = True
            btnFirst.Visible = False
            btnPre.Visible = False
        Else
            lblFirst.Visible = False
            lblPre.Visible = False
            btnFirst.Visible = True
            btnPre.Visible = True
        End If

        If lblCurPage.Text = lblPageNum.Text Then
            btnNext.Visible = False
            btnLast.Visible = False
            lblNext.Visible = True
            lblLast.Visible = True
        Else
            btnNext.Visible = True
            btnLast.Visible = True
            lblNext.Visible = False
            lblLast.Visible = False
        End If
    End Sub

    '排序
    Public Sub dataGridSort(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dbGrid.SortCommand
        Dim nameStr As String
        Dim sortOrder As String

        ' A previous sort is recognised only when the stored value contains " desc" or " asc"; the
        ' field name is then the text before the first space.
        If Not (txtSortField.Value.ToLower.IndexOf(" desc") = -1 And txtSortField.Value.ToLower.IndexOf(" asc") = -1) Then
            nameStr = txtSortField.Value.Substring(0, txtSortField.Value.IndexOf(" "))
            If nameStr = e.SortExpression Then   '前一排序字段与当前排序字段相同
                ' Clicking the same column again toggles the direction, e.g. "sendTime asc"
                ' becomes "sendTime desc" and back; a different column or no previous sort starts
                ' at " asc".
                If txtSortField.Value.ToLower.IndexOf(" asc") = -1 Then   '已排序则改为asc
                    sortOrder = " asc"
                Else
                    sortOrder = " desc"
                End If
            Else
                sortOrder = " asc"
            End If
        Else
            sortOrder = " asc"
        End If

        txtSortField.Value = e.SortExpression + sortOrder
        ' The sort is applied through a DataView over the rows of the current page, so it orders
        ' rows within that page.
        Call setDbGrid()
    End Sub

    ' 确定跳转到某一页对应的事件
    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click
        ' Non-numeric input falls back to page 1 before the range check.
        If Not IsNumeric(txtCurPage.Text) Then
            txtCurPage.Text = 1
        End If

        ' Clamps the requested page to 1..PageCount, e.g. with 3 pages an entry of 7 becomes 3 and
        ' index 2 is stored.
        If txtCurPage.Text > ViewState("PageCount") Then
            txtCurPage.Text = ViewState("PageCount")
        ElseIf txtCurPage.Text < 1 Then
            txtCurPage.Text = 1
        End If

        ViewState("CurrentPageIndex") = txtCurPage.Text - 1
        Call setDbGrid()
    End Sub

    '及时改变当前页码
    Public Sub PageChange(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        Dim cmd As Object
        cmd = e.CommandArgument
        ' Any other argument leaves the label unchanged, so the same page is rebuilt; "pre" and
        ' "next" rely on ShowButton hiding those links at the boundaries.
        Select Case cmd
            Case "first"
                lblCurPage.Text = 1
            Case "pre"
                lblCurPage.Text = lblCurPage.Text - 1
            Case "next"
                lblCurPage.Text = lblCurPage.Text + 1
            Case "last"
                lblCurPage.Text = ViewState("PageCount")
        End Select

        ViewState("CurrentPageIndex") = lblCurPage.Text - 1
        Call setDbGrid()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        aepUrl = "HTTP://" & Request.ServerVariables("SERVER_NAME") & Request.ServerVariables("URL")
        ' Paging state starts at the first page only on the first request; postbacks keep the
        ' index held in ViewState.
        If Not IsPostBack Then
            If Not mRm Is Nothing Then
                Me.Page.DataBind()
            End If

            ViewState("CurrentPageIndex") = 0
            Call setDbGrid()
        End If
    End Sub
    ' 显示工作项信息
    Public Sub setDbGrid()
        Dim wItems As ESWorkFlow.workItems
        Dim wItem As ESWorkFlow.workItem
        Dim dt As DataTable
        Dim dr As DataRow
        Dim dv As DataView
        Dim iItem As Integer
        Dim pageSize As Integer

        wItems = New ESWorkFlow.workItems
        ' Connection details come from the session, so the user must already be logged in with
        ' these session items set.
        Call wItems.Connect(Session.Item("ServerName"), Session.Item("DBName"))

        If Not wItems.GetAll(Session.Item("UserId"), wiState_close) Then
            ' Subtracting vbObjectError turns the component's error code back into its own number
            ' before reporting.
            errWindow.errDebug(Me, wItems.ErrNumber - vbObjectError, wItems.ErrDescription, True)
            Exit Sub
        End If

        dt = New DataTable
        With dt.Columns
            .Add("taskName", Type.GetType("System.String"))
            .Add("sendBy", Type.GetType("System.String"))
            .Add("sendTime", Type.GetType("System.DateTime"))
            .Add("completeTime", Type.GetType("System.DateTime"))
            .Add("description", Type.GetType("System.String"))
            .Add("id", Type.GetType("System.String"))
            .Add("no", Type.GetType("System.String"))
            .Add("rcId", Type.GetType("System.String"))
            .Add("repref", Type.GetType("System.String"))
        End With

        iItem = 0

        pageSize = Application.Item("pageSize")
        lblRecordNum.Text = wItems.Count
        ' Example: 23 items with pageSize 10 gives Ceiling(2.3) = 3 pages; zero items still gives
        ' one page so the index stays valid.
        ViewState("PageCount") = Math.Max(1, Math.Ceiling(lblRecordNum.Text / pageSize))
        ' If the item count has shrunk, for instance after an undo, the stored index is pulled
        ' back to the last existing page.
        If ViewState("CurrentPageIndex") + 1 > ViewState("PageCount") Then
            ViewState("CurrentPageIndex") = ViewState("PageCount") - 1
        End If

        For iItem = 1 To pageSize
            ' Items are one-based; page index 2 with pageSize 10 reads items 21 to 30 and stops
            ' after 23.
            If iItem + ViewState("CurrentPageIndex") * pageSize > wItems.Count Then Exit For
            dr = dt.NewRow
            wItem = wItems.Item(iItem + ViewState("CurrentPageIndex") * pageSize)
            dr.Item("taskName") = wItem.taskName
            dr.Item("sendBy") = wItem.sendBy
            dr.Item("sendTime") = wItem.sendTime
            dr.Item("completeTime") = wItem.completeTime
            dr.Item("description") = wItem.description
            dr.Item("id") = wItem.Id
            dr.Item("no") = wItem.no
            dr.Item("rcId") = wItem.rcId
            ' The "repref" column is filled from rtId, and the row's hidden label under that name
            ' is what the open and redo links send.
            dr.Item("repref") = wItem.rtId
            wItem = Nothing
            dt.Rows.Add(dr)
        Next

        dv = New DataView(dt)
        dv.Sort = txtSortField.Value
        ' Set the values for the Data Grid and bind it
        Try
            With dbGrid
                ' Column indexes must match the grid's markup: 3 to 5 are the action buttons and 6
                ' to 10 the data columns.
                CType(.Columns.Item(3), ButtonColumn).Text = mRm.GetString("00047") '打开
                CType(.Columns.Item(4), ButtonColumn).Text = mRm.GetString("00089") '撤消
                CType(.Columns.Item(5), ButtonColumn).Text = mRm.GetString("00090") '重做

                .Columns(6).HeaderText = mRm.GetString("00048") '工作项名称
                .Columns(7).HeaderText = mRm.GetString("00050") '发起人
                .Columns(8).HeaderText = mRm.GetString("00051") '发起时间
                .Columns(9).HeaderText = mRm.GetString("00091") '处理时间
                .Columns(10).HeaderText = mRm.GetString("00092") '工作任务

                'datagrid header color
                .HeaderStyle.BackColor = System.Drawing.Color.FromName(Application.Item("thBgColor"))

                .DataSource = dv
                ' PageSize is set on the grid, but the paging itself is done by the loop above,
                ' which copies one page into the table.
                .PageSize = pageSize
                .DataBind()

                If .AllowSorting Then
                    ' When sorting is enabled, the shared helper marks the headers according to
                    ' the active sort expression.
                    ESweb.publicCls.setGridHeaderText(dbGrid, txtSortField.Value)
                End If
            End With

        Catch ex As Exception
            errWindow.errDebug(Me, -3001, ex.Message, True)
            ' After a bind failure the counters are reset to one empty page so ShowButton still
            ' renders consistent controls.
            lblRecordNum.Text = 0
            ViewState("PageCount") = 1
            ViewState("CurrentPageIndex") = 0
        End Try

        Call ShowButton()
    End Sub
    Private Sub dbGrid_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dbGrid.ItemCommand
        Dim dgItem As DataGridItem
        dgItem = e.Item
        Select Case e.CommandName
            Case "open"
                '操作超链
                Dim strHref As String
                ' The row's ids are read from hidden labels in the item template rather than from
                ' the data source, which is not kept across postbacks.
                strHref = "main.aspx?repref=" & CType(dgItem.FindControl("lblRepref"), Label).Text & "&rcId=" & CType(dgItem.FindControl("lblRcId"), Label).Text & "&aepUrl=" & aepUrl
                Response.Redirect(strHref)

            Case "redo"
                Dim strHref As String
                Dim wiId As String

                wiId = CType(dgItem.FindControl("lblWiId"), Label).Text
                ' A row without a work item id is ignored silently.
                If wiId = "" Then Exit Sub

                Dim repMgr As ESAgent.repMgr
                repMgr = New ESAgent.repMgr
                repMgr.Connect(Session("ServerName"), Session("DBName"))
                ' Redo passes False to reDoWorkItem and, on success, opens the item in main.aspx
                ' with its wiId added.
                If repMgr.reDoWorkItem(wiId, False) <> True Then
                    errWindow.errDebug(Me, repMgr.errNumber - vbObjectError, repMgr.ErrDescription, True)
                    Exit Sub
                Else
                    '操作超链
                    strHref = "main.aspx?repref=" & CType(dgItem.FindControl("lblRepref"), Label).Text & "&rcId=" & CType(dgItem.FindControl("lblRcId"), Label).Text & "&wiId=" & CType(dgItem.FindControl("lblWiId"), Label).Text & "&aepUrl=" & aepUrl
                    Response.Redirect(strHref)
                End If

            Case "undo"
                Dim strHref As String
                Dim wiId As String

                wiId = CType(dgItem.FindControl("lblWiId"), Label).Text
                If wiId = "" Then Exit Sub

                Dim repMgr As ESAgent.repMgr
                repMgr = New ESAgent.repMgr
                repMgr.Connect(Session("ServerName"), Session("DBName"))
                ' Undo passes True to the same call; on success it stays on this page, rebuilds
                ' the grid and queues a client VBScript message box instead of redirecting.
                If repMgr.reDoWorkItem(wiId, True) <> True Then
                    errWindow.errDebug(Me, repMgr.errNumber - vbObjectError, repMgr.ErrDescription, True)
                    Exit Sub
                Else
                    Call setDbGrid()
                    strHref = "MsgBox space(5) & ""本步工作已经撤消。"" & space(15), vbInformation+vbOKOnly,""勤哲软件-我的工作台""" & vbCr
                    errWindow.innerScript(Me, strHref, "vbscript", "showMsgClientScript", True, 0)
                End If
        End Select
    End Sub
End Class
End Namespace

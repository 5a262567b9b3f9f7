Imports ESSvr
Imports ESAgent
Imports ESData
Imports System.Data.SqlClient
Imports ADODB
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Drawing
Imports System.Resources

Namespace Appfunc

''' <summary>
''' Query page: shows the rows of one report's main table in a paged, sortable grid, and below it
''' one grid for each other table, holding the rows of the selected record. Page_Load calls
''' setDbGrid1 on every request. Each postback handler first changes view state, then calls
''' setDbGrid1 again to rebuild the whole view from that state and the session.
''' </summary>
Public Class dataQuery
    Inherits System.Web.UI.Page

    Protected WithEvents btnGotoCond As System.Web.UI.WebControls.LinkButton
    Protected WithEvents dbGrid1 As System.Web.UI.WebControls.DataGrid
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
    Protected WithEvents panelMain As System.Web.UI.WebControls.Panel
    Protected WithEvents lbl1 As System.Web.UI.WebControls.Label

    '只用于本地化您的网页。您不可修改它。
    Public mRm As System.Resources.ResourceManager

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'CODEGEN: 此方法调用是 Web 窗体设计器所必需的
    '不要使用代码编辑器修改它。
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求使用该调用。
        InitializeComponent()

        '只用于本地化您的网页。您不可修改它。
        mRm = CType(Application("RM"), System.Resources.ResourceManager)

        '检查您的资源是否有效
        If mRm Is Nothing Then
            ' When the resource manager is missing, mRm stays Nothing. Page_Load then skips
            ' Page.DataBind. Later reads of mRm in setDbGrid1 throw, and its catch block handles
            ' that.
            errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' 按钮的控制
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ShowButton()
        ' ViewState holds a 0-based page index, and the label shows it 1-based. For example,
        ' CurrentPageIndex 0 with PageCount 1 shows "1" of "1". Both checks below then pass, so
        ' all four links turn into plain labels.
        btnGo.Visible = True
        lblCurPage.Text = ViewState("CurrentPageIndex") + 1
        lblPageNum.Text = ViewState("PageCount")
        ' On page 1, First and Previous become disabled labels instead of links.
        If CType(lblCurPage.Text, Double) = 1 Then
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
        ' The two label texts are compared as strings. Both come from the same view state values,
        ' so equal texts mean the current page is the last page.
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

    ''' <summary>
    ''' 数据网格排序查询
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub dataGridSort(ByVal sender As Object, ByVal e As DataGridSortCommandEventArgs)

        Dim SortArray As String
        Dim SortStr As String
        Dim UserSort As String
        ' Each grid keeps its sort string in view state under "sort" plus its control ID. For
        ' example, detail grid "dbGrid7" uses "sortdbGrid7", which newDetailTable sets to ""
        ' before any sort happens.
        SortArray = ViewState("sort" & sender.id)
        ' An empty or direction-less string starts a new ascending sort.
        If SortArray.ToLower.IndexOf(" desc") = -1 And SortArray.ToLower.IndexOf(" asc") = -1 Then
            UserSort = " asc"
        Else
            ' The stored column name is the text before the first space. For example, "Name asc"
            ' gives "Name".
            SortStr = SortArray.Substring(0, SortArray.IndexOf(" "))
            ' Clicking the same column again toggles the direction: "Name asc" becomes "Name
            ' desc", and "Name desc" becomes "Name asc". Clicking a different column always
            ' restarts at ascending.
            If SortStr = e.SortExpression Then
                If SortArray.ToLower.IndexOf(" asc") = -1 Then
                    UserSort = " asc"
                Else
                    UserSort = " desc"
                End If
            Else
                UserSort = " asc"
            End If
        End If
        ViewState("sort" & sender.id) = e.SortExpression & UserSort

        ' Page_Load has already rebuilt the grids on this postback. This second call applies the
        ' new sort string. It also recreates the detail grids with their sort handler attached.
        setDbGrid1(Session("repref"))

    End Sub

    '''<summary>
    ''' 跳转区 按钮gopage的事件源
    '''</summary>
    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click

        ' Input that is not numeric falls back to page 1.
        If IsNumeric(txtCurPage.Text) = False Then
            txtCurPage.Text = 1
        End If

        ' The typed page is clamped to the range 1 to PageCount. For example, with 5 pages, typing
        ' 9 gives 5, which is stored as index 4.
        If txtCurPage.Text > ViewState("PageCount") Then
            txtCurPage.Text = ViewState("PageCount")
        ElseIf CType(txtCurPage.Text, Double) < 1 Then
            txtCurPage.Text = 1
        End If
        ViewState("CurrentPageIndex") = CType(txtCurPage.Text, Double) - 1
        setDbGrid1(Session("repref"))
    End Sub

    ''' <summary>
    ''' 翻页事件源
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Sub PageChange(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        ' CommandArgument comes from the four paging links. The label text is converted implicitly
        ' for -= and +=. For example, "pre" on page 3 gives 2, which is stored as index 1.
        Select Case e.CommandArgument
            Case "first"
                lblCurPage.Text = 1
            Case "pre"
                lblCurPage.Text -= 1
            Case "next"
                lblCurPage.Text += 1
            Case "last"
                lblCurPage.Text = ViewState("PageCount")
        End Select
        ' setDbGrid1 clamps this index again if the page count has since shrunk.
        ViewState("CurrentPageIndex") = CType(lblCurPage.Text, Double) - 1
        setDbGrid1(Session("repref"))

    End Sub

    ''' <summary>
    ''' 程序开始
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' This first-request setup runs once. Later postbacks rely on the view state and session
        ' values it leaves behind.
        If Not IsPostBack Then
            If Not (mRm Is Nothing) Then
                Page.DataBind()
            End If
            ' Every fresh visit starts at the first page.
            ViewState("CurrentPageIndex") = 0
            Dim oRepAgent As New repAgent
            ' If the connection fails, the method exits before the first grid build, so a failed
            ' first load shows no data.
            If Not oRepAgent.Connect(Session("ServerName"), Session("DBName")) Then
                errDebug(Me, oRepAgent.errNumber - vbObjectError, oRepAgent.ErrDescription, True)
                Exit Sub
            End If

            ' Keeping the query-string flag in view state keeps the same filter mode across
            ' postbacks, even though postbacks carry no query string.
            ViewState("ifHasCond") = Request.QueryString("ifHasCond")

            ' The main grid starts unsorted. An empty sort string leaves the DataView in table
            ' order.
            ViewState("sortdbGrid1") = ""

            ' Only a "1" flag keeps the filter left in Session("DataCond"). Any other value clears
            ' it for this report view.
            If ViewState("ifHasCond") <> "1" Then
                Session("DataCond") = ""
            End If
        End If

        '起始信息
        setDbGrid1(Session("repref"))

    End Sub

    ''' <summary>
    ''' 绑定查询区的数据
    ''' </summary>
    ''' <param name="repref"></param>
    ''' <remarks></remarks>
    Public Sub setDbGrid1(ByVal repref As String)
        ' The grid is rebuilt from scratch on each call. The steps are: find the tables, pick the
        ' main one, fetch the rows the user may see, page them, mark which rows may be edited,
        ' merge rows of the same case, and finally build the detail grids for the selected row.
        Dim oTemplate As New Template
        If Not oTemplate.Connect(Session("ServerName"), Session("DBName")) Then
            errDebug(Me, oTemplate.ErrNumber - vbObjectError, oTemplate.ErrDescription, True)
            dbGrid1.Visible = False

        Else
            Dim oTables As ESTables
            ' A Nothing result is an error and hides the grid. An empty collection returns without
            ' changing the page.
            oTables = oTemplate.GetTables(repref, 1, -1)

            '若无数据则退出
            If oTables Is Nothing Then
                errDebug(Me, oTemplate.ErrNumber - vbObjectError, oTemplate.ErrDescription, True)
                dbGrid1.Visible = False

                Exit Sub
            ElseIf oTables.Count = 0 Then
                Exit Sub
            End If

            ' A report with a single table hides column 1 of the main grid.
            If oTables.Count = 1 Then
                dbGrid1.Columns(1).Visible = False
            End If


            Dim oTable As ESTable
            Dim otbl As ESTable
            Dim iSN As Integer = 0 '主表的序号，找到主表时退出For 循环
            Dim iTab As Integer

            ' The main table is the first one with Style 0. If none has it, the first table is
            ' used. iSN records its position so the detail loop at the end skips it.
            For iTab = 1 To oTables.Count
                otbl = oTables.Item(iTab)

                If otbl.Style = 0 Then
                    oTable = otbl
                    iSN = iTab
                    Exit For
                End If
            Next

            If iSN = 0 Then
                oTable = oTables.Item(1)
                iSN = 1
            End If

            lbl1.Text = "[ " & oTable.Name & " ]"

            Dim oRecordset As Recordset
            Dim oACMgr As New ACMgr

            oACMgr.Connect(Session("serverName"), Session("dbName"))

            '获取用户权限内的案例id
            Dim sCaseId As String, sCaseIds As String
            ' sCaseId comes back through the call. "*" becomes an empty case list, no cases
            ' becomes the quoted empty literal '', and any other value is passed as returned.
            oACMgr.GetUserCases(repref, Session("userId"), sCaseId, "", -1, #1/1/1900#, #1/1/1900#)

            '构造权限内的案例
            If sCaseId = "*" Then
                sCaseIds = ""
            ElseIf sCaseId = "" Then
                sCaseIds = "''"
            Else
                sCaseIds = sCaseId
            End If

            '读出该表的所有数据
            If (ViewState("ifHasCond") = 1) Then
                oRecordset = oTable.GetData(-1, Session("DataCond"), sCaseIds, -1, 0, "", 0)
            Else
                oRecordset = oTable.GetData(-1, "", sCaseIds, -1, 0, "", 0)
            End If


            ' Every failure path below resets to "0 records, page 1 of 1" and refreshes the paging
            ' controls, so the pager stays consistent.
            If oTable.ErrNumber <> 0 Then
                errDebug(Me, oTable.ErrNumber - vbObjectError, oTable.errDescription, True)
                dbGrid1.Visible = False
                lblRecordNum.Text = 0
                ViewState("PageCount") = 1
                ViewState("CurrentPageIndex") = 0

                ShowButton()
                Exit Sub

            End If

            If oRecordset.EOF Or oRecordset.BOF Then
                oRecordset.Close()
                dbGrid1.Visible = False
                lblRecordNum.Text = 0
                ViewState("PageCount") = 1
                ViewState("CurrentPageIndex") = 0

                ShowButton()
                Exit Sub
            End If

            Dim oDataTable As New DataTable
            Dim iCount As Integer
            Dim i As Integer
            Dim oDataRow As DataRow

            ' Column 0, "para", holds each row's link query string. Recordset field j-1 goes to
            ' DataTable column j. These columns are given no type, so they default to String, and
            ' sorting is textual ("10" sorts before "9").
            oDataTable.Columns.Add("para")
            For iCount = 0 To oRecordset.Fields.Count - 1
                oDataTable.Columns.Add(oRecordset.Fields(iCount).Name)
            Next
            Dim PageSize As Integer = CInt(Application("pageSize"))

            ' For example, 23 records with pageSize 10 give Ceiling(2.3) = 3 pages. Zero records
            ' still give 1 page because of Math.Max.
            lblRecordNum.Text = oRecordset.RecordCount
            ViewState("PageCount") = Math.Max(1, Math.Ceiling(lblRecordNum.Text / PageSize))

            ' This keeps the page index valid when the result shrinks, for example after a delete
            ' or a new filter. With index 3 (page 4) but only 3 pages left, the index becomes 2.
            If ViewState("CurrentPageIndex") + 1 > ViewState("PageCount") Then
                ViewState("CurrentPageIndex") = ViewState("PageCount") - 1
            End If

            Dim j As Integer
            ' Every row is read, so the sort below orders the whole result before the page is taken.
            Do While Not (oRecordset.EOF Or oRecordset.BOF)
                oDataRow = oDataTable.NewRow

                ' Each row needs an rcId field. The link string pairs it with the session's report
                ' reference.
                oDataRow(0) = "repref=" & Session("repref") & "&rcId=" & oRecordset.Fields("rcId").Value
                For j = 1 To oRecordset.Fields.Count
                    oDataRow(j) = oRecordset.Fields(j - 1).Value
                Next
                oDataTable.Rows.Add(oDataRow)
                oRecordset.MoveNext()
                i += 1
            Loop
            oRecordset.Close()
            oRecordset = Nothing

            Dim dvData As DataView = New DataView(oDataTable)
            ' The sort is applied to the full table before PagedDataSource takes the current page,
            ' so paging follows the sorted order.
            dvData.Sort = ViewState("sortdbGrid1")

            If dvData.Count = 0 Then
                dbGrid1.Visible = False
                lblRecordNum.Text = 0
                ViewState("PageCount") = 1
                ViewState("CurrentPageIndex") = 0

                ShowButton()
                Exit Sub
            End If

            Try
                With dbGrid1

                    ' The header and button texts are re-read from the resource manager on every
                    ' bind. A missing mRm throws here and ends up in the catch block.
                    .Columns(1).HeaderText = mRm.GetString("00086") '"删除"
                    .Columns(2).HeaderText = mRm.GetString("00047") '"名称"
                    .Columns(3).HeaderText = mRm.GetString("00087") '"数据录入"  

                    CType(.Columns(1), ButtonColumn).Text = mRm.GetString("00086") '"删除"
                    CType(.Columns(2), HyperLinkColumn).Text = mRm.GetString("00047") '"名称"
                    CType(.Columns(3), ButtonColumn).Text = mRm.GetString("00087") '"数据录入"  
                    .HeaderStyle.BackColor = Color.FromName(Application("thBgColor"))
                    ' PagedDataSource cuts the current page out of the sorted view, using the
                    ' index that was clamped above.
                    .DataSource = New PagedDataSource With {.DataSource = dvData, .AllowPaging = True, _
                        .PageSize = PageSize, .CurrentPageIndex = ViewState("CurrentPageIndex")}
                    .PageSize = PageSize
                    .DataBind()

                    If .AllowSorting Then
                        setGridHeaderText(dbGrid1, ViewState("sortdbGrid1"))
                    End If

                End With

            Catch Ex As Exception
                errDebug(Me, -3001, Ex.Message, True)
                dbGrid1.Visible = False
                lblRecordNum.Text = 0
                ViewState("PageCount") = 1
                ViewState("CurrentPageIndex") = 0

                ShowButton()
                Exit Sub
            End Try

            '设置默认选择行为第一行
            If dbGrid1.SelectedIndex = -1 And dbGrid1.Items.Count > 0 Then
                dbGrid1.SelectedIndex = 0
            End If

            '若最后一页少于上页行数，从而使上页选择行不存在，则跳到第一行
            If dbGrid1.SelectedIndex > dbGrid1.Items.Count - 1 Then
                dbGrid1.SelectedIndex = 0
            End If

            ' ShowButton runs only now, after PageCount and the page index are final.
            ShowButton()

            Dim oRepCase As New RepCase
            If Not oRepCase.Connect(Session("ServerName"), Session("DBName")) Then
                errDebug(Me, oRepCase.ErrNumber - vbObjectError, oRepCase.ErrDescription, True)
                Exit Sub
            End If

            '确定是否允许该用户进行编辑：oRepCase.filler为此用户
            Dim tbRow As TableRow
            Dim dgItem As DataGridItem
            Dim pNo As Integer = 4 '即从第5列起是页码
            ' Controls(0) is the grid's rendered table, so these rows include the header. Rows
            ' without lblRcId are skipped for the edit check. For all other rows, the contents of
            ' cell 3 are removed unless the case's filler matches the session user name.
            For Each tbRow In dbGrid1.Controls(0).Controls
                If Not (tbRow.FindControl("lblRcId") Is Nothing) Then
                    ' 查不到案例时同样不允许编辑
                    If Not oRepCase.GetOne(esById, CType(tbRow.FindControl("lblRcId"), Label).Text) _
                        OrElse Not (oRepCase.filler = Session("userName")) Then
                        tbRow.Cells(3).Controls.Clear()
                    End If
                End If

                '将页码隐藏
                If tbRow.Cells.Count >= pNo + 1 Then
                    tbRow.Cells(pNo).Visible = False
                    tbRow.Cells(pNo + 1).Visible = False
                End If
            Next

            Dim lblLastId As String, lblCurId As String
            Dim lastRowIndex As Integer
            '将第相同case的项合并


            lblLastId = ""
            lblCurId = ""
            lastRowIndex = 0
            i = 0

            ' Only consecutive items with the same rcId merge, so the result depends on the sort
            ' order. For example, A, A, B makes row 0 span 2 in cells 1 to 3 and hides those cells
            ' in row 1, while B starts a new run. Math.Max turns the default RowSpan 0 into 1
            ' before the increment.
            For Each dgItem In dbGrid1.Items
                lblCurId = CType(dgItem.FindControl("lblRcId"), Label).Text
                If lblCurId = lblLastId Then
                    dgItem.Cells(1).Visible = False '第1列是删除按钮
                    dbGrid1.Items(lastRowIndex).Cells(1).RowSpan = Math.Max(1, dbGrid1.Items(lastRowIndex).Cells(1).RowSpan) + 1

                    dgItem.Cells(2).Visible = False '第2列是名称超链接
                    dbGrid1.Items(lastRowIndex).Cells(2).RowSpan = Math.Max(1, dbGrid1.Items(lastRowIndex).Cells(2).RowSpan) + 1

                    dgItem.Cells(3).Visible = False '第3列是数据录入按钮
                    dbGrid1.Items(lastRowIndex).Cells(3).RowSpan = Math.Max(1, dbGrid1.Items(lastRowIndex).Cells(3).RowSpan) + 1

                Else
                    lblLastId = lblCurId
                    lastRowIndex = i

                End If
                i += 1
            Next


            ' Detail grids are added on every rebuild. Clearing the panel first stops them from
            ' piling up.
            If panelMain.Controls.Count > 0 Then
                panelMain.Controls.Clear()
            End If

            ' Every table except the main one gets a detail grid filtered by the selected row's
            ' rcId.
            For i = 1 To oTables.Count
                otbl = oTables.Item(i)
                If i <> iSN Then newDetailTable(otbl, CType(dbGrid1.SelectedItem.FindControl("lblRcId"), Label).Text)
            Next

        End If

    End Sub

    ''' <summary>
    ''' Adds a bold caption and then a grid to panelMain. The grid shows the table's rows for a
    ''' single case. The rcId is quoted with its single quotes doubled before it is passed as the
    ''' case list.
    ''' </summary>
    Public Sub newDetailTable(ByVal Tab As ESData.ESTable, ByVal rcId As String)
        Dim lbl As New Label
        With lbl
            .Text = "[ " & Tab.Name & " ]"
            .Font.Bold = True
            .ID = "lbl" & CStr(Tab.Id)
        End With
        panelMain.Controls.Add(lbl)

        Console.WriteLine()
        Console.WriteLine()
        Dim dbGrid As New DataGrid

        Dim oRecordset As Recordset
        If (ViewState("ifHasCond") = 1) Then
            oRecordset = Tab.GetData(-1, Session("DataCond"), "'" & Replace(rcId, "'", "''") & "'", -1, 0, "", 0)
        Else
            oRecordset = Tab.GetData(-1, "", "'" & Replace(rcId, "'", "''") & "'", -1, 0, "", 0)
        End If

        If Tab.ErrNumber <> 0 Then
            errDebug(Me, Tab.ErrNumber - vbObjectError, Tab.errDescription, True)
            ' The caption has already been added, so on an error or an empty result the caption
            ' stays with no grid under it.
            dbGrid.Visible = False
            Exit Sub
        End If

        If oRecordset.EOF Or oRecordset.BOF Then
            oRecordset.Close()
            Exit Sub
        End If

        Dim oDataTable As New DataTable
        Dim iCount As Integer
        Dim oDataRow As DataRow
        ' The loop starts at field 1, so field 0 is not shown. Field k goes to column k-1, with
        ' each value stored as text.
        For iCount = 1 To oRecordset.Fields.Count - 1
            oDataTable.Columns.Add(oRecordset.Fields(iCount).Name)
        Next


        While (Not (oRecordset.EOF Or oRecordset.BOF))
            oDataRow = oDataTable.NewRow
            For iCount = 1 To oRecordset.Fields.Count - 1
                oDataRow(iCount - 1) = oRecordset.Fields(iCount).Value.ToString
            Next
            oDataTable.Rows.Add(oDataRow)
            oRecordset.MoveNext()
        End While
        oRecordset.Close()
        oRecordset = Nothing

        Dim dvData As DataView = New DataView(oDataTable)
        ' A per-table sort key is set up, so dataGridSort always finds a string for this grid.
        If ViewState("sortdbGrid" & CStr(Tab.Id)) Is Nothing Then
            ViewState("sortdbGrid" & CStr(Tab.Id)) = ""
        End If
        dvData.Sort = ViewState("sortdbGrid" & CStr(Tab.Id))

        If dvData.Count = 0 Then
            Exit Sub
        End If

        Try
            With dbGrid
                ' The ID "dbGrid" plus the table Id must match the view state key that
                ' dataGridSort builds from sender.id.
                .ID = "dbGrid" & CStr(Tab.Id)
                .AllowPaging = False
                .AllowSorting = True
                .AutoGenerateColumns = True
                .HeaderStyle.BackColor = Color.FromName(Application("thBgColor"))
                .HeaderStyle.HorizontalAlign = HorizontalAlign.Center
                .HeaderStyle.Font.Bold = True
                .HeaderStyle.ForeColor = Color.Black
                .CellPadding = 3
                .CellSpacing = 0
                .BorderWidth = Unit.Pixel(1)
                .BorderColor = Color.Black
                .Width = Unit.Parse("100%")
                .DataSource = dvData
                .DataBind()
                If .AllowSorting Then
                    setGridHeaderText(dbGrid, ViewState("sortdbGrid" & CStr(Tab.Id)))
                End If
                ' The grid is created anew on every request, so the sort handler has to be
                ' attached again each time for postback sort events to reach dataGridSort.
                AddHandler dbGrid.SortCommand, AddressOf dataGridSort

            End With
        Catch Ex As Exception
            errDebug(Me, -3001, Ex.Message, True)
        End Try

        panelMain.Controls.Add(dbGrid)

        Console.WriteLine()

    End Sub

    ''' <summary>
    ''' 重新绑定查询区的数据
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub dbGrid1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles dbGrid1.SelectedIndexChanged
        ' Changing the selection rebuilds the page so the detail grids show the newly selected
        ' rcId.
        setDbGrid1(Session("repref"))

    End Sub


    ''' <summary>
    ''' 发送到数据cond页面
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub btnGotoCond_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGotoCond.Click
        ' The condition page is where Session("DataCond") is set. On return with ifHasCond=1, that
        ' filter is applied.
        Response.Redirect("dataCond.aspx")
    End Sub

    ''' <summary>
    ''' 删除行的事件源
    ''' </summary>
    ''' <param name="source"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub dbGrid1_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dbGrid1.DeleteCommand
        Dim oRepAgent As New repAgent

        If Not oRepAgent.Connect(Session("ServerName"), Session("DBName")) Then
            errDebug(Me, oRepAgent.errNumber - vbObjectError, oRepAgent.ErrDescription, True)
            Exit Sub
        End If


        ' The whole case identified by the row's rcId is deleted. The rebuild then clamps the page
        ' index if the last page is now empty.
        If Not oRepAgent.DeleteCase(CType(e.Item.FindControl("lblRcId"), Label).Text) Then
            errDebug(Me, oRepAgent.errNumber - vbObjectError, oRepAgent.ErrDescription, True)
            Exit Sub
        End If
        setDbGrid1(Session("repref"))

    End Sub


End Class


End Namespace

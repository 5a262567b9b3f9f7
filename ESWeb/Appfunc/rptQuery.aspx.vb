' Lists the report cases for the session's report reference in a paged, sortable grid and lets a
' user delete cases they filed. On the first request, Page_Load connects a repAgent with the
' session's server and database names and fetches the case list as XML. It caches that XML in
' Session("Cases") and renders it through setDbGrid. Every later action (sorting, paging, jumping
' to a page, deleting) first adjusts view state (CurrentPageIndex, PageCount) or the hidden sort
' field, then calls setDbGrid again. setDbGrid rebuilds a DataTable, sorts it, binds the current
' page, calls ShowButton to toggle the navigation links, and strips the row button from cases the
' user did not file.
Imports System.Data.OleDb
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.UI
Imports Microsoft.VisualBasic
Imports System.Xml
Imports System.Data.SqlClient
Imports ESSvr
Namespace Appfunc
Public Class rptQuery
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Taken from application state in Page_Init. Page_Load data-binds the page only when it is
    ''' set, and setDbGrid reads the grid column headers from it.
    ''' </summary>
    Public mRm As System.Resources.ResourceManager

    'Hidden field to contain the last sort order of dataGrid
    Protected WithEvents txtSortField As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblRecordNum As System.Web.UI.WebControls.Label
    Protected WithEvents btnGotoCond As System.Web.UI.WebControls.LinkButton
    Protected WithEvents dbGrid As System.Web.UI.WebControls.DataGrid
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

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求该调用。
        InitializeComponent()

        mRm = CType(Application("RM"), System.Resources.ResourceManager) 'added 2004/03/16
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available." & _
              "<p>Please contact the administrator.")
            Exit Sub
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Shows a 1-based page number built from CurrentPageIndex + 1 and PageCount. For example,
    ''' index 2 with PageCount 5 shows "3" of "5" with all four links. On the first page, plain
    ''' labels replace First/Prev; on the last page, they replace Next/Last. With a single page,
    ''' both swaps happen.
    ''' </summary>
    Public Sub ShowButton()
        btnGo.Visible = True

        lblCurPage.Text = Me.ViewState("CurrentPageIndex") + 1
        lblPageNum.Text = Me.ViewState("PageCount")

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

        ' Compares the two label texts, so "3" and "3" mark the last page.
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
    ''' Toggles the direction when the same column is clicked again and starts at ascending for a
    ''' new column. For example, a stored "fillTime asc" followed by a fillTime click becomes
    ''' "fillTime desc", while a filler click gives "filler asc".
    ''' </summary>
    Public Sub dataGridSort(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dbGrid.SortCommand
        Dim saveFld As String
        Dim sortExpression As String
        ' Reads the stored field only if the value contains " asc" or " desc". The initial empty
        ' value falls through to ascending.
        If Not (txtSortField.Value.ToLower.IndexOf(" desc") = -1 And txtSortField.Value.ToLower.IndexOf(" asc") = -1) Then
            ' Treats the text before the first space as the field name, so sort expressions must
            ' not contain spaces.
            saveFld = txtSortField.Value.Substring(0, txtSortField.Value.IndexOf(" "))
            If saveFld = e.SortExpression Then
                If txtSortField.Value.ToLower.IndexOf(" asc") = -1 Then
                    sortExpression = " asc"
                Else
                    sortExpression = " desc"
                End If
            Else
                sortExpression = " asc"
            End If
        Else
            sortExpression = " asc"
        End If

        '保存排序
        txtSortField.Value = e.SortExpression & sortExpression
        ' Re-renders from the cached XML without refetching, keeping the current page index.
        setDbGrid(Session("Cases"))
    End Sub

    ''' <summary>
    ''' Clamps the typed page number into 1..PageCount, and non-numeric input becomes 1. For
    ''' example, "9" with PageCount 4 becomes "4" and index 3.
    ''' </summary>
    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click
        If Not IsNumeric(txtCurPage.Text) Then
            txtCurPage.Text = 1
        End If

        If txtCurPage.Text > Me.ViewState("PageCount") Then
            txtCurPage.Text = Me.ViewState("PageCount")
        ElseIf CDbl(txtCurPage.Text) < 1 Then
            txtCurPage.Text = 1
        End If

        Me.ViewState("CurrentPageIndex") = CDbl(txtCurPage.Text) - 1

        setDbGrid(Session("Cases"))
    End Sub

    ''' <summary>
    ''' Navigates from the page number currently shown in lblCurPage using the command argument
    ''' first, pre, next or last; any other argument leaves it unchanged. It does no clamping
    ''' itself: ShowButton hides the links at the ends, and setDbGrid pulls an index beyond
    ''' PageCount back to the last page.
    ''' </summary>
    Public Sub PageChange(ByVal sender As Object, ByVal e As CommandEventArgs)
        Select Case e.CommandArgument
            Case "first"
                lblCurPage.Text = 1
            Case "pre"
                lblCurPage.Text = CDbl(lblCurPage.Text) - 1
            Case "next"
                lblCurPage.Text = CDbl(lblCurPage.Text) + 1
            Case "last"
                lblCurPage.Text = Me.ViewState("PageCount")
        End Select

        Me.ViewState("CurrentPageIndex") = CDbl(lblCurPage.Text) - 1

        setDbGrid(Session("Cases"))
    End Sub

    ''' <summary>
    ''' Runs its work only on the first request. Postbacks rely on view state and the XML cached in
    ''' the session.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        If Not Page.IsPostBack Then
            If Not mRm Is Nothing Then
                Me.Page.DataBind()
            End If

            Me.ViewState("CurrentPageIndex") = 0
            ' Kept in view state so the refetch after a delete uses the same condition mode as the
            ' first load.
            Me.ViewState("ifHasCond") = Request.QueryString("ifHasCond")

            Dim objAgent As New ESAgent.repAgent
            If Not objAgent.Connect(Session("ServerName"), Session("DBName")) Then
                ' The agent's error number is shown offset by vbObjectError.
                errWindow.errDebug(Me, objAgent.errNumber - vbObjectError, objAgent.ErrDescription)
                Exit Sub
            End If

            If Me.ViewState("ifHasCond") = "1" Then
                Session("Cases") = objAgent.GetCases(Session("UserId"), _
                    Session("repref"), Session("RptCond"))
            Else
                ' Without the flag, the stored condition is cleared so later refetches also run
                ' unfiltered.
                Session("RptCond") = ""
                Session("Cases") = objAgent.GetCases(Session("UserId"), _
                    Session("repref"), "")
            End If
            setDbGrid(Session("Cases"))
        End If
    End Sub

    ''' <summary>
    ''' Null or empty XML, an empty root, and any exception during building or binding all end in
    ''' the same state: zero records, one page, index 0.
    ''' </summary>
    Public Sub setDbGrid(ByVal strXML As String)
        If strXML Is Nothing Or strXML = "" Then
            lblRecordNum.Text = 0
            Me.ViewState("PageCount") = 1
            Me.ViewState("CurrentPageIndex") = 0
            ShowButton()
        Else
            Dim objXMLDOMDocument As New XmlDocument
            Dim objXMLDOMCase As XmlNode
            Dim objXMLDOMRoot As XmlElement
            Dim intPageSize As Integer
            Dim intCase As Integer
            Dim intAttr As Integer
            Dim rowItem As TableRow

            Dim dvData As DataView

            Try
                'Create DataTable Schema
                Dim dtTemp As New DataTable
                With dtTemp.Columns
                    .Add("description", Type.GetType("System.String"))
                    .Add("timeDesc", Type.GetType("System.String"))
                    .Add("filler", Type.GetType("System.String"))
                    .Add("fillDept", Type.GetType("System.String"))
                    .Add("fillTime", Type.GetType("System.DateTime"))
                    .Add("para", Type.GetType("System.String"))
                    .Add("id", Type.GetType("System.String"))
                End With

                ' With no resolver, external resources referenced by the XML are not fetched while
                ' loading.
                objXMLDOMDocument.XmlResolver = Nothing
                objXMLDOMDocument.LoadXml(strXML)
                objXMLDOMRoot = objXMLDOMDocument.DocumentElement

                intCase = 0
                intPageSize = Application("pageSize")
                ' Each child of the root element is one case and one grid row.
                lblRecordNum.Text = objXMLDOMRoot.ChildNodes.Count
                If CDbl(lblRecordNum.Text) = 0 Then
                    lblRecordNum.Text = 0
                    Me.ViewState("PageCount") = 1
                    Me.ViewState("CurrentPageIndex") = 0
                    ShowButton()
                    Exit Sub
                End If
                ' For example, 23 cases with a page size of 10 gives Ceiling(2.3) = 3 pages.
                Me.ViewState("PageCount") = System.Math.Max(1, System.Math.Ceiling((lblRecordNum.Text) / intPageSize))
                ' Pulls the index back when the list has shrunk, for example after a delete. Index
                ' 2 with only 2 pages left becomes 1.
                If Me.ViewState("CurrentPageIndex") + 1 > Me.ViewState("PageCount") Then
                    Me.ViewState("CurrentPageIndex") = Me.ViewState("PageCount") - 1
                End If

                For intCase = 0 To objXMLDOMRoot.ChildNodes.Count - 1
                    ' Every case becomes a row, so the DataView sort below orders the whole list
                    ' before the current page is taken from it.
                    objXMLDOMCase = objXMLDOMRoot.ChildNodes(intCase)
                    Dim drTemp As DataRow
                    drTemp = dtTemp.NewRow

                    ' Each attribute name must match a DataTable column, otherwise the assignment
                    ' throws into the general Catch. fillTime must parse as a date.
                    For intAttr = 0 To (objXMLDOMCase.Attributes.Count - 1)
                        drTemp(objXMLDOMCase.Attributes.Item(intAttr).Name) = objXMLDOMCase.Attributes.Item(intAttr).Value
                        ' Set inside the attribute loop, so a case with no attributes gets no
                        ' description or para. The para value also needs an id attribute.
                        drTemp("description") = objXMLDOMCase.InnerText
                        drTemp("para") = "repref=" & Session("repref") & "&rcId=" & objXMLDOMCase.Attributes("id").Value
                    Next
                    dtTemp.Rows.Add(drTemp)
                Next

                dvData = New DataView(dtTemp)
                ' An empty sort string keeps the XML order.
                dvData.Sort = txtSortField.Value

                With dbGrid
                    ' The grid markup must define columns 0–6, with column 0 a HyperLinkColumn and
                    ' column 1 a ButtonColumn, or these lines throw.
                    .Columns(0).HeaderText = mRm.GetString("00109")
                    .Columns(1).HeaderText = mRm.GetString("00086")
                    .Columns(2).HeaderText = mRm.GetString("00110")
                    .Columns(3).HeaderText = mRm.GetString("00111")
                    .Columns(4).HeaderText = mRm.GetString("00103")
                    .Columns(5).HeaderText = mRm.GetString("00104")
                    .Columns(6).HeaderText = mRm.GetString("00105")

                    CType(.Columns(0), System.Web.UI.WebControls.HyperLinkColumn).Text = mRm.GetString("00109")
                    CType(.Columns(1), System.Web.UI.WebControls.ButtonColumn).Text = mRm.GetString("00086")

                    .HeaderStyle.BackColor = System.Drawing.Color.FromName(Application("thBgColor"))

                    ' The PagedDataSource slices the already-sorted view, so the sort spans all
                    ' cases rather than one page.
                    .DataSource = New PagedDataSource With {.DataSource = dvData, .AllowPaging = True, _
                        .PageSize = intPageSize, .CurrentPageIndex = Me.ViewState("CurrentPageIndex")}
                    .PageSize = intPageSize
                    .DataBind()
                    ' Called only when sorting is enabled, passing the current sort string.
                    If .AllowSorting Then
                        publicCls.setGridHeaderText(dbGrid, txtSortField.Value)
                    End If
                End With

            Catch XmlError As XmlException
                errWindow.errDebug(Me, XmlError.LineNumber, XmlError.Message)

                lblRecordNum.Text = 0
                Me.ViewState("PageCount") = 1
                Me.ViewState("CurrentPageIndex") = 0
                ShowButton()
                Exit Sub
            Catch Exc As Exception
                errWindow.errDebug(Me, -3001, Exc.Message)

                lblRecordNum.Text = 0
                Me.ViewState("PageCount") = 1
                Me.ViewState("CurrentPageIndex") = 0
                ShowButton()
                Exit Sub
            End Try

            ' Reached only after a successful bind, so the navigation reflects the newly computed
            ' page count.
            ShowButton()

            Dim objCase As New ESSvr.RepCase
            If Not objCase.Connect(Session("ServerName"), Session("DBName")) Then
                errWindow.errDebug(Me, objCase.ErrNumber - vbObjectError, objCase.ErrDescription)
                Exit Sub
            End If

            If dbGrid Is Nothing Then Exit Sub
            If dbGrid.Controls.Count = 0 Then Exit Sub
            If Not dbGrid.Controls(0) Is Nothing Then
                ' Controls(0) holds the grid's rows, including header and footer. Those rows have
                ' no lblId and are skipped.
                For Each rowItem In dbGrid.Controls(0).Controls 'DataGridItem
                    If Not rowItem.FindControl("lblId") Is Nothing Then
                        ' Looks up each visible row's case by id, one lookup per row on the
                        ' current page.
                        If Not objCase.GetOne(esById, CType(rowItem.FindControl("lblId"), System.Web.UI.WebControls.Label).Text) _
                            OrElse Not (objCase.filler = Session("userName")) Then
                            ' Cell 1 is the ButtonColumn. Emptying it removes the link for cases
                            ' the current user did not file, or whose lookup failed.
                            rowItem.Cells(1).Controls.Clear()
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    Private Sub btnGotoCond_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGotoCond.Click
        ' Leaves for the condition page.
        Response.Redirect("rptCond.aspx")
    End Sub

    ''' <summary>
    ''' Repeats the ownership check on the server before deleting. The method exits silently when
    ''' the lookup fails or the filler is not the session user, so hiding the button is not the only
    ''' guard.
    ''' </summary>
    Private Sub dbGrid_DeleteCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dbGrid.DeleteCommand
        Dim objAgent As New ESAgent.repAgent
        If Not objAgent.Connect(Session("ServerName"), Session("DBName")) Then
            errWindow.errDebug(Me, objAgent.errNumber - vbObjectError, objAgent.ErrDescription)
            Exit Sub
        End If
        Dim caseId As String = CType(e.Item.FindControl("lblId"), System.Web.UI.WebControls.Label).Text
        Dim objCase As New ESSvr.RepCase
        If Not objCase.Connect(Session("ServerName"), Session("DBName")) Then
            errWindow.errDebug(Me, objCase.ErrNumber - vbObjectError, objCase.ErrDescription)
            Exit Sub
        End If
        If Not objCase.GetOne(esById, caseId) Then
            Exit Sub
        End If
        If Not (objCase.filler = Session("userName")) Then
            Exit Sub
        End If
        ' After a successful delete, the list is refetched in the same mode as the first load and
        ' re-rendered. setDbGrid then moves the page index back if the last page disappeared.
        If Not objAgent.DeleteCase(caseId) Then
            errWindow.errDebug(Me, objAgent.errNumber - vbObjectError, objAgent.ErrDescription)
            Exit Sub
        Else
            If Me.ViewState("ifHasCond") = "1" Then
                Session("Cases") = objAgent.GetCases(Session("UserId"), _
                    Session("repref"), Session("RptCond"))
            Else
                Session("RptCond") = ""
                Session("Cases") = objAgent.GetCases(Session("UserId"), _
                    Session("repref"), "")
            End If
            setDbGrid(Session("Cases"))
        End If
    End Sub
End Class
End Namespace

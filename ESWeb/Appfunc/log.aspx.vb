Namespace Appfunc
Partial Public Class log
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Resource manager read from application state in Page_Init; Page_Load runs the page-wide
    ''' DataBind only when this is set.
    ''' </summary>
    Public mRm As System.Resources.ResourceManager

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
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
    Protected WithEvents txtSortField As System.Web.UI.HtmlControls.HtmlInputHidden

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
        ' The manager comes from the application-wide "RM" entry; if it is missing,
        ' errWindow.errDebug is called with code "-32" and the rest of Init is skipped.
        mRm = Application("RM")

        'Abort if resource variable could not be assigned.
        If IsNothing(mRm) Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Exit Sub
        End If

    End Sub

#End Region


    ''' <summary>
    ''' Turns the zero-based CurrentPageIndex into a one-based page number. On page 1 the First and
    ''' Previous links give way to plain labels, and on the last page Next and Last do too. For
    ''' example, index 0 with PageCount 3 shows page 1 with only Next and Last as links; with one
    ''' page, all four show as labels.
    ''' </summary>
    Public Sub ShowButton()

        btnGo.Visible = True

        lblCurPage.Text = ViewState("CurrentPageIndex") + 1
        lblPageNum.Text = ViewState("PageCount")

        If CDbl(lblCurPage.Text) = 1 Then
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

        ' This compares the label texts, so page "3" of "3" counts as the last page.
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
    ''' txtSortField holds "column asc" or "column desc". Clicking the same column flips the
    ''' direction, while clicking another column or having no stored direction starts at " asc". For
    ''' example, "Name asc" with Name clicked becomes "Name desc", and clicking Name again gives
    ''' "Name asc".
    ''' </summary>
    Public Sub dataGridSort(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dbGrid1.SortCommand

        Dim orderStr As String

        If Not (txtSortField.Value.ToLower.IndexOf(" desc") = -1 And txtSortField.Value.ToLower.IndexOf(" asc") = -1) Then
            Dim sortString As String
            ' The column name is the text before the first space, which exists because the check
            ' above found " desc" or " asc".
            sortString = txtSortField.Value.Substring(0, txtSortField.Value.IndexOf(" "))

            If sortString = e.SortExpression Then
                ' Only a stored ascending order leads to " desc"; a stored " desc" contains no "
                ' asc", so it flips back to ascending.
                If txtSortField.Value.ToLower.IndexOf(" asc") = -1 Then
                    orderStr = " asc"
                Else
                    orderStr = " desc"
                End If
            Else
                orderStr = " asc"
            End If
        Else
            orderStr = " asc"
        End If


        txtSortField.Value = e.SortExpression & orderStr
        setDbGrid1()


    End Sub


    ''' <summary>
    ''' A non-numeric entry becomes 1, and the result is then kept between 1 and PageCount. It is
    ''' stored back as a zero-based index, so 7 with a PageCount of 5 becomes page 5 and index 4.
    ''' </summary>
    Private Sub btnGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGo.Click

        If Not IsNumeric(txtCurPage.Text) Then
            txtCurPage.Text = 1
        End If
        If txtCurPage.Text > ViewState("PageCount") Then
            txtCurPage.Text = ViewState("PageCount")
        ElseIf txtCurPage.Text < 1 Then
            txtCurPage.Text = 1
        End If
        ViewState("CurrentPageIndex") = CDbl(txtCurPage.Text) - 1
        setDbGrid1()
    End Sub

    ''' <summary>
    ''' Moves the displayed page by the command argument "first", "pre", "next" or "last", then
    ''' stores page minus one as the index and rebinds. No range check happens here; ShowButton
    ''' hides the links that would leave the range. Any other argument rebinds the current page.
    ''' </summary>
    Public Sub PageChange(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        Dim strCommand As Object

        strCommand = e.CommandArgument

        Select Case strCommand
            Case "first"

                lblCurPage.Text = 1
            Case "pre"
                lblCurPage.Text = CDbl(lblCurPage.Text) - 1
            Case "next"
                lblCurPage.Text = CDbl(lblCurPage.Text) + 1
            Case "last"
                lblCurPage.Text = ViewState("PageCount")
        End Select
        ViewState("CurrentPageIndex") = CDbl(lblCurPage.Text) - 1
        setDbGrid1()
    End Sub


    ''' <summary>
    ''' Only the first request reads the query-string filters, and it keeps them in ViewState so
    ''' postbacks reuse them.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not IsPostBack Then
            'Bind the resources to the asp page.
            'This should be called before any static resource is modified programatically.
            If Not IsNothing(mRm) Then
                Me.Page.DataBind()
            End If

            ViewState("CurrentPageIndex") = 0
            Dim type As Object, startDate, endDate As String
            type = Request.QueryString("type")
            ViewState("operator") = Request.QueryString("operator")
            ' An absent or empty operator falls back to the session's userId.
            If ViewState("operator") = "" Then ViewState("operator") = Session("userId")
            ViewState("desc") = Request.QueryString("desc")
            ViewState("rtid") = Request.QueryString("rtid")
            Select Case type
                Case "1" 'today

                    startDate = Today.ToShortDateString
                    endDate = Today.ToShortDateString

                Case "2" '昨天
                    startDate = Today.AddDays(-1).ToShortDateString
                    endDate = Today.AddDays(-1).ToShortDateString

                Case "3" 'this week, Monday to Sunday
                    ' Sunday (DayOfWeek 0) is treated as 7, so weeks run Monday to Sunday. On a
                    ' Wednesday (3), the start is today minus 2 and the end is today plus 4. On a
                    ' Sunday, the start is today minus 6 and the end is today.
                    startDate = Today.AddDays(1 - IIf(Today.DayOfWeek = 0, 7, Today.DayOfWeek)).ToShortDateString
                    endDate = Today.AddDays(7 - IIf(Today.DayOfWeek = 0, 7, Today.DayOfWeek)).ToShortDateString

                Case "4" 'this month
                    startDate = Today.AddDays(1 - Today.Day).ToShortDateString
                    ' From the first of the month, adding a month and subtracting a day gives this
                    ' month's last day.
                    endDate = Today.AddDays(1 - Today.Day).AddMonths(1).AddDays(-1).ToShortDateString
                ' Type "5" takes raw dates from the query string. Any other or missing type leaves
                ' both dates unset, so both fall to the 1900 default below.
                Case "5"
                    startDate = Request.QueryString("startdate")
                    endDate = Request.QueryString("enddate")
            End Select
            ' Unparseable dates, and dates before 1 January 1900, are stored as 1 January 1900;
            ' the end date gets the same treatment.
            If IsDate(startDate) = False Then
                ViewState("startdate") = New Date(1900, 1, 1)
            Else
                If CDate(startDate) < New Date(1900, 1, 1) Then
                    ViewState("startdate") = New Date(1900, 1, 1)
                Else
                    ViewState("startdate") = CDate(startDate)
                End If
            End If
            If IsDate(endDate) = False Then
                ViewState("enddate") = New Date(1900, 1, 1)
            Else
                If CDate(endDate) < New Date(1900, 1, 1) Then
                    ViewState("enddate") = New Date(1900, 1, 1)
                Else
                    ViewState("enddate") = CDate(endDate)
                End If
            End If


            ' The grid is bound only after the index, operator, desc, rtid and date range are all
            ' in ViewState.
            setDbGrid1()
        End If
    End Sub


End Class
End Namespace

' Loads the signed-in user's to-do items as XML from the agent on the first request and renders
' them one page at a time in a sortable DataGrid. Every path (first load, header sort, the Go
' button and the first/previous/next/last links) ends in setDbGrid, which re-reads the XML kept in
' ViewState("strXML"). Page position lives in ViewState("CurrentPageIndex") (zero-based) and
' ViewState("PageCount"), and the sort lives in the hidden txtSortField. setDbGrid finishes by
' calling ShowButton, which switches the navigation links on or off from those values.
Imports System
Imports System.Data
Imports System.Xml
Imports System.Math
Imports System.Web.UI.WebControls
Imports ESWeb.publicCls
Imports System.Drawing

Namespace main
Public Class todolist
    Inherits System.Web.UI.Page
    '****************************************************
    'Variables List
    '****************************************************
    Private aepUrl As String
    '****************************************************
    'End of Variables List
    '****************************************************

    '****************************************************
    'Controls List
    '****************************************************
    Protected WithEvents dbGrid As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblRecordNum As System.Web.UI.WebControls.Label
    Protected WithEvents txtSortField As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblTitle As System.Web.UI.WebControls.Label
    '###pagechange control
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
    '****************************************************
    'End of Control List
    '****************************************************
    Public mRm As System.Resources.ResourceManager

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '****************************************************
        'Import Protected Code
        '****************************************************
        '
        ' CODEGEN: This call is required by the ASP.NET Web Form Designer.
        '
        InitializeComponent()

        '****************************************************
        'Rem Protected Code
        ' WARNING: Please do not modify the following code
        '****************************************************
        mRm = CType(Application("RM"), System.Resources.ResourceManager)
        ' Page_Load checks mRm before calling DataBind.
        If mRm Is Nothing Then
            errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
        End If
    End Sub
    '####pagechange

    Public Sub ShowButton()
        btnGo.Visible = True
        ' The stored page index is zero-based but the label is one-based, so index 0 shows as "1".
        lblCurPage.Text = ViewState("CurrentPageIndex") + 1
        lblPageNum.Text = ViewState("PageCount")

        ' On the first page, plain labels replace the First/Previous links so the user cannot move
        ' before page 1.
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
        ' Equal text marks the last page. With a single page, both this test and the one above
        ' hold, so all four links become labels.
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
    '####

    Public Sub dataGridSort(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dbGrid.SortCommand
        Dim strSorted As String, strSort As String
        ' txtSortField holds "field asc" or "field desc". When it is empty or has no direction,
        ' the clicked column sorts ascending.
        If txtSortField.Value.ToLower.IndexOf(" desc") = -1 And _
          txtSortField.Value.ToLower.IndexOf(" asc") = -1 Then
            strSort = " asc"
        Else
            ' The field name is the text before the first space. Clicking "deadline" when the
            ' value is "deadline asc" gives "deadline desc". Clicking "sendBy" instead gives
            ' "sendBy asc".
            strSorted = txtSortField.Value.Substring(0, txtSortField.Value.IndexOf(" "))
            If strSorted = e.SortExpression Then
                If txtSortField.Value.ToLower.IndexOf(" asc") <> -1 Then
                    strSort = " desc"
                Else
                    strSort = " asc"
                End If
            Else
                strSort = " asc"
            End If
        End If
        ' setDbGrid uses this value directly as the DataView sort and passes it to
        ' setGridHeaderText.
        txtSortField.Value = e.SortExpression & strSort
        setDbGrid(ViewState("strXML"))
    End Sub
    ''' <summary>
    ''' Input that is not a number becomes 1, then it is clamped to the range 1 to PageCount. For
    ''' example, with 4 pages, typing 9 goes to page 4 (index 3).
    ''' </summary>
    Private Sub btnGo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGo.Click
        '##########
        If Not IsNumeric(txtCurPage.Text) Then
            txtCurPage.Text = 1
        End If
        If txtCurPage.Text > ViewState("PageCount") Then
            txtCurPage.Text = ViewState("PageCount")
        ElseIf txtCurPage.Text < 1 Then
            txtCurPage.Text = 1
        End If
        ' Stored as a zero-based index for setDbGrid.
        ViewState("CurrentPageIndex") = txtCurPage.Text - 1
        '############
        setDbGrid(ViewState("strXML"))
    End Sub
    '########
    Public Sub PageChange(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        ' The current page is read back from lblCurPage, which ShowButton set on the previous
        ' render. ShowButton hides Previous/First on page 1 and Next/Last on the last page, which
        ' keeps these steps in range.
        Select Case e.CommandArgument      'pre,next,first,last
            Case "first"
                lblCurPage.Text = 1
            Case "pre"
                lblCurPage.Text -= 1
            Case "next"
                lblCurPage.Text += 1
            Case "last"
                lblCurPage.Text = ViewState("PageCount")
        End Select
        ViewState("CurrentPageIndex") = lblCurPage.Text - 1
        setDbGrid(ViewState("strXML"))
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' aepUrl is appended to every row's link parameters in setDbGrid.
        aepUrl = "HTTP://" + Request.ServerVariables("SERVER_NAME") + Request.ServerVariables("URL")
        '##########
        If Not IsPostBack Then 'initial
            If Not mRm Is Nothing Then Page.DataBind()
            ' The first request always starts on page 1.
            ViewState("CurrentPageIndex") = 0
            Dim objRep As New ESAgent.repAgent
            ' The agent's error number is reported relative to vbObjectError.
            If Not objRep.Connect(Session("ServerName"), Session("DBName")) Then errDebug(Me, objRep.errNumber - vbObjectError, objRep.ErrDescription, True) : Exit Sub
            Dim strEnText As String                                         'string of the xml
            ' The agent returns the to-do list as an XML string, and an empty string signals
            ' failure.
            strEnText = objRep.todolist(Session("UserId"))             'call function of agent
            If strEnText = "" Then errDebug(Me, objRep.errNumber - vbObjectError, objRep.ErrDescription, True) : Exit Sub

            ' The XML is kept in ViewState so that sorting and paging postbacks re-render without
            ' calling the agent again.
            ViewState("strXML") = strEnText
            setDbGrid(strEnText)
        End If
    End Sub
    Public Sub setDbGrid(ByVal strXML As String)
        ' Nothing or "" means there is nothing to show
        If strXML Is Nothing Or strXML = "" Then Exit Sub
        ' start to treat xml
        Dim objDom As New XmlDocument 'define a new DomDocument
        Dim objxn, objListRow As XmlNode
        Dim objeTree As XmlElement
        Dim objRowData As DataRow
        Dim i, intPageSize, intLen, intCol As Integer

        Try
            Dim dtGridData As New DataTable      'define the DataTable Object which load the data for DataGrid
            '####使dbgrid分页
            Dim dvGridData As DataView              'define the DataView Object
            'define the column of DataTable
            With dtGridData.Columns
                .Add("taskName", Type.GetType("System.String"))
                .Add("sendBy", Type.GetType("System.String"))
                .Add("sendTime", Type.GetType("System.DateTime"))
                .Add("deadline", Type.GetType("System.DateTime"))
                .Add("description", Type.GetType("System.String"))
                .Add("para", Type.GetType("System.String"))
            End With
            '##### end 
            objDom.LoadXml(strXML)

            objeTree = objDom.DocumentElement
            '#########
            '***分页:初始
            i = 0
            ' The page size comes from application settings and drives both the page count and the
            ' slice of nodes shown.
            intPageSize = Application("pageSize")
            lblRecordNum.Text = objeTree.ChildNodes.Count
            ' With 23 records and a page size of 10, Ceiling(2.3) gives 3 pages. With 0 records,
            ' Max keeps the count at 1.
            ViewState("PageCount") = System.Math.Max(1, System.Math.Ceiling((lblRecordNum.Text) / intPageSize))
            ' If the list has shrunk since the last render, the index is pulled back to the last
            ' existing page.
            If (ViewState("CurrentPageIndex") + 1) > ViewState("PageCount") Then
                ViewState("CurrentPageIndex") = ViewState("PageCount") - 1      'if the data deleted,make sure no page error
            End If

            For i = 0 To intPageSize - 1
                ' The absolute node index is the offset plus page index times page size. Page
                ' index 2 with size 10 covers nodes 20–29, and the loop stops early on a short
                ' last page.
                If i + (ViewState("CurrentPageIndex") * intPageSize) >= objeTree.ChildNodes.Count Then Exit For
                ' Each top-level child element is one task. Its id, rcId, no and rtId attributes,
                ' plus aepUrl, form the query string in the para column.
                objListRow = objeTree.ChildNodes.Item(i + (ViewState("CurrentPageIndex") * intPageSize))         'get one process row
                '#######
                'define a new row of memory to write xml data

                objRowData = dtGridData.NewRow
                '##########
                objRowData("para") = "wiId=" + objListRow.Attributes("id").Value + "&rcId=" + objListRow.Attributes("rcId").Value + "&wiNo=" + objListRow.Attributes("no").Value + "&repref=" + objListRow.Attributes("rtId").Value + "&aepUrl=" + aepUrl

                ' Each child element's name is used as the column name, so it must be one of the
                ' six columns defined above. An unknown name throws and is handled by the general
                ' Catch.
                intLen = objListRow.ChildNodes.Count        'length of xmlNode
                For intCol = 0 To intLen - 1
                    objxn = objListRow.ChildNodes.Item(intCol)   'xml Node (text,longTime,shortTime)
                    objRowData(objxn.Name) = objxn.InnerText 'assign the text to the memory row
                Next
                'attach the row to the DataTable
                dtGridData.Rows.Add(objRowData)
            Next
            ' Only the current page's rows are in the table, so the sort orders rows within that
            ' page.
            dvGridData = New DataView(dtGridData)
            dvGridData.Sort = txtSortField.Value
            With dbGrid
                ' The link text uses resource "00046". The headers use keys built by zero-padding
                ' 47 to 52, for example Right("0000047", 5) = "00047".
                CType(.Columns(0), HyperLinkColumn).Text = mRm.GetString("00046")
                For i = 0 To 5
                    .Columns(i).HeaderText = mRm.GetString(Right("00000" & (47 + i).ToString(), 5))
                Next
                ' Color.FromName turns the configured colour name into the header background.
                .HeaderStyle.BackColor = Color.FromName(Application("thBgColor"))
                .DataSource = dvGridData
                ' The data source already holds just one page, because the slicing is done by hand
                ' above.
                .PageSize = intPageSize '#####
                .DataBind()
                If .AllowSorting Then
                    setGridHeaderText(dbGrid, txtSortField.Value)
                End If
            End With
            '###### 
        Catch objXmlException As XmlException
            ' After an error the page state is reset to a single empty page, so ShowButton below
            ' still sees consistent values.
            errDebug(Me, objXmlException.LineNumber, objXmlException.Message, True)
            lblRecordNum.Text = 0
            ViewState("PageCount") = 1
            ViewState("CurrentPageIndex") = 0
        Catch objException As Exception
            ' Any other failure, such as a missing attribute or an unknown element name, is
            ' reported with code -3001 and the same reset.
            errDebug(Me, -3001, objException.Message, True)
            lblRecordNum.Text = 0
            ViewState("PageCount") = 1
            ViewState("CurrentPageIndex") = 0
        End Try
        '######
        ShowButton()
    End Sub

    'NOTE: The following procedure is required by the Web Form Designer
    'DO NOT MODIFY IT WITH THE CODE EDITOR. 
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

End Class
End Namespace

' Lets a user save a report case for a template whose id arrives in the query string. On the first
' request, setInterface loads the template into moTmp and fills the page from it: the template
' name, the department list, the index options built from the template's tables, and the
' time-period controls chosen by the template's cycle. For a workflow item it also fills the
' next-task grid. Query values are kept in ViewState across postbacks. The computed period values
' are copied into hidden inputs, and btnSave_Click later reads timeInfo from them. Saving builds a
' case XML, passes it to repAgent.saveCase, and answers with client VBScript that shows a message
' and navigates.
Imports System.Xml
Imports System.Resources
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Namespace Appfunc
Public Class save
    Inherits System.Web.UI.Page

#Region "Web 窗体设计器生成的代码 "
    Protected WithEvents PanelGen As System.Web.UI.WebControls.Panel
    Protected WithEvents PanelIndex As System.Web.UI.WebControls.Panel
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    Protected WithEvents cboRtId As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtUserName As System.Web.UI.WebControls.TextBox
    Protected WithEvents cboDept As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Label2 As System.Web.UI.WebControls.Label
    Protected WithEvents optIndex As System.Web.UI.WebControls.RadioButton
    Protected WithEvents RadioButton1 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents RadioButton2 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents txtIndex As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtIndexDefault As System.Web.UI.WebControls.TextBox
    Protected WithEvents chkListIndex As System.Web.UI.WebControls.CheckBoxList
    Protected WithEvents Label3 As System.Web.UI.WebControls.Label
    Protected WithEvents Dropdownlist1 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents btnSave As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnBack As System.Web.UI.WebControls.LinkButton
    Protected WithEvents txtStartDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtEndDate As System.Web.UI.WebControls.TextBox
    Protected WithEvents PanelTime As System.Web.UI.WebControls.Panel
    Protected WithEvents Panel0 As System.Web.UI.WebControls.Panel
    Protected WithEvents Panel1 As System.Web.UI.WebControls.Panel
    Protected WithEvents Panel2 As System.Web.UI.WebControls.Panel
    Protected WithEvents Panel3 As System.Web.UI.WebControls.Panel
    Protected WithEvents Panel4 As System.Web.UI.WebControls.Panel
    Protected WithEvents Panel5 As System.Web.UI.WebControls.Panel
    Protected WithEvents cboHy As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtYy2 As System.Web.UI.WebControls.TextBox
    Protected WithEvents cboMmExt As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtWbegin As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtWend As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtYy4 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtDd As System.Web.UI.WebControls.TextBox
    Protected WithEvents cboWs As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtTimeDesc As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtYy As System.Web.UI.WebControls.TextBox
    Protected WithEvents cboQq As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboMM As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtYy0 As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtYy1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents cboMM2 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboMM4 As System.Web.UI.WebControls.DropDownList
    Protected WithEvents optIndex0 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents optIndex1 As System.Web.UI.WebControls.RadioButton
    Protected WithEvents optIndex2 As System.Web.UI.WebControls.RadioButton
    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '不要删除或移动它。
    Protected WithEvents GridlvFld As System.Web.UI.WebControls.DataGrid
    Protected WithEvents GridUser As System.Web.UI.WebControls.DataGrid
    Protected WithEvents hidCycle As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidMonthBegin As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidAcctDay As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidYy As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidHy As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidQq As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidMm As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidHm As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidTd As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidWw As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidDd As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidWs As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidMsTimeInfo As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidMsTimeDesc As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidMbHasNextTask As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents btnLeave As System.Web.UI.WebControls.LinkButton
    Protected WithEvents hidNotOut As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents PanelWf As System.Web.UI.WebControls.Panel

    '注意: 以下方法声明是 Web 窗体设计器所必需的。
    '可以使用 Web 窗体设计器修改它。  
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

#End Region

#Region "页面级变量"
    ''' <summary>
    ''' Template loaded by cboBandList("cboRtId") through GetOne. setTmpIndex, initTime and
    ''' timeScope all read it afterwards, so it must be loaded before they run. It is connected only
    ''' on the first request.
    ''' </summary>
    Dim moTmp As New ESSvr.Template
    Dim moDepts As New ESSa.Departments
    ''' <summary>
    ''' miIndexType and msIndexFlds are filled by reference through moTmp.GetIndexFlag in
    ''' setTmpIndex.
    ''' </summary>
    Dim msIndexFlds As String = ""
    Dim miIndexType As Integer
    ''' <summary>
    ''' Set by TimeCombiner in timeScope for a new case, or from the stored case in GetRcInfo, and
    ''' read by dftIndex.
    ''' </summary>
    Dim msTimeDesc As String = ""
    Dim msTimeInfo As String = ""
    ''' <summary>
    ''' Taken from Application("RM") in Page_Init. Every resource string lookup on the page goes
    ''' through it.
    ''' </summary>
    Public mRm As ResourceManager

    '日期变量
    Dim yy As Integer   '年
    Dim hy As Integer   '半年
    Dim qq As Integer   '季
    Dim mm As Integer   '月
    Dim hm As Integer   '半月
    Dim td As Integer   '旬
    ''' <summary>
    ''' These period parts are set only by NewRcInfo and are not persisted, so on a postback they
    ''' hold their default values.
    ''' </summary>
    Dim ww As Date      '周（周一）
    Dim dd As Integer   '日
    ''' <summary>
    ''' Shift index 0 to 2, used directly as the selected index of cboWs.
    ''' </summary>
    Dim ws As Integer   '时段

#End Region

#Region "事件"
    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求该调用。
        '不要使用代码编辑器修改它。
        InitializeComponent()

        ' When the resources are missing, errDebug reports it, and Page_Load then skips DataBind.
        mRm = Application("RM")
        If mRm Is Nothing Then errWindow.errDebug(Me, "-32", "Localized resources were not available." & _
        "<p>Please contact the administrator.")

    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        Dim iCnt As Integer

        If Not IsPostBack Then
            ' Page.DataBind evaluates the page's binding expressions. It runs only on the first
            ' request and only when mRm is present.
            If Not (mRm Is Nothing) Then Page.DataBind()

            ' The query values go into ViewState so that the postback handlers for save, back and
            ' leave read them from there.
            ViewState("repref") = Request.QueryString("repref")
            ViewState("rcId") = Request.QueryString("rcId")
            ViewState("wiId") = Request.QueryString("wiId")
            ViewState("wiNo") = Request.QueryString("wiNo")
            If Not Request.QueryString("aepUrl") Is Nothing Then _
                    ViewState("aepUrl") = Request.QueryString("aepUrl")

            ' Both objects are connected only here, on the first request. On a postback
            ' btnSave_Click reconnects moDepts itself and does not use moTmp.
            moTmp.Connect(Session("ServerName"), Session("DBName"))
            moDepts.Connect(Session("ServerName"), Session("DBName"))

            setInterface()
        End If

        '添加客户端事件处理
        For iCnt = 0 To 4
            ' Index 3 is skipped because the page declares no txtYy3 control. The week panel uses
            ' txtWbegin and txtWend instead, and a missing control would make the CType call fail.
            If Not iCnt = 3 Then
                CType(FindControl("txtYy" & iCnt.ToString), TextBox).Attributes.Add("language", "vbscript")
                CType(FindControl("txtYy" & iCnt.ToString), TextBox).Attributes.Add( _
                        "onchange", "txtYyupd(" & iCnt.ToString & ")")
            End If
        Next

        CType(FindControl("cboMm2"), DropDownList).Attributes.Add("language", "vbscript")
        CType(FindControl("cboMm2"), DropDownList).Attributes.Add( _
                "onchange", "cboMmUpd(2)")

        CType(FindControl("cboMm4"), DropDownList).Attributes.Add("language", "vbscript")
        CType(FindControl("cboMm4"), DropDownList).Attributes.Add( _
                "onchange", "cboMmUpd(4)")

        For iCnt = 0 To 2
            CType(FindControl("optIndex" & iCnt.ToString), RadioButton).Attributes.Add("language", "vbscript")
            CType(FindControl("optIndex" & iCnt.ToString), RadioButton).Attributes.Add( _
                    "onclick", "optIndexClk(" & iCnt.ToString & ")")
        Next

        ' Sets hidNotOut to 1 and returns validInput()'s result, so a false result from the client
        ' check cancels the postback.
        btnSave.Attributes.Add("onclick", "javascript:document.all(""hidNotOut"").value=1;return validInput();")
        btnBack.Attributes.Add("onclick", "hidNotOut.value=1")
    End Sub

#End Region

#Region " FormInit "
    ''' <summary>
    ''' Fills a drop-down list chosen by its ID. Any ID other than the three handled ones is
    ''' reported through errDebug with code -3000. val and text are passed straight through to
    ''' setCboByXML.
    ''' </summary>
    Public Sub cboBandList(ByRef cbo As DropDownList, Optional ByVal val As String = "", Optional ByVal text As String = "")
        Dim sCboXML As String = ""
        Dim moAgent As ESAgent.repAgent

        Select Case cbo.ID
            Case "cboRtId"
                ' Besides giving the name for the list, this GetOne call is what loads moTmp for
                ' the rest of setInterface.
                If Not moTmp.GetOne(esById, ViewState("repref")) Then
                    sCboXML = " " & mRm.GetString("00061")
                    ' Subtracting vbObjectError turns the COM error number into the
                    ' component's own code, for example &H80040005 gives 5.
                    errWindow.errDebug(Me, CStr(moTmp.ErrNumber - vbObjectError), moTmp.ErrDescription)
                Else
                    sCboXML = moTmp.Name
                End If

                ' The template combo only ever holds a single item: either the template name or a
                ' resource placeholder when loading fails.
                cbo.Items.Clear()
                cbo.Items.Add(sCboXML)

            Case "cboDept"
                moAgent = New ESAgent.repAgent
                moAgent.Connect(Session("ServerName"), Session("DBName"))
                sCboXML = moAgent.GetDepts()
                If sCboXML = "" Then
                    errWindow.errDebug(Me, CStr(moAgent.errNumber - vbObjectError), moAgent.ErrDescription)
                End If

                ' Departments use the "name" field with no separator. cboUser below joins
                ' "id,name" with " : ".
                ESWeb.inc.pubfunc.setCboByXML(cbo, sCboXML, "", "name", val, text)

            ' Reached from GridUser_ItemDataBound, once for each next-task row.
            Case "cboUser"
                Dim oAgent As ESAgent.repAgent = New ESAgent.repAgent
                Dim sUserXML As String

                oAgent.Connect(Session("ServerName"), Session("DBName"))
                sUserXML = oAgent.GetUsers()
                If sUserXML = "" Then
                    errWindow.errDebug(Me, CStr(oAgent.errNumber - vbObjectError), oAgent.ErrDescription)
                End If

                ESWeb.inc.pubfunc.setCboByXML(cbo, sUserXML, " : ", "id,name", val, text)

            Case Else
                errWindow.errDebug(Me, "-3000", publicCls.rmFunc(mRm.GetString("00108"), cbo.ID))
        End Select


    End Sub

    ''' <summary>
    ''' Builds the first-request view. The order matters: cboRtId loads the template, the index and
    ''' time setup read that template, and dftIndex needs both combos filled before it runs.
    ''' </summary>
    Public Sub setInterface()

        cboBandList(cboRtId)

        setTmpIndex()

        cboBandList(cboDept, Session("deptName"))

        ' An empty or missing rcId means a new case, which gets default period values. Otherwise
        ' the stored case is loaded.
        If ViewState("rcId") Is Nothing Or ViewState("rcId") = "" Then
            NewRcInfo()
        Else
            GetRcInfo()
        End If

        ' Called again here because GetRcInfo does not call dftIndex itself.
        dftIndex()

        ' Without a work item id the workflow panel is hidden and no next-task data is fetched.
        If ViewState("wiId") = "" Or ViewState("wiId") Is Nothing Then
            PanelWf.Visible = False

        Else
            '若处于工作流中，不允许修改任务设定部分
            If ViewState("wiNo") > "0" Then
                ' Within a workflow, a work item number above "0" locks the general settings and
                ' hides the index choice.
                publicCls.setPanelDisabled(PanelGen)
                PanelIndex.Visible = False
            End If

            Dim oItem As New ESWorkFlow.workItem
            Dim sTaskXML As String
            Dim oTaskXML As XmlDocument
            Dim XmlElt As XmlElement

            oItem.Connect(Session("ServerName"), Session("DBName"))
            sTaskXML = oItem.getNextTask(ViewState("wiId"))
            If sTaskXML = "" Then
                errWindow.errDebug(Me, CStr(oItem.ErrNumber), oItem.ErrDescription)
                Exit Sub
            End If

            oTaskXML = New XmlDocument
            Try
                oTaskXML.LoadXml(sTaskXML)
            Catch e As XmlException
                errWindow.errDebug(Me, e.LinePosition.ToString(), e.Message)
            End Try

            ' Each child element of the returned root becomes one grid row. Its "name" attribute
            ' goes into column fld0, and fld1 stays empty.
            XmlElt = oTaskXML.DocumentElement
            Dim iFldCnt As Integer = XmlElt.ChildNodes.Count

            If iFldCnt = 0 Then
                PanelWf.Visible = False
            Else
                Dim oDt As DataTable = New DataTable
                Dim iCol, iRow As Integer
                Dim oDc As DataColumn

                For iCol = 0 To 1
                    oDc = New DataColumn("fld" & iCol.ToString)
                    oDt.Columns.Add(oDc)
                Next

                Dim xNode As XmlNode
                Dim oRow As DataRow

                iFldCnt = XmlElt.ChildNodes.Count
                For iRow = 0 To iFldCnt - 1
                    oRow = oDt.NewRow()
                    xNode = XmlElt.ChildNodes.Item(iRow)
                    oRow(0) = xNode.Attributes("name").Value
                    oDt.Rows.Add(oRow)
                Next

                With GridUser
                    .Columns(0).HeaderText = mRm.GetString("00048") '"步骤"
                    .Columns(1).HeaderText = mRm.GetString("00149") '"处理人"
                    .HeaderStyle.BackColor = System.Drawing.Color.FromName(Application("thBgColor"))
                    .DataSource = oDt
                    ' DataBind raises ItemDataBound once per row, and that handler fills each
                    ' row's user combo.
                    .DataBind()
                End With

                ' Tells btnSave_Click that GridUser holds tasks whose chosen users must be sent.
                hidMbHasNextTask.Value = 1

            End If
        End If

    End Sub

    ''' <summary>
    ''' Reads the template's stored index type and fills GridlvFld with one row per field of each
    ''' style-0 table, giving its index flag, table name, field name and field id.
    ''' </summary>
    Public Sub setTmpIndex()
        If Not moTmp.GetIndexFlag(miIndexType, msIndexFlds) Then
            errWindow.errDebug(Me, CStr(moTmp.ErrNumber - vbObjectError), moTmp.ErrDescription)
            Exit Sub
        End If

        ' Types 0, 1 and 2 check optIndex0, optIndex1 or optIndex2. The free-text box is enabled
        ' only for type 1 and the field grid only for type 2. A negative type leaves the radios as
        ' they are.
        If miIndexType >= 0 Then
            CType(PanelIndex.FindControl("optIndex" & CStr(miIndexType)), RadioButton).Checked = True
            txtIndex.Enabled = (miIndexType = 1)
            GridlvFld.Enabled = (miIndexType = 2)
        End If

        Dim oTables As ESData.ESTables
        Dim oTable As ESData.ESTable

        oTables = moTmp.GetTables("", 1, -1)
        If oTables Is Nothing Then
            errWindow.errDebug(Me, CStr(moTmp.ErrNumber - vbObjectError), moTmp.ErrDescription)
            Exit Sub
        End If

        Dim iTableCnt As Integer = oTables.Count
        Dim iFldCnt As Integer
        Dim iTmp As Integer
        Dim oDc As DataColumn

        ' With no tables there is nothing to choose fields from, so the field option is unchecked
        ' and disabled, and the grid is left unbound.
        If iTableCnt = 0 Then
            CType(PanelIndex.FindControl("optIndex2"), RadioButton).Checked = False
            CType(PanelIndex.FindControl("optIndex2"), RadioButton).Enabled = False
            Exit Sub
        End If

        Dim oDt As DataTable = New DataTable
        Dim iCol, iRow As Integer

        For iCol = 0 To 3
            oDc = New DataColumn("fld" & iCol.ToString)
            oDt.Columns.Add(oDc)
        Next

        Dim oRow As DataRow
        ' Tables and fields are read with 1-based indices, from 1 to Count.
        For iTmp = 1 To iTableCnt
            oTable = oTables.Item(iTmp)
            If oTable.style = 0 Then
                iFldCnt = oTable.Fields.Count
                For iRow = 1 To iFldCnt
                    oRow = oDt.NewRow()
                    With oRow
                        .Item(0) = oTable.Fields.Item(iRow).isIndex
                        .Item(1) = oTable.Name
                        .Item(2) = oTable.Fields.Item(iRow).FldName
                        .Item(3) = oTable.Fields.Item(iRow).fldId
                    End With
                    oDt.Rows.Add(oRow)
                Next
            End If
        Next

        With GridlvFld
            .Columns(1).HeaderText = mRm.GetString("00150") '"表名"
            .Columns(2).HeaderText = mRm.GetString("00151") '"字段名"
            .HeaderStyle.BackColor = System.Drawing.Color.FromName(Application("thBgColor"))
            .DataSource = oDt
            .DataBind()
        End With

    End Sub

    ''' <summary>
    ''' Loads an existing case by rcId and shows its stored dates, filler, department and time
    ''' description. The time panel is left visible but disabled.
    ''' </summary>
    Public Sub GetRcInfo()
        Dim oRepCase As New ESSvr.RepCase

        If Not oRepCase.Connect(Session("ServerName"), Session("DBName")) Then
            errWindow.errDebug(Me, CStr(oRepCase.ErrNumber - vbObjectError), oRepCase.ErrDescription)
            Exit Sub
        End If

        If Not oRepCase.GetOne(esById, ViewState("rcId")) Then
            errWindow.errDebug(Me, CStr(oRepCase.ErrNumber - vbObjectError), oRepCase.ErrDescription)
            Exit Sub
        End If

        txtStartDate.Text = CDate(oRepCase.StartTime).ToShortDateString()
        txtEndDate.Text = CDate(oRepCase.EndTime).ToShortDateString()
        txtUserName.Text = oRepCase.filler

        Dim i, c As Integer
        moDepts.GetAll()
        c = moDepts.Count()
        ' Relies on cboDept listing departments in the same order as moDepts, since the 1-based
        ' position i becomes list index i - 1. btnSave_Click relies on the same order in reverse.
        For i = 1 To c
            If CType(moDepts.Item(i), ESSa.Department).Name = oRepCase.fillDept Then
                cboDept.SelectedIndex = i - 1
                Exit For
            End If
        Next

        ' A time description that parses as a date is shown in short-date form. Any other text is
        ' kept as it is.
        txtTimeDesc.Text = If(IsDate(oRepCase.timeDesc), CDate(oRepCase.timeDesc).ToShortDateString, oRepCase.timeDesc)
        Me.msTimeDesc = If(IsDate(oRepCase.timeDesc), CDate(oRepCase.timeDesc).ToShortDateString, oRepCase.timeDesc)
        Panel5.Visible = True
        publicCls.setPanelDisabled(Panel5)

    End Sub

    ''' <summary>
    ''' Defaults a new case to the current user and to the period containing today, then lets
    ''' initTime show the controls for the template's cycle.
    ''' </summary>
    Public Sub NewRcInfo()
        txtUserName.Text = Session("UserName")

        '初始化日期
        Me.yy = Today.Year
        Me.qq = DatePart(DateInterval.Quarter, Today())
        Me.mm = Today.Month
        ' Months 1 to 6 give half-year 1 and months 7 to 12 give half-year 2.
        If Me.mm <= 6 Then
            Me.hy = 1
        Else
            Me.hy = 2
        End If
        Me.dd = Today.Day
        ' Half-month from the day, for example day 15 gives 1 and days 16 to 31 give 2.
        Me.hm = Math.Min((Me.dd - 1) \ 15 + 1, 2)
        ' Ten-day period from the day, for example day 11 gives 2 and days 21 to 31 give 3.
        Me.td = Math.Min((Me.dd - 1) \ 10 + 1, 3)
        ' Integer division of the hour by 8 gives 0 for hours 0 to 7, 1 for hours 8 to 15 and 2
        ' for hours 16 to 23. For example, 14:00 gives 1.
        Me.ws = Now.Hour() \ 8
        Me.ww = ESWeb.inc.pubfunc.getMonday(Today)

        initTime()
    End Sub

    ''' <summary>
    ''' Hides all six period panels, then shows and fills only the one that matches moTmp.cycle.
    ''' Each combo's selected index is the period value minus one, so for example month 4 selects
    ''' index 3.
    ''' </summary>
    Public Sub initTime()
        Dim iCnt As Integer
        For iCnt = 0 To 5
            PanelIndex.FindControl("panel" & CStr(iCnt)).Visible = False
        Next

        Dim oListItem As System.Web.UI.WebControls.ListItem

        Select Case moTmp.cycle
            ' With no cycle no panel is shown, and the start and end dates stay editable below.
            Case ESSvr.frequency.rpNone

            Case ESSvr.frequency.rpYear '1:按年

                Panel0.Visible = True
                txtYy0.Text = Me.yy

            Case ESSvr.frequency.rpHalfYear '2:按半年

                Panel0.Visible = True
                txtYy0.Text = Today.Year.ToString
                cboHy.Visible = True
                oListItem = New System.Web.UI.WebControls.ListItem(mRm.GetString("00130"), 1)
                cboHy.Items.Add(oListItem)
                oListItem = New System.Web.UI.WebControls.ListItem(mRm.GetString("00131"), 2)
                cboHy.Items.Add(oListItem)
                cboHy.SelectedIndex = Me.hy - 1

            Case ESSvr.frequency.rpSeason  '3:按季

                Panel1.Visible = True
                txtYy1.Text = Me.yy
                oListItem = New System.Web.UI.WebControls.ListItem(mRm.GetString("00132"), 1)
                cboQq.Items.Add(oListItem)
                oListItem = New System.Web.UI.WebControls.ListItem(mRm.GetString("00133"), 2)
                cboQq.Items.Add(oListItem)
                oListItem = New System.Web.UI.WebControls.ListItem(mRm.GetString("00134"), 3)
                cboQq.Items.Add(oListItem)
                oListItem = New System.Web.UI.WebControls.ListItem(mRm.GetString("00135"), 4)
                cboQq.Items.Add(oListItem)
                cboQq.SelectedIndex = Me.qq - 1

            Case ESSvr.frequency.rpMonth  '4:按月

                Panel2.Visible = True
                txtYy2.Text = Me.yy
                For iCnt = 1 To 12
                    oListItem = New System.Web.UI.WebControls.ListItem(iCnt & mRm.GetString("00136"), iCnt)
                    cboMM2.Items.Add(oListItem)
                Next
                cboMM2.SelectedIndex = Me.mm - 1

            Case ESSvr.frequency.rpSemimonth '5:按半月

                Panel2.Visible = True
                txtYy2.Text = Me.yy
                For iCnt = 1 To 12
                    oListItem = New System.Web.UI.WebControls.ListItem(iCnt & mRm.GetString("00136"), iCnt)
                    cboMM2.Items.Add(oListItem)
                Next
                cboMM2.SelectedIndex = Me.mm - 1
                cboMmExt.Visible = True
                oListItem = New System.Web.UI.WebControls.ListItem(mRm.GetString("00137"), 1)
                cboMmExt.Items.Add(oListItem)
                oListItem = New System.Web.UI.WebControls.ListItem(mRm.GetString("00138"), 2)
                cboMmExt.Items.Add(oListItem)
                cboMmExt.SelectedIndex = Me.hm - 1

            Case ESSvr.frequency.rpTenDay '6:按旬

                Panel2.Visible = True
                txtYy2.Text = Me.yy
                For iCnt = 1 To 12
                    oListItem = New System.Web.UI.WebControls.ListItem(iCnt & mRm.GetString("00136"), iCnt)
                    cboMM2.Items.Add(oListItem)
                Next
                cboMM2.SelectedIndex = Me.mm - 1
                cboMmExt.Visible = True
                oListItem = New System.Web.UI.WebControls.ListItem(mRm.GetString("00139"), 1)
                cboMmExt.Items.Add(oListItem)
                oListItem = New System.Web.UI.WebControls.ListItem(mRm.GetString("00140"), 2)
                cboMmExt.Items.Add(oListItem)
                oListItem = New System.Web.UI.WebControls.ListItem(mRm.GetString("00141"), 3)
                cboMmExt.Items.Add(oListItem)
                cboMmExt.SelectedIndex = Me.td - 1

            Case ESSvr.frequency.rpWeek  '7:按周

                Panel3.Visible = True
                txtWbegin.Text = Me.ww
                ' The week ends six days after its Monday, so the range runs from Monday to
                ' Sunday.
                txtWend.Text = DateAdd("d", 6, CDate(txtWbegin.Text))

            Case ESSvr.frequency.rpDay    '8:按日

                Panel4.Visible = True
                txtYy4.Text = Me.yy
                For iCnt = 1 To 12
                    oListItem = New System.Web.UI.WebControls.ListItem(iCnt & mRm.GetString("00136"), iCnt)
                    cboMM4.Items.Add(oListItem)
                Next

                cboMM4.SelectedIndex = Me.mm - 1
                txtDd.Text = Me.dd

            Case ESSvr.frequency.rpSection '9:按时段

                Panel4.Visible = True
                txtYy4.Text = Me.yy
                For iCnt = 1 To 12
                    oListItem = New System.Web.UI.WebControls.ListItem(iCnt & mRm.GetString("00136"), iCnt)
                    cboMM4.Items.Add(oListItem)
                Next

                cboMM4.SelectedIndex = Me.mm - 1
                txtDd.Text = Me.dd
                cboWs.Visible = True
                oListItem = New System.Web.UI.WebControls.ListItem(mRm.GetString("00142"), 1)
                cboWs.Items.Add(oListItem)
                oListItem = New System.Web.UI.WebControls.ListItem(mRm.GetString("00143"), 1)
                cboWs.Items.Add(oListItem)
                oListItem = New System.Web.UI.WebControls.ListItem(mRm.GetString("00144"), 1)
                cboWs.Items.Add(oListItem)
                ' ws is already zero-based, so it is used as the index without subtracting one.
                cboWs.SelectedIndex = Me.ws

        End Select

        ' Only cyclic templates get computed dates and hidden values. Without a cycle, both dates
        ' default to today and msTimeDesc stays empty.
        If Not moTmp.cycle = ESSvr.frequency.rpNone Then
            timeScope()
        Else
            txtStartDate.Enabled = True
            txtEndDate.Enabled = True
            txtStartDate.Text = Today.ToShortDateString
            txtEndDate.Text = Today.ToShortDateString
        End If

    End Sub

    ''' <summary>
    ''' Passes the cycle, month start, accounting day and period parts to TimeCombiner. It gets back
    ''' the start and end strings plus the time info and description through its reference
    ''' parameters, then mirrors every input and output into hidden fields for the client handlers
    ''' and for the save postback.
    ''' </summary>
    Public Sub timeScope()
        Dim et As String
        Dim st As String

        Try
            ESWeb.inc.pubfunc.TimeCombiner(mRm, moTmp.cycle, _
                        moTmp.monthBegin, Session("AcctDay"), _
                        Me.yy, _
                        Me.hy, _
                        Me.qq, _
                        Me.mm, _
                        Me.hm, _
                        Me.td, _
                        Me.ww, _
                        Me.dd, _
                        Me.ws, _
                        st, _
                        et, _
                        Me.msTimeInfo, _
                        Me.msTimeDesc)

            hidCycle.Value = moTmp.cycle
            hidMonthBegin.Value = moTmp.monthBegin
            hidAcctDay.Value = Application("AcctDay")
            hidYy.Value = Me.yy
            hidHy.Value = Me.hy
            hidQq.Value = Me.qq
            hidMm.Value = Me.mm
            hidHm.Value = Me.hm
            hidTd.Value = Me.td
            hidWw.Value = Me.ww
            hidDd.Value = Me.dd
            hidWs.Value = Me.ws

            hidMsTimeInfo.Value = Me.msTimeInfo
            hidMsTimeDesc.Value = Me.msTimeDesc

        Catch ex As Exception
            ' On failure st and et are still unset, so the date boxes below end up empty.
            errWindow.errDebug(Me, "-1", mRm.GetString("00145") & ex.Message)
        End Try

        txtStartDate.Text = st
        txtEndDate.Text = et
        ' Refreshes the default index text so that it includes the newly computed msTimeDesc.
        dftIndex()
    End Sub

    ''' <summary>
    ''' The default index joins the template name, time description, department and user name with
    ''' commas, for example "T,D,Dept,User". It needs both combos to have a selected item.
    ''' </summary>
    Public Sub dftIndex()
        txtIndexDefault.Text = cboRtId.SelectedItem.Text & "," & _
                                Me.msTimeDesc & "," & _
                                cboDept.SelectedItem.Text & "," & _
                                txtUserName.Text
    End Sub

#End Region

    ''' <summary>
    ''' Builds a case element with rtId, wiId and rcId attributes and the children filler, deptId,
    ''' timeInfo, index (with a type attribute) and nextUser (holding task entries). It sends the
    ''' element's OuterXml, with the session's XML and charts, to saveCase.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Dim oXmlDoc As New XmlDocument
        Dim oCase As XmlElement
        Dim oElt As XmlElement

        Dim moAgent As ESAgent.repAgent

        oCase = oXmlDoc.CreateElement("case")
        oCase.SetAttribute("rtId", ViewState("repref"))
        oCase.SetAttribute("wiId", ViewState("wiId"))
        oCase.SetAttribute("rcId", ViewState("rcId"))

        oElt = oXmlDoc.CreateElement("filler")
        oElt.InnerText = Session("UserId")
        oCase.AppendChild(oElt)

        '部门，从moDepts的记录取id
        oElt = oXmlDoc.CreateElement("deptId")
        ' A new page instance serves each postback, and Page_Load connects moDepts only on the
        ' first request, so it is connected again here.
        moDepts.Connect(Session("ServerName"), Session("DBName"))
        If Not moDepts.GetAll() Then
            errWindow.errDebug(Me, CStr(moDepts.errNumber - vbObjectError), _
            moDepts.ErrDescription)
            Exit Sub
        End If
        ' The selected list index plus one is the 1-based position in moDepts, which works only
        ' while both keep the same order.
        oElt.InnerText = CType(moDepts.Item(cboDept.SelectedIndex + 1), ESSa.Department).Id
        oCase.AppendChild(oElt)

        oElt = oXmlDoc.CreateElement("timeInfo")
        ' timeInfo comes from the posted hidden field, because the period values computed on the
        ' first request are not otherwise kept.
        oElt.InnerText = hidMsTimeInfo.Value
        oCase.AppendChild(oElt)


        '任务指定
        oElt = oXmlDoc.CreateElement("index")
        Dim i, c, iType As Integer
        Dim sIndexFlds As String
        ' When no radio is checked, iType keeps its default of 0 and the default index text is
        ' used.
        For i = 0 To 2
            If CType(PanelIndex.FindControl("optIndex" & i.ToString), RadioButton).Checked Then
                iType = i
                Exit For
            End If
        Next
        oElt.SetAttribute("type", iType)
        oCase.AppendChild(oElt)

        If iType = 0 Then
            sIndexFlds = txtIndexDefault.Text
        ElseIf iType = 1 Then
            sIndexFlds = txtIndex.Text
        Else
            ' For type 2, the ids of the checked rows are joined with commas, for example "5,9".
            ' With nothing checked the element's text stays empty.
            c = GridlvFld.Items.Count
            For i = 0 To c - 1
                If CType(GridlvFld.Items(i).FindControl("C"), HtmlInputCheckBox).Checked Then
                    If sIndexFlds = "" Then
                        sIndexFlds = CType(GridlvFld.Items(i).FindControl("lblFldId"), Label).Text
                    Else
                        sIndexFlds = sIndexFlds & "," & CType(GridlvFld.Items(i).FindControl("lblFldId"), Label).Text
                    End If
                End If
            Next
        End If
        ' The index element was appended earlier, so setting its text now still changes the
        ' document.
        oElt.InnerText = sIndexFlds

        '下一步处理人
        oElt = oXmlDoc.CreateElement("nextUser")
        oCase.AppendChild(oElt)

        Dim oChild As XmlElement
        ' Tasks are sent only inside a workflow and only when setInterface found a next task. Each
        ' task carries its name and the user chosen in its combo.
        If Not ViewState("wiId") = "" And hidMbHasNextTask.Value = "1" Then
            c = GridUser.Items.Count
            For i = 0 To c - 1
                oChild = oXmlDoc.CreateElement("task")
                oChild.SetAttribute("name", CType(GridUser.Items(i).FindControl("lblName"), Label).Text)
                oChild.SetAttribute("userId", CType(GridUser.Items(i).FindControl("cboUser"), DropDownList).SelectedItem.Value)
                oElt.AppendChild(oChild)
            Next
        End If


        moAgent = New ESAgent.repAgent
        moAgent.Connect(Session("ServerName"), Session("DBName"))
        ' An empty return from saveCase counts as failure.
        If moAgent.saveCase(oCase.OuterXml, Session("XML"), Session("charts")) = "" Then
            errWindow.errDebug(Me, CStr(moAgent.errNumber - vbObjectError), _
            moAgent.ErrDescription)
            Exit Sub
        Else

            Dim Str As String
            Str = "MsgBox space(5) & """ & mRm.GetString("00146") & """ & space(15), vbInformation+vbOKOnly,""" & _
                    mRm.GetString("00147") & """" + vbCr
            ' A return URL is used only when it passes isLocalUrl. Otherwise the user is asked a
            ' yes/no question: answer 6 (vbYes) reopens main.aspx for this template, and any other
            ' answer goes to the to-do list.
            If Not ViewState("aepUrl") = "" AndAlso isLocalUrl(ViewState("aepUrl")) Then
                ' Values placed inside the VBScript string literals are passed through
                ' escapeVbsString so they cannot end the literal or the line.
                Str = Str & "window.location.href=""" & escapeVbsString(ViewState("aepUrl")) & """" & vbCr
            Else
                Str = Str & "dim answer" & vbCrLf

                Str = Str & "answer=msgbox(""" & mRm.GetString("00148") & """,vbYesNo)" & vbCrLf
                Str = Str & "if answer=6 then " & vbCrLf
                Str = Str & "window.location.href=""main.aspx?repref=" & escapeVbsString(ViewState("repref"))
                If Not ViewState("rcId") = "" Then
                    ' ifBack and rcId are added only when editing an existing case.
                    Str = Str & "&rcId=" & escapeVbsString(ViewState("rcId")) & "&ifBack=1"
                End If
                Str = Str & """" & vbCr
                Str = Str & "else" & vbCrLf
                Str = Str & "window.location.href=""../main/todolist.aspx""" & vbCrLf
                Str = Str & "end if" & vbCrLf
            End If
            errWindow.innerScript(Me, Str, "vbscript", "showMsgClientScript")
        End If

    End Sub

    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
        ' Returns to main.aspx with ifBack=1, carrying the template id and case id from ViewState.
        Response.Redirect("main.aspx?repref=" & ViewState("repref") & "&ifBack=1&rcId=" & ViewState("rcId"))
    End Sub

    Private Sub GridUser_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles GridUser.ItemDataBound

        ' Header and footer items have no cboUser, so they are skipped and only data rows get a
        ' user list.
        If e.Item.FindControl("cboUser") Is Nothing Then
            Exit Sub
        End If
        cboBandList(CType(e.Item.FindControl("cboUser"), System.Web.UI.WebControls.DropDownList))

    End Sub

    Private Sub btnLeave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLeave.Click
        Dim oItem As New ESWorkFlow.workItem
        oItem.Connect(Session("ServerName"), Session("DBName"))

        ' Checks the work item in. On success nothing else happens and the page stays as it is.
        If Not oItem.checkIn(ViewState("wiId")) Then
            errWindow.errDebug(Me, CStr(oItem.ErrNumber - vbObjectError), oItem.ErrDescription)
            Exit Sub
        End If

    End Sub

    '客户端脚本字符串转义
    Private Function escapeVbsString(ByVal value As Object) As String
        ' Doubles each quote and drops CR and LF characters. For example, a"b becomes a""b.
        Return Replace(Replace(Replace(CStr(value), """", """"""), vbCr, ""), vbLf, "")
    End Function

    '跳转地址只允许本站的相对地址或同一主机的 http/https 地址
    Private Function isLocalUrl(ByVal value As Object) As Boolean
        ' Trimmed first, so leading spaces cannot hide a leading "//" or backslash pair.
        Dim sUrl As String = CStr(value).Trim()
        ' Any mix of two leading slashes or backslashes is refused, because it would name another
        ' host relative to the current scheme.
        If sUrl.StartsWith("//") Or sUrl.StartsWith("\\") Or sUrl.StartsWith("/\") Or sUrl.StartsWith("\/") Then Return False
        Dim iColon As Integer = sUrl.IndexOf(":")
        ' A value with no colon is treated as a relative path.
        If iColon < 0 Then Return True
        Dim iSep As Integer = sUrl.IndexOfAny(New Char() {"/"c, "?"c, "#"c})
        ' A '/', '?' or '#' before the first colon means the colon belongs to the path or query,
        ' so "main.aspx?t=1:2" counts as relative.
        If iSep >= 0 And iSep < iColon Then Return True
        Try
            Dim oUri As New Uri(sUrl)
            ' Any other value must parse as an absolute http or https URI whose host matches the
            ' current request host, ignoring case. A value such as "javascript:x" fails the scheme
            ' check, and a value that does not parse returns False.
            Return (oUri.Scheme = Uri.UriSchemeHttp Or oUri.Scheme = Uri.UriSchemeHttps) And _
                    String.Compare(oUri.Host, Request.Url.Host, True) = 0
        Catch ex As UriFormatException
            Return False
        End Try
    End Function
End Class
End Namespace

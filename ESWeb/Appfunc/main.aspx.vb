Option Strict Off
Option Explicit On 

Imports System.Xml
Imports System.Xml.XPath
Imports System.Web.UI

Imports ESSvr
Imports ESSa
Imports ESCalculator
Imports ESWorkFlow
Imports ESAgent

Namespace Appfunc
'**************************************************************************************
'* 程式說明：呈示正在處理的報表資料與流程 
'* 參考物件 : 無   
'**************************************************************************************
Public Class main
    Inherits System.Web.UI.Page

#Region " Web 表單設計器產生的程式碼 "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Runs after Load and after any postback handler (refresh, btnNewDelCR, btnAppFormula,
    ''' refreshChart), so the client formula script and the control values come from the XML as
    ''' those handlers left it. In read-only mode neither step runs, and controls keep the values
    ''' setFormByXML gave them.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' The flag is False on a first request unless [out](1) switched it to True; postbacks read
        ' the stored value back from ViewState.
        If Not ViewState("ifReadOnly") Then '非唯讀應賦值﹐客戶Fs狀況
            ' setClientFsByXML looks up controls inside the grids that Page_Load built, so it must
            ' run after setFormByXML. setValByXML then copies the current XML text into those same
            ' controls.
            If Not mFsRoot Is Nothing Then
                '報表計算公式在DOM之前定義(送往客戶端)
                setClientFsByXML(mFsRoot)
            End If
            '格式化賦值
            setValByXML(mBookRoot)
        End If


        ' The documents are parsed again from Session at the start of every request, so only
        ' Session carries the workbook and formulas between requests.
        mBookXml = Nothing
        mBookRoot = Nothing
        mFsXml = Nothing
        mFsRoot = Nothing
    End Sub
    '將此 API 呼叫讀取 Web 表單設計器所需的方法內容
    '不要使用程式碼編輯器修改這個內容。



    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '在此處放置使用者程式碼以初始化頁面
        'Put user code to initialize the page here
        InitializeComponent()

        ' Every localized string on the page comes from this application-wide ResourceManager;
        ' when it is absent, the error is reported and the save link keeps its markup text.
        mRm = Application("RM")

        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", _
                "Localized resources were not available.<p>" & _
                "Please contact the administrator.", _
                True)
        Else
            ' Non-breaking spaces on both sides widen the clickable text of the save link.
            btnSave.Text = _
                "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & _
                mRm.GetString("00095") & _
                "&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;"
        End If
    End Sub

#End Region
    '不縮排輸出﹐多行欄位(textarea)的內容纔不會帶入定位字元
    Protected Overrides Function CreateHtmlTextWriter(ByVal tw As System.IO.TextWriter) As HtmlTextWriter
        ' HtmlTextWriter writes its tab string once per nesting level, so an empty string makes
        ' every indent level add nothing to the output.
        Return New HtmlTextWriter(tw, "")
    End Function

    '**************************************************************************************
    '* 過程說明：呈示報表用PostBack法﹐以服務器控件
    '* 過程參數：
    '* 過程返回值:無
    '* 入口：用戶請求該頁面
    '* 出口：產生HTML
    '**************************************************************************************
    '欄位值是否需要加入千分位逗號號"
    Public miIfHasComma As Integer
    'Xml物件
    Private mBookXml As Xml.XmlDocument
    ''' <summary>
    ''' Document element of the workbook XML. Each child is a sheet whose position matches the
    ''' "Panel"/"Grid" number used by updByGrid, setCellValue, updNodeValue, isString and setFValue.
    ''' </summary>
    Private mBookRoot As System.Xml.XmlElement
    Private mFsXml As Xml.XmlDocument
    ''' <summary>
    ''' Document element of the formula XML. Each formula element has type ("0" is turned into
    ''' browser script, "1" is evaluated on the server), resultSheet, resultCell, action, a text
    ''' expression and paras/para children naming the sheet and cell of each operand.
    ''' </summary>
    Private mFsRoot As System.Xml.XmlElement
    Protected WithEvents PanelFomu As System.Web.UI.WebControls.Panel
    Protected WithEvents trSheets As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents PanelMain As System.Web.UI.WebControls.Panel
    Protected WithEvents btnSave As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnPrint As System.Web.UI.WebControls.LinkButton
    Protected WithEvents divFew As System.Web.UI.WebControls.Panel
    Protected WithEvents divMany As System.Web.UI.WebControls.Panel
    ''' <summary>
    ''' "0" shows divFew; any other value, including empty, shows divMany.
    ''' </summary>
    Protected WithEvents txtQryType As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Holds the selected sheet number as a string. It is posted back with the form, so it picks
    ''' the visible panel and the highlighted tab on every rebuild.
    ''' </summary>
    Protected WithEvents txtCurSheet As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents GridFomu As System.Web.UI.WebControls.DataGrid
    Protected WithEvents tdSave As System.Web.UI.HtmlControls.HtmlTableCell
    ''' <summary>
    ''' Set to 1 in the browser by the save link's onclick and reset to "0" on every load.
    ''' </summary>
    Protected WithEvents hidNotOut As System.Web.UI.HtmlControls.HtmlInputHidden
    '處理解析報表的空白列數
    Private mBlankRowNum As Integer
    '處理解析報表的空白行數
    Private mBlankColNum As Integer
    ''' <summary>
    ''' Public and assigned in Page_Init, before Load and any event handler reads a resource string
    ''' from it.
    ''' </summary>
    Public mRm As Resources.ResourceManager
    Private mbIfReadOnly As Boolean

    '公式容器/計算容器/依賴關係容器/Grid ID與客戶端ID映射關係容器
    Private mFSHash As New Collections.Hashtable
    ''' <summary>
    ''' Keyed by the client ID of an operand control. The value is one or more lines of the form
    ''' "call cal&lt;resultClientId&gt;", which becomes the body of that control's generated
    ''' _onchange sub.
    ''' </summary>
    Private mReHash As New Collections.Hashtable()
    ''' <summary>
    ''' Holds the "sheet!cell" keys of server-formula operands already wired in this request, so
    ''' each control gets only one change handler.
    ''' </summary>
    Private mServerFsHash As New Collections.Hashtable()
    ''' <summary>
    ''' Maps "sheet!cell" to "clientId|lowercase type name". setFClient fills it, and setParaClient
    ''' splits it back apart, so setFClient must run first.
    ''' </summary>
    Private mClientIdHash As New Collections.Hashtable()
    Protected WithEvents btnLeave As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnAppFormula As System.Web.UI.WebControls.LinkButton
    Protected WithEvents txtBook As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtFs As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCharts As System.Web.UI.WebControls.TextBox
    Protected WithEvents aSelect As System.Web.UI.HtmlControls.HtmlAnchor
    ''' <summary>
    ''' Shown only when updNodeValue finds invalid numeric or date input. Otherwise it is hidden.
    ''' </summary>
    Protected WithEvents lblErrDesc As System.Web.UI.WebControls.Label


    ''' <summary>
    ''' Runs on every request. The first request fetches the workbook from the repository agent into
    ''' Session. Each request then parses Session, rebuilds the dynamic grids and wires server
    ''' formulas. Dynamic controls and their handlers must exist again before postback events are
    ''' raised, or clicks and text changes on them would reach no handler.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A missing setting converts to 0. Only the value 1 turns on thousands separators here, in
        ' setCell, and in the save path.
        miIfHasComma = CType(System.Configuration.ConfigurationSettings.AppSettings("IfHasComma"), Integer)

        If Not IsPostBack Then
            ' The first request copies the query parameters into ViewState; later handlers,
            ' including the save redirect, read them from there.
            ViewState("repref") = Request.QueryString("repref")
            ViewState("rcId") = Request.QueryString("rcId")
            ViewState("wiId") = Request.QueryString("wiId")
            ViewState("wiNo") = ""
            ViewState("ifReadOnly") = False
            If Not Request.QueryString("aepUrl") Is Nothing Then
                ViewState("aepUrl") = Request.QueryString("aepUrl")
            End If

            '控制是否獲取報表﹐睦﹐流水登記
            'Request.QueryString("register")  來自登記對象  若是都不登記﹐則根本不通過parent發送到該頁


            If Request.QueryString("ifBack") <> "1" Then
                ' This block runs only when ifBack is not "1". With ifBack = "1", the workbook,
                ' formula and chart strings already in Session are reused without contacting the
                ' agent.
                Dim oRepAgent As ESAgent.repAgent
                Dim bResult As Boolean

                Dim strBookXml As String
                Dim strFormula As String
                Dim strCharts As String

                oRepAgent = New ESAgent.repAgentClass
                ' On a failed connect the error is reported, saving is disabled and the whole
                ' Page_Load ends, so no grids are built for this request.
                If Not oRepAgent.Connect(Session("ServerName"), Session("DBName")) Then
                    errWindow.errDebug(Me, oRepAgent.errNumber - vbObjectError, oRepAgent.ErrDescription, True)
                    Call Me.delBtnSave()
                    Exit Sub
                End If

                Try
                    ' A work item id takes precedence, then a case id; with neither, a new case is
                    ' created from repref. Each call fills the three ByRef strings with the
                    ' workbook, formula and chart XML.
                    If ViewState("wiId") <> "" Then
                        bResult = oRepAgent.openWorkItem( _
                            ViewState("wiId"), Session("UserId"), ViewState("ifReadOnly"), strBookXml, strFormula, strCharts)
                        If Not ViewState("ifReadOnly") Then
                            ' [out](0) returns True either when rules exist (it has already queued
                            ' a message-and-redirect script) or when the rule lookup fails. Either
                            ' way loading stops here.
                            If [out](0) Then Exit Sub
                        End If
                    ElseIf ViewState("rcId") <> "" Then
                        bResult = oRepAgent.openCase( _
                            ViewState("rcId"), Session("UserId"), ViewState("ifReadOnly"), strBookXml, strFormula, strCharts)
                        '如果為登記對象﹐先檢查是否已被他人登記
                        If Not ViewState("ifReadOnly") Then
                            ' With flag 1, existing rules switch the page to read-only and [out]
                            ' returns False, so the case still loads, just without editing.
                            If [out](1) Then Exit Sub
                        End If
                    Else
                        ' For a new case the rule check runs before newCase, so no case is created
                        ' when [out] stops the load.
                        If [out](0) Then Exit Sub
                        bResult = oRepAgent.newCase( _
                            ViewState("repref"), Session("UserId"), strBookXml, strFormula, strCharts)
                    End If
                Catch ex As System.Runtime.InteropServices.COMException
                    ' COM failures report the HRESULT, the message and the name of the failing
                    ' method, then disable saving.
                    errWindow.errDebug(Me, ex.ErrorCode, ex.Message & ex.TargetSite.Name, True)
                    Call Me.delBtnSave()
                    Exit Sub
                End Try

                If Not bResult Then
                    errWindow.errDebug(Me, oRepAgent.errNumber - vbObjectError, oRepAgent.ErrDescription, True)
                    Call Me.delBtnSave()
                    Exit Sub
                End If


                ' These are the only writes from the agent. Every later request, and the save page
                ' reached through the redirect, parses these Session strings.
                Session("XML") = strBookXml
                Session("formula") = strFormula
                Session("charts") = strCharts
            End If
            ' Marks the hidden field in the browser before the save postback is sent.
            btnSave.Attributes.Add("onclick", "hidNotOut.value=1;")
        End If


        ' A missing or empty workbook string leaves mBookRoot Nothing. setFormByXML, setValByXML
        ' and updNodeValue then all return early, and no grid is built.
        If Session("XML") Is Nothing Then
            mBookXml = Nothing
            mBookRoot = Nothing
        ElseIf Session("XML") = "" Then
            mBookXml = Nothing
            mBookRoot = Nothing
        Else
            mBookXml = New Xml.XmlDocument
            mBookXml.LoadXml(Session("XML"))
            mBookRoot = mBookXml.DocumentElement

            ' Formula XML is optional. Without it mFsRoot stays Nothing, and neither client script
            ' nor server wiring is produced.
            If Not Session("formula") Is Nothing Then
                If Session("formula") <> "" Then
                    mFsXml = New Xml.XmlDocument
                    mFsXml.LoadXml(Session("formula"))
                    mFsRoot = mFsXml.DocumentElement
                Else
                    mFsXml = Nothing
                    mFsRoot = Nothing
                End If
            Else
                mFsXml = Nothing
                mFsRoot = Nothing
            End If

            ' Only the first request converts stored date numbers and formats numbers into display
            ' text. Postbacks skip it, so the text the user edited is not overwritten from the
            ' stale value attributes.
            If Not IsPostBack Then
                Dim bSave As Boolean = False

                If setDateByValue(mBookRoot) Then
                    bSave = True
                End If

                '欄位值是否存入數據庫時要去千分位
                If miIfHasComma = 1 Then
                    If AddComma(mBookRoot) Then
                        bSave = True
                    End If
                End If


                ' Stores the converted XML so that postbacks start from the display form.
                Session("XML") = mBookRoot.OuterXml
            End If

            ' Rebuilds every sheet on every request, including postbacks, so the IDs of the
            ' dynamic TextBoxes, DropDownLists and LinkButtons match the posted form and their
            ' events can fire.
            setFormByXML(mBookRoot)


            ' Server formula operands get AutoPostBack and a change handler only when the page is
            ' editable. This must follow setFormByXML, because it searches the grids that call
            ' created.
            If Not ViewState("ifReadOnly") Then '非唯讀應賦值﹐客戶Fs狀況
                If Not mFsRoot Is Nothing Then
                    '服務器Fs狀況
                    setServerFsByXML(mFsRoot)
                End If
            End If

        End If
        '圖形處理
        If Not Session("charts") Is Nothing Then
            ' Charts are rendered from the chart XML and the workbook; refreshChart is passed as
            ' the callback for chart-type changes.
            ESWeb.inc.chartCLs.setCharts(Me, Session("charts"), mBookRoot, AddressOf Me.refreshChart)

        End If

        hidNotOut.Value = "0"
        ' Read-only mode comes either from the agent call or from [out](1).
        If ViewState("ifReadOnly") = True Then
            Me.delBtnSave()
        End If

        If txtQryType.Value = "0" Then
            divFew.Style.Item("DISPLAY") = "block"
            divMany.Style.Item("DISPLAY") = "none"
        Else
            divFew.Style.Item("DISPLAY") = "none"
            divMany.Style.Item("DISPLAY") = "block"

        End If

    End Sub

    ''' <summary>
    ''' Hides the save link and strips the hover handlers and class from its cell, so the cell no
    ''' longer looks clickable. Every error path in this page calls it.
    ''' </summary>
    Sub delBtnSave()
        btnSave.Visible = False
        With tdSave
            .Attributes.Remove("onmouseover")
            .Attributes.Remove("onmouseout")
            .Attributes.Remove("class")
        End With
    End Sub

    ''' <summary>
    ''' Checks the report's rules (RulesClass) for repref. Returns True when the caller must stop
    ''' loading: on a connect or lookup failure, or when rules exist and flag is 0 (a message box
    ''' and redirect script is queued). With rules and flag 1 it sets read-only and returns False.
    ''' With no rules, or any other flag, it returns False.
    ''' </summary>
    Function [out](Optional ByVal flag As Integer = 0) As Boolean
        Dim oRule As New RulesClass()
        Dim sJScript As String

        '如果檢查重複發生錯誤﹐警告﹐而後確定程序為下一程式
        If Not oRule.Connect(Session("ServerName"), Session("DBName")) Then
            errWindow.errDebug(Me, oRule.ErrNumber - vbObjectError, oRule.ErrDescription, True)
            Call Me.delBtnSave()
            Return True
        End If

        If Not oRule.GetAll(ViewState("repref")) Then
            errWindow.errDebug(Me, oRule.ErrNumber - vbObjectError, oRule.ErrDescription, True)
            Call Me.delBtnSave()
            Return True
        Else
            If oRule.Count() > 0 Then
                If flag = 0 Then
                    '當時是否提示新建案件的工作項目
                    sJScript = "MsgBox space(5) & """ & mRm.GetString("00152") & """ & space(15), vbInformation+vbOKOnly,""" & mRm.GetString("00147") & """" & vbCr
                    Dim sAepLiteral As String = ""
                    If ViewState("aepUrl") <> "" Then
                        sAepLiteral = toVbsUrlLiteral(CStr(ViewState("aepUrl")))
                    End If
                    If sAepLiteral <> "" Then

                        sJScript = sJScript & "window.location.href=" & sAepLiteral & vbCr
                    Else
                        sJScript = sJScript & "window.location.href=""../main/todolist.aspx""" & vbCrLf

                    End If
                    ' Queues the script under the key "showMsgClientScript"; the True return makes
                    ' the caller leave Page_Load.
                    errWindow.innerScript(Me, sJScript, "vbscript", "showMsgClientScript", True, 0)
                    Return True

                ElseIf flag = 1 Then
                    ViewState("ifReadOnly") = True
                    Return False
                End If
            End If
            Return False

        End If
    End Function
    ''' <summary>
    ''' Turns a URL into a VBScript string expression. A colon that comes before the first '/', '?'
    ''' or '#' is taken as a scheme delimiter, and only http or https is accepted; other schemes
    ''' return "". Relative URLs have no such colon and pass through. Characters outside the allowed
    ''' set are written as ChrW(code) pieces; for example, "a b" becomes "a" &amp; ChrW(32) &amp;
    ''' "b", with the surrounding quotes.
    ''' </summary>
    Private Function toVbsUrlLiteral(ByVal sUrl As String) As String
        Dim sTrim As String = sUrl.Trim()
        Dim iColon As Integer = sTrim.IndexOf(":"c)
        Dim iEnd As Integer = sTrim.IndexOfAny(New Char() {"/"c, "?"c, "#"c})
        ' Example: "javascript:x" has a colon and no '/', so its scheme "javascript" is rejected.
        ' In "page.aspx?q=a:b" the '?' comes before the colon, so no scheme check happens.
        If iColon >= 0 AndAlso (iEnd < 0 OrElse iColon < iEnd) Then
            Dim sScheme As String = sTrim.Substring(0, iColon).ToLower()
            If sScheme <> "http" AndAlso sScheme <> "https" Then Return ""
        End If
        Dim sb As New System.Text.StringBuilder("""")
        For Each c As Char In sTrim
            ' The double-quote character is not in the allowed set, so it is always emitted as
            ' ChrW(34) and can never end the literal early.
            If Char.IsLetterOrDigit(c) OrElse "/:?&=.-_%#~+,;@!*()$".IndexOf(c) >= 0 Then
                sb.Append(c)
            Else
                sb.Append(""" & ChrW(").Append(AscW(c)).Append(") & """)
            End If
        Next
        sb.Append("""")
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Clears the panel area and the tab row, then builds one tab and one Panel/Grid pair per sheet
    ''' child. Sheet numbers come from the 1-based "index" attribute when present, otherwise from
    ''' the child's position.
    ''' </summary>
    Sub setFormByXML(ByVal oRoot As Xml.XmlElement)
        If oRoot Is Nothing Then Exit Sub

        Dim Snode As Xml.XmlNode
        Dim No As Integer
        Dim nLen As Integer
        Dim i As Integer

        ' 刪除原來的表單        
        PanelMain.Controls.Clear()
        trSheets.Controls.Clear()
        Try
            '加載控件
            If Not oRoot.Attributes("wiId") Is Nothing Then ViewState("wiId") = oRoot.Attributes("wiId").Value
            If Not oRoot.Attributes("wiNo") Is Nothing Then ViewState("wiNo") = oRoot.Attributes("wiNo").Value

            nLen = oRoot.ChildNodes.Count '外層sheets的數量
            For i = 0 To nLen - 1
                Snode = oRoot.ChildNodes(i)
                If Snode.Attributes("index") Is Nothing Then
                    No = i
                Else
                    ' Example: index="3" gives No = 2, so the controls are "Panel2" and "Grid2".
                    ' updByGrid, setCellValue and updNodeValue look sheets up by position, so they
                    ' line up only when each index equals its position plus one.
                    No = CType(Snode.Attributes("index").Value, Integer) - 1
                End If
                ' Only an empty txtCurSheet, as on a first render, gets the first sheet's number;
                ' a posted value is kept.
                If i = 0 And txtCurSheet.Value = "" Then
                    txtCurSheet.Value = CType(No, String)
                End If
                setSheetsBtn(Snode, Application("waBgColor"), trSheets, No)
                newGrid(Snode, No)
            Next
        Catch oxmlExc As System.Xml.XmlException
            errWindow.errDebug(Me, oxmlExc.LineNumber, oxmlExc.Message, True)
            Exit Sub
        End Try
        ' Each sheet adds two cells, a tab and a "|" separator, so the last cell is the trailing
        ' separator; it is blanked and loses its width. Example: 3 sheets give 6 cells, and cell 5
        ' is cleared. updNodeValue relies on the 2*i layout.
        If trSheets.Cells.Count > 1 Then
            trSheets.Cells(trSheets.Cells.Count - 1).InnerText = ""
            trSheets.Cells(trSheets.Cells.Count - 1).Attributes.Remove("width")
        End If
    End Sub
    ''' <summary>
    ''' Tab width is 15pt per character of the trimmed sheet name; for example, "Sales" gives 75pt.
    ''' no is compared with the string in txtCurSheet through Option Strict Off conversion.
    ''' </summary>
    Sub setSheetsBtn(ByVal SNode As Xml.XmlNode, ByVal fontColor As String, ByRef tr As System.Web.UI.HtmlControls.HtmlTableRow, ByVal no As Integer)
        Dim th As New System.Web.UI.HtmlControls.HtmlTableCell
        With th
            .Align = "Center"
            .InnerText = Trim(SNode.Attributes("name").Value)
            .Width = CStr(Trim(.InnerText).Length * 15) & "pt"
            With .Attributes
                .Add("language", "JScript")
                ' The client functions clkSheet and mouseOut receive the sheet number, which
                ' matches the "Panel" suffix that newGrid uses.
                .Add("onclick", "jscript:clkSheet(" & no & ");")
                If no = txtCurSheet.Value Then
                    .Add("class", "LeftNavSel")
                Else
                    .Add("class", "LeftNavOff")
                End If
                .Add("onmouseover", "this.className='LeftNavUp'")
                .Add("onmouseout", "mouseOut(" + no.ToString + ")")
            End With
        End With
        tr.Cells.Add(th)

        Dim td As New System.Web.UI.HtmlControls.HtmlTableCell
        With td
            .InnerText = "|"
            .Width = "3"
        End With
        tr.Cells.Add(td)

    End Sub
    ''' <summary>
    ''' Builds Panel&lt;no&gt; holding Grid&lt;no&gt;: a DataGrid bound to an empty DataTable sized
    ''' to the sheet. setCell then places each XML cell into it. In edit mode it also adds
    ''' delete/insert LinkButtons beside every table of type 1 (rows) or type 2 (columns).
    ''' </summary>
    Sub newGrid(ByVal SNode As Xml.XmlNode, ByVal no As Integer)

        Dim newPanel As New System.Web.UI.WebControls.Panel
        '先加入容器(還原ViewState)﹐再設定顯示﹐所選工作表纔不被舊狀態覆蓋
        PanelMain.Controls.Add(newPanel)
        With newPanel
            .ID = "Panel" & no.ToString()
            ' Every panel starts hidden; only the one matching txtCurSheet is shown.
            .Style("DISPLAY") = " none"
            .Style("VISIBILITY") = "Visible"
            If no = txtCurSheet.Value Then
                .Style("DISPLAY") = "block"
            End If
            .Attributes.Add("ms_positioning", "FlowLayout")

        End With

        Dim InfoHash As New System.Collections.Hashtable
        InfoHash.Add("rn", SNode.Attributes("rn").Value)
        InfoHash.Add("cn", SNode.Attributes("cn").Value)
        ' With zero rows or columns the panel is left empty. Later FindControl("Grid" & no)
        ' returns Nothing, and the value-copying methods skip that sheet.
        If InfoHash("rn") = 0 Or InfoHash("cn") = 0 Then
            Exit Sub
        End If


        Dim i, j As Integer
        Dim DblRNum As Integer = 0
        Dim DblCNum As Integer = 0

        ' In edit mode, each type-1 or type-2 table adds one grid row and one grid column for its
        ' buttons. Example: rn = 10, cn = 5, with one table of each type, gives a 12×7 grid.
        If Not ViewState("ifReadOnly") Then
            Dim ls1 As System.Xml.XmlNodeList = SNode.SelectNodes("table[./@type='1']")
            If ls1.Count > 0 Then
                DblRNum += ls1.Count
                DblCNum += ls1.Count
            End If
            ls1 = SNode.SelectNodes("table[./@type='2']")
            If ls1.Count > 0 Then
                DblCNum += ls1.Count
                DblRNum += ls1.Count
            End If
        End If

        '--Add columns and rows to new DataTable Object............
        Dim dtSheet As New DataTable

        Dim newColumn As DataColumn
        For i = 0 To InfoHash("cn") + DblCNum - 1
            ' Column names are a 3-digit sheet number plus a 5-digit column number; for example,
            ' sheet 2, column 7 gives "00200007". They only need to be distinct within the
            ' DataTable.
            newColumn = New DataColumn(Right("000" + no.ToString, 3) & Right("00000" + CStr(i), 5))
            dtSheet.Columns.Add(newColumn)
        Next

        ' Every row is added from the same all-Nothing array, so each row starts empty. DataBind
        ' then creates one DataGridItem per row, with one cell per column.
        Dim row_theData(InfoHash("cn") - 1) As Object
        For i = 0 To InfoHash("rn") + DblRNum - 1
            dtSheet.Rows.Add(row_theData)
        Next

        Dim Grid As New System.Web.UI.WebControls.DataGrid
        With Grid
            .ID = "Grid" & no.ToString
            .Visible = True
            .CellPadding = 1
            .CellSpacing = 0
            .BorderWidth = System.Web.UI.WebControls.Unit.Pixel(0)
            .GridLines = System.Web.UI.WebControls.GridLines.None
            .AllowPaging = False
            .AllowSorting = False
            .ShowFooter = False
            .ShowHeader = False

            .DataSource = dtSheet
            .DataBind()
        End With
        newPanel.Controls.Add(Grid)
        Dim xLen As Integer
        Dim yLen As Integer
        xLen = SNode.ChildNodes.Count
        Dim One As Xml.XmlNode
        ' Attributes of each table element are copied into dict (id, type, r1, c1, rn, cn) for the
        ' button placement below, after all of its cells have been placed by setCell.
        For i = 0 To xLen - 1
            One = SNode.ChildNodes(i)
            Dim dict As New System.Collections.Hashtable
            For j = 0 To One.Attributes.Count - 1
                dict.Add(One.Attributes.Item(j).Name.ToString, One.Attributes.Item(j).Value.ToString)
            Next
            Dim k As Integer
            Dim TmpJc As Xml.XmlNode
            yLen = One.ChildNodes.Count
            For k = 0 To yLen - 1
                TmpJc = One.ChildNodes(k)
                setCell(Grid, SNode, One, TmpJc)
            Next
            If Not ViewState("ifReadOnly") Then
                ' Recomputes mBlankRowNum and mBlankColNum for the table's top-left corner; the
                ' button positions below depend on them.
                getMBlankNum(SNode, CType(dict("r1"), Integer), CType(dict("c1"), Integer))
            End If


            '如果是編輯﹐且是流程表單方可執行加行列功能
            If Not ViewState("ifReadOnly") Then
                ' A type-1 table gets a delete button beside each of its rn rows and an insert
                ' button in the extra row below. Example: r1 = 3, c1 = 2, rn = 2, with no other
                ' expandable table, gives blank offsets of 0 rows and 1 column (the table counts
                ' itself). The buttons go in column 1 of grid rows 2 and 3 (delete) and row 4
                ' (insert), while setCell shifts the table's own cells to column 2.
                If dict("type") = 1 Then
                    Dim iRowIndex1 As Integer
                    Dim iColIndex1 As Integer
                    Dim iRowIndex As Integer
                    '最後2列增加兩個按鈕(增加列按鈕)、(刪除列按鈕)  行合併數＝1時有此兩按鈕
                    For iRowIndex = 0 To CType(dict("rn"), Integer)
                        iRowIndex1 = CType(dict("r1") + iRowIndex + mBlankRowNum - 1, Integer)
                        iColIndex1 = CType(dict("c1") + mBlankColNum - 2, Integer)

                        ' An out-of-range position reports the error and abandons the rest of this
                        ' sheet, including its remaining tables.
                        If Not chkGridRCIndex( _
                            Grid, iRowIndex1, iColIndex1, ( _
                                mRm.GetString("00153") & "502;")) Then
                            Exit Sub
                        End If

                        Dim newBtn As New System.Web.UI.WebControls.LinkButton
                        If iRowIndex < dict("rn") Then
                            With newBtn
                                ' The ID combines the table id and the 1-based row number. It is
                                ' rebuilt identically on each request, so the posted click still
                                ' finds this button.
                                .ID = "btnR" & dict("id") & "_" & (dict("r1") + iRowIndex).ToString
                                .Text = mRm.GetString("00154")
                                ' btnNewDelCR splits the command name: the first six characters
                                ' give the action, the 7th is R or C, and the rest is the table
                                ' id. For example, "deleteR12" gives delete, R, 12.
                                .CommandName = "deleteR" & dict("id")
                                ' The argument is the 1-based sheet row. btnNewDelCR compares it
                                ' with the cells' r1 attribute.
                                .CommandArgument = (dict("r1") + iRowIndex).ToString
                                AddHandler .Command, AddressOf btnNewDelCR
                            End With

                        Else
                            '最後一行加入增加行按鈕
                            With newBtn
                                .ID = "btnR" & dict("id") & "_" & (dict("r1") + iRowIndex).ToString
                                .Text = mRm.GetString("00155")
                                .CommandName = "insertR" & dict("id")
                                .CommandArgument = (dict("r1") + iRowIndex).ToString
                                AddHandler .Command, AddressOf btnNewDelCR
                            End With

                            Dim iColIndex As Integer = 0
                            ' In the insert row, the cn cells to the right of the button column
                            ' get class td1111. Example: with the button in column 1 and cn = 2,
                            ' cells 2 and 3 are marked.
                            For Each cell As WebControls.TableCell In Grid.Items(iRowIndex1).Cells()
                                If iColIndex > iColIndex1 And iColIndex <= CType(dict("cn") + iColIndex1, Integer) Then
                                    cell.Attributes.Add("class", "td1111")
                                End If

                                iColIndex = iColIndex + 1
                            Next
                        End If
                        ' The button cell drops its class and is kept from wrapping.
                        With Grid.Items(iRowIndex1).Cells(iColIndex1)
                            .Attributes.Add("nowrap", "true")
                            .Attributes.Remove("class")
                            .Controls.Add(newBtn)
                        End With
                    Next
                ElseIf dict("type") = 2 Then
                    Dim iRowIndex1 As Integer
                    Dim iColIndex1 As Integer
                    Dim iColIndex As Integer
                    '最後2列增加兩個按鈕(增加列按鈕)、(刪除列按鈕)  行合併數＝1時有此兩按鈕
                    For iColIndex = 0 To CType(dict("cn"), Integer)
                        iRowIndex1 = CType(dict("r1") + mBlankRowNum - 2, Integer)
                        iColIndex1 = CType(dict("c1") + iColIndex + mBlankColNum - 1, Integer)

                        If Not chkGridRCIndex( _
                            Grid, iRowIndex1, iColIndex1, ( _
                                mRm.GetString("00153") & "543;")) Then
                            Exit Sub
                        End If

                        Dim newBtn As New System.Web.UI.WebControls.LinkButton
                        If iColIndex < dict("cn") Then
                            With newBtn
                                .ID = "btnC" & dict("id") & "_" & (dict("c1") + iColIndex).ToString
                                .Text = mRm.GetString("00154")
                                .CommandName = "deleteC" & dict("id")
                                .CommandArgument = (dict("c1") + iColIndex).ToString
                                AddHandler .Command, AddressOf btnNewDelCR
                            End With

                        Else
                            '最後一列加入增加列按鈕
                            With newBtn
                                .ID = "btnC" & dict("id") & "_" & (dict("c1") + iColIndex).ToString
                                .Text = mRm.GetString("00155")
                                .CommandName = "insertC" & dict("id")
                                .CommandArgument = (dict("c1") + iColIndex).ToString
                                AddHandler .Command, AddressOf btnNewDelCR
                            End With

                            Dim iRowIndex As Integer = 0
                            For Each myRow As WebControls.DataGridItem In Grid.Items
                                If iRowIndex > iRowIndex1 And iRowIndex <= CType(dict("rn") + iRowIndex1, Integer) Then
                                    myRow.Cells(iColIndex1).Attributes.Add("class", "td1111")
                                End If

                                iRowIndex = iRowIndex + 1
                            Next
                        End If


                        With Grid.Items(iRowIndex1).Cells(iColIndex1)
                            .Attributes.Add("nowrap", "true")
                            .Attributes.Remove("class")
                            .Controls.Add(newBtn)
                        End With
                    Next
                End If
            End If
        Next

    End Sub
    ''' <summary>
    ''' Counts the expandable tables that push position (r1, c1) down or right in edit mode. Rows
    ''' are pushed by type-1 tables whose extra row (r1+rn) lies at or above r1, and by type-2
    ''' tables whose button row starts at or above r1. Columns are pushed symmetrically. Results go
    ''' into shared fields that every call overwrites, so callers read them immediately afterwards.
    ''' </summary>
    Sub getMBlankNum(ByVal Snode As Xml.XmlNode, ByVal r1 As Integer, ByVal c1 As Integer)
        mBlankRowNum = 0
        mBlankColNum = 0
        Dim ltNodes As Xml.XmlNodeList
        ' The XPath compares numbers with the quoted r1, which XPath converts to a number.
        ' Example: a type-1 table at r1 = 2, rn = 3 shifts cells from row 5 onward.
        ltNodes = Snode.SelectNodes("table[@type='1' and (@r1+@rn)<='" & CStr(r1) & "']")
        mBlankRowNum = mBlankRowNum + ltNodes.Count

        ltNodes = Snode.SelectNodes("table[@type='2' and (@r1)<='" & CStr(r1) & "']")
        mBlankRowNum = mBlankRowNum + ltNodes.Count

        ltNodes = Snode.SelectNodes("table[@type='2' and (@c1+@cn)<='" & CStr(c1) & "']")
        mBlankColNum = mBlankColNum + ltNodes.Count

        ltNodes = Snode.SelectNodes("table[@type='1' and (@c1)<='" & CStr(c1) & "']")
        mBlankColNum = mBlankColNum + ltNodes.Count
    End Sub
    ''' <summary>
    ''' Places one XML cell element into the grid. It applies defaults, offsets the 1-based r1/c1 by
    ''' the blank counts, copies style and font, applies spans, then creates the control for the
    ''' cell type: 0 text (or a read-only TextBox when it has a non-empty formula), 1 editable
    ''' TextBox, 2 DropDownList, 3 read-only TextBox with a "..." popup button, anything else plain
    ''' text.
    ''' </summary>
    Sub setCell(ByRef Grid As WebControls.DataGrid, ByVal SNode As Xml.XmlNode, ByVal TNode As Xml.XmlNode, ByVal CNode As Xml.XmlNode)
        Dim dict As New System.Collections.Hashtable
        Dim dictTmp As New System.Collections.Hashtable
        Dim i As Integer
        Dim j As Integer
        For i = 0 To TNode.Attributes.Count - 1
            dict.Add(TNode.Attributes.Item(i).Name.ToString, TNode.Attributes.Item(i).Value.ToString)
        Next
        For i = 0 To CNode.Attributes.Count - 1
            dictTmp.Add(CNode.Attributes.Item(i).Name, CNode.Attributes.Item(i).Value)
        Next
        If Not dictTmp.ContainsKey("rn") Then
            ' Cells without spans or autowrap get rn = cn = 1 and autowrap = 0, so the span and
            ' TextMode checks below need no existence test.
            dictTmp.Add("rn", 1)
        End If
        If Not dictTmp.ContainsKey("cn") Then
            dictTmp.Add("cn", 1)
        End If
        If Not dictTmp.ContainsKey("autowrap") Then
            dictTmp.Add("autowrap", 0)
        End If

        ' Each cell element is expected to have a text child; its content becomes the displayed
        ' value.
        dictTmp.Add("text", CNode.SelectSingleNode("text").InnerText)

        If Not ViewState("ifReadOnly") Then
            getMBlankNum(SNode, CType(dictTmp("r1"), Integer), CType(dictTmp("c1"), Integer))
        End If

        Dim newRowIndex As Integer
        Dim newColIndex As Integer

        Dim oriRowIndex As Integer
        Dim oriColIndex As Integer

        ' Example: r1 = 3, c1 = 2, with offsets of 0 rows and 1 column, gives grid row 2, column
        ' 2.
        oriRowIndex = CType((dictTmp("r1") - 1), Integer)
        oriColIndex = CType((dictTmp("c1") - 1), Integer)

        newRowIndex = CType(oriRowIndex + mBlankRowNum, Integer)
        newColIndex = CType(oriColIndex + mBlankColNum, Integer)

        If Not chkGridRCIndex(Grid, newRowIndex, newColIndex, (mRm.GetString("00156") & "664;")) Then
            Exit Sub
        End If

        Dim myTableCell As System.Web.UI.WebControls.TableCell = Grid.Items(newRowIndex).Cells(newColIndex)

        '防止text自動轉換數據格式
        Dim myFormat As New System.Globalization.NumberFormatInfo
        ' Only cells that carry baseType on the cell element itself are formatted here. A new
        ' NumberFormatInfo uses invariant separators with two decimals, so "1234.5" becomes
        ' "1,234.50".
        If miIfHasComma = 1 And dictTmp.ContainsKey("baseType") Then
            '增加數字千分位顯示
            Dim dblValue As Double
            If dictTmp("baseType") = esTypeNum Then
                If IsNumeric(dictTmp("text")) Then
                    dblValue = CType(dictTmp("text"), Double)
                    dictTmp("text") = dblValue.ToString("N", myFormat)
                End If

            End If

        End If

        Dim oCNode As Xml.XmlNode
        oCNode = CNode.SelectSingleNode("cstyle")
        If Not oCNode Is Nothing Then
            For i = 0 To oCNode.Attributes.Count - 1
                Dim sCNodeName As String = oCNode.Attributes.Item(i).Name
                ' For any type other than 0, align, valign, width and height stay off the table
                ' cell; the TextBox branch applies them to the control instead. Type-0 cells take
                ' every cstyle attribute.
                If dictTmp("type") <> "0" Then
                    If sCNodeName <> "align" And sCNodeName <> "valign" And sCNodeName <> "width" And sCNodeName <> "height" Then
                        myTableCell.Attributes.Add(sCNodeName, oCNode.Attributes.Item(i).Value)
                    End If
                Else
                    myTableCell.Attributes.Add(sCNodeName, oCNode.Attributes.Item(i).Value)
                End If
            Next
            If Not oCNode.Attributes("align") Is Nothing Then
                If oCNode.Attributes("align").Value = "center" Then
                    myTableCell.Attributes.Remove("width")
                End If
            End If

            ' When a cstyle is present but has no class, the cell gets the default class td0000.
            If oCNode.Attributes("class") Is Nothing Then
                myTableCell.Attributes.Add("class", "td0000")
            End If
        End If
        oCNode = CNode.SelectSingleNode("font")
        If Not oCNode Is Nothing Then
            For i = 0 To oCNode.Attributes.Count - 1
                myTableCell.Style.Add(oCNode.Attributes.Item(i).Name, oCNode.Attributes.Item(i).Value)
            Next
        End If

        ' Spans are set only when they differ from 1, leaving single cells untouched.
        If dictTmp("rn") <> 1 Then
            myTableCell.RowSpan = CType(dictTmp("rn"), Integer)
        End If
        If dictTmp("cn") <> 1 Then
            myTableCell.ColumnSpan = CType(dictTmp("cn"), Integer)
        End If

        '如果占了多行，将覆盖的行的下面cell删除掉
        For i = 0 To CType(dictTmp("rn") - 1, Integer)
            Dim TmpRow As WebControls.DataGridItem = Grid.Items(newRowIndex + i)

            For j = 0 To CType(dictTmp("cn") - 1, Integer)
                If i = 0 Then
                    If j <> 0 And dictTmp("cn") > 1 Then
                        TmpRow.Cells(newColIndex + j).Visible = False
                    End If
                Else
                    TmpRow.Cells(newColIndex + j).Visible = False
                End If
            Next

        Next
        Dim ctrl As New System.Web.UI.WebControls.Label
        If dictTmp("type") = 0 Or dictTmp("type") = 1 Then

            Dim mControl As Xml.XmlNode
            mControl = CNode.SelectSingleNode("formula")
            ' A type-0 cell with no formula, or an empty one, becomes plain cell text with the
            ' cell's id. updByGrid and setCellValue find such cells through TableCell.ID.
            If dictTmp("type") = 0 Then
                If Not mControl Is Nothing Then
                    If mControl.InnerText = "" Then
                        myTableCell.ID = dictTmp("id")
                        myTableCell.Text = dictTmp("text")
                        If dictTmp.ContainsKey("error") Then
                            If dictTmp("error") <> "" Then
                                ctrl.Text = dictTmp("error")
                                ctrl.ForeColor = Drawing.Color.Red
                                myTableCell.Controls.Add(ctrl)
                            End If
                        End If
                        Exit Sub
                    End If
                Else
                    myTableCell.ID = dictTmp("id")
                    myTableCell.Text = dictTmp("text")
                    If dictTmp.ContainsKey("error") Then
                        If dictTmp("error") <> "" Then
                            ctrl.Text = dictTmp("error")
                            ctrl.ForeColor = Drawing.Color.Red
                            myTableCell.Controls.Add(ctrl)
                        End If
                    End If
                    Exit Sub
                End If
            End If

            ' The control ID is the cell id. Its ClientID gains the DataGridItem naming prefixes,
            ' which is why setFClient and the popup script use ClientID.
            Dim newTextBox As New System.Web.UI.WebControls.TextBox
            With newTextBox
                .ID = dictTmp("id")
                .Text = dictTmp("text")
                .BorderStyle = System.Web.UI.WebControls.BorderStyle.None

                ' Type-0 cells reach this point only when they have a non-empty formula. They are
                ' read-only TextBoxes so the generated script can set their value.
                If dictTmp("type") = 0 Then
                    .ReadOnly = True
                End If

                If dictTmp("autowrap") <> 0 Then
                    .TextMode = System.Web.UI.WebControls.TextBoxMode.MultiLine
                End If
                Dim sColor As String = "#FFFFFF"
                mControl = CNode.SelectSingleNode("cstyle")
                If Not mControl Is Nothing Then
                    If Not mControl.Attributes("align") Is Nothing Then
                        .Style.Add("text-align", mControl.Attributes("align").Value)
                    End If
                    If Not mControl.Attributes("valign") Is Nothing Then
                        .Style.Add("vertical-align", mControl.Attributes("valign").Value)
                    End If
                    If Not mControl.Attributes("bgColor") Is Nothing Then
                        sColor = mControl.Attributes("bgColor").Value
                        ' A white background on an editable cell is replaced by the application's
                        ' txtbgcolor; read-only formula cells keep white.
                        If sColor = "#FFFFFF" And dictTmp("type") = 1 Then
                            sColor = CType(Application("txtbgcolor"), String)
                        End If
                    Else
                        If dictTmp("type") = 1 Then
                            sColor = CType(Application("txtbgcolor"), String)
                        End If
                    End If

                    ' Width moves from the table cell to the TextBox.
                    myTableCell.Attributes.Remove("width")
                    If Not mControl.Attributes("width") Is Nothing Then
                        .Style("width") = mControl.Attributes("width").Value
                    End If

                    If Not mControl.Attributes("height") Is Nothing Then
                        ' The last two characters are taken as the unit. Example: "20pt" gives 20,
                        ' which is kept; "10pt" is raised to the 14pt minimum.
                        Dim lenPer As Integer = CType(Left(mControl.Attributes("height").Value, Len(mControl.Attributes("height").Value) - 2), Integer)
                        If lenPer > 14 Then
                            .Style("height") = mControl.Attributes("height").Value
                        Else
                            .Style("height") = "14pt"
                        End If

                    End If

                End If

                ' The same background is set on both the cell and the TextBox, so no gap shows a
                ' different colour.
                myTableCell.Style.Remove("BACKGROUND-COLOR")
                myTableCell.Style.Add("BACKGROUND-COLOR", sColor)
                .Style.Add("BACKGROUND-COLOR", sColor)

            End With
            myTableCell.Controls.Add(newTextBox)
            If dictTmp.ContainsKey("error") Then
                If dictTmp("error") <> "" Then
                    ctrl.Text = dictTmp("error")
                    ctrl.ForeColor = Drawing.Color.Red
                    myTableCell.Controls.Add(ctrl)
                End If
            End If

        ElseIf dictTmp("type") = 2 Then
            ' Items come from the options child, with text and value equal. When several items
            ' match the stored text, the last match stays selected.
            Dim newDropDownList As New System.Web.UI.WebControls.DropDownList
            With newDropDownList
                .ID = dictTmp("id")
                Dim mControl As Xml.XmlNode
                mControl = CNode.SelectSingleNode("options")
                For i = 0 To mControl.ChildNodes.Count - 1
                    Dim mListItem As New System.Web.UI.WebControls.ListItem
                    mListItem.Value = mControl.ChildNodes(i).InnerText
                    mListItem.Text = mControl.ChildNodes(i).InnerText
                    .Items.Add(mListItem)
                    If mListItem.Value = dictTmp("text") Then
                        .SelectedIndex = i
                    End If
                Next

                mControl = CNode.SelectSingleNode("cstyle")
                If Not mControl Is Nothing Then

                    If Not mControl.Attributes("height") Is Nothing Then
                        .Attributes.Add("height", mControl.Attributes("height").Value)
                    End If

                    If Not mControl.Attributes("bgColor") Is Nothing Then
                        Dim sColor As String = mControl.Attributes("bgColor").Value
                        ' White becomes txtbgcolor, as for editable TextBoxes.
                        If sColor <> "#FFFFFF" Then
                            .Style.Add("BACKGROUND-COLOR", sColor)
                        Else
                            .Style.Add("BACKGROUND-COLOR", CType(Application("txtbgcolor"), String))
                        End If
                    Else
                        .Style.Add("BACKGROUND-COLOR", CType(Application("txtbgcolor"), String))
                    End If

                    myTableCell.Attributes.Remove("width")

                End If

            End With
            myTableCell.Controls.Add(newDropDownList)
            If dictTmp.ContainsKey("error") Then
                If dictTmp("error") <> "" Then
                    ctrl.Text = dictTmp("error")
                    ctrl.ForeColor = Drawing.Color.Red
                    myTableCell.Controls.Add(ctrl)
                End If
            End If

        ElseIf dictTmp("type") = 3 Then
            Dim mControl As Xml.XmlNode
            Dim newTextBox As New System.Web.UI.WebControls.TextBox
            With newTextBox
                .ID = dictTmp("id")
                .Text = dictTmp("text")
                .ReadOnly = True
                ' A multi-row cell becomes a textarea with one text row per grid row.
                If dictTmp("rn") > 1 Then
                    .TextMode = System.Web.UI.WebControls.TextBoxMode.MultiLine
                    .Rows = dictTmp("rn")
                End If
                mControl = CNode.SelectSingleNode("cstyle")
                If Not mControl Is Nothing Then
                    If Not mControl.Attributes("bgColor") Is Nothing Then
                        .Style.Add("BACKGROUND-COLOR", mControl.Attributes("bgColor").Value)
                    End If

                    myTableCell.Attributes.Remove("width")
                    If Not mControl.Attributes("width") Is Nothing Then
                        Dim sLenPer As String = mControl.Attributes("width").Value
                        sLenPer = Left(sLenPer, Len(sLenPer) - 2)
                        ' 20pt is kept free for the "..." button; for example, "100pt" gives an
                        ' 80pt box. Widths below 20pt set no width.
                        If CType(sLenPer, Double) >= 20 Then
                            .Style("width") = (CType(sLenPer, Double) - 20) & "pt"
                        End If
                    End If

                    If Not mControl.Attributes("height") Is Nothing Then
                        Dim lenPer As Integer = CType(Left(mControl.Attributes("height").Value, Len(mControl.Attributes("height").Value) - 2), Integer)
                        If lenPer > 14 Then
                            .Style("height") = mControl.Attributes("height").Value
                        Else
                            .Style("height") = "14pt"
                        End If
                    End If
                End If
            End With
            myTableCell.Controls.Add(newTextBox)

            '查詢按鈕
            Dim newButton As New System.Web.UI.HtmlControls.HtmlButton
            ' The button opens popUp with the cell's tree attribute and the current value. What
            ' happens after a changed pick depends on which formulas use this cell.
            With newButton
                .InnerText = "..."
                .ID = dictTmp("id") & "tree"

                '查找該欄位是否有公式，以及否是屬於需要傳值的公式模式為：(LocalSheet).(LocalCell)
                If Not mFsRoot Is Nothing Then
                    Dim mFParas As Xml.XmlNodeList
                    mFParas = mFsRoot.SelectNodes(
                        "formula/paras/para[../../@type='1' and @sheet='" & Mid(Grid.ID, 5) & "' and @cell='" & dictTmp("id") & "']")
                    If mFParas.Count = 0 Then
                        mFParas = mFsRoot.SelectNodes(
                            "formula/paras/para[../../@type='0' and @sheet='" & Mid(Grid.ID, 5) & "' and @cell='" & dictTmp("id") & "']")
                        If mFParas.Count > 0 Then
                            '有公式但無法服務端傳值
                            .Attributes.Add("onclick", _
                                "dim a:" & _
                                "a=popUp(""" & CNode.Attributes("tree").Value & """,document.all(""" & _
                                newTextBox.ClientID & """).value):" & _
                                "if a<>document.all(""" & _
                                newTextBox.ClientID & """).value then:document.all(""" & _
                                newTextBox.ClientID & """).value=a:call " & _
                                newTextBox.ClientID & "_onchange:end if: ")

                            .Attributes.Add("language", "vbscript")

                        Else
                            '無公式
                            .Attributes.Add("onclick", _
                                "javascript:var a=popUp(""" & CNode.Attributes("tree").Value & """,document.all(""" & newTextBox.ClientID & """).value);document.all(""" & newTextBox.ClientID & """).value=a;")
                        End If
                    Else
                        '有公式﹐服務端傳值
                        .Attributes.Add("onclick", _
                            "javascript:var a=popUp(""" & CNode.Attributes("tree").Value & _
                                """,document.all(""" & newTextBox.ClientID & """).value);" & _
                            "if(a!=document.all(""" & newTextBox.ClientID & """).value)" & _
                            "{document.all(""" & newTextBox.ClientID & """).value=a;__doPostBack('" & _
                            newTextBox.ClientID & "','')};")
                    End If

                Else
                    .Attributes.Add("onclick", "javascript:var a=popUp(""" & CNode.Attributes("tree").Value & """,document.all(""" & newTextBox.ClientID & """).value);document.all(""" & newTextBox.ClientID & """).value=a;")

                End If

                .Attributes.Add("onmouseover", "javascript:msover();")
                .Attributes.Add("onmouseout", "javascript:msout();")

                If Not mControl Is Nothing Then
                    If Not mControl.Attributes("height") Is Nothing Then
                        Dim lenPer As Integer = CType(Left(mControl.Attributes("height").Value, Len(mControl.Attributes("height").Value) - 2), Integer)
                        If lenPer > 14 Then
                            .Style("height") = mControl.Attributes("height").Value
                        Else
                            .Style("height") = "14pt"
                        End If

                    End If
                End If

            End With
            myTableCell.Controls.Add(newButton)
            If dictTmp.ContainsKey("error") Then
                If dictTmp("error") <> "" Then
                    ctrl.Text = dictTmp("error")
                    ctrl.ForeColor = Drawing.Color.Red
                    myTableCell.Controls.Add(ctrl)
                End If
            End If

        Else
            '標簽單元
            myTableCell.ID = dictTmp("id")
            ' Any other type shows the text directly in the table cell under the cell's id.
            myTableCell.Text = dictTmp("text")

            If dictTmp.ContainsKey("error") Then
                If dictTmp("error") <> "" Then
                    ctrl.Text = dictTmp("error")
                    ctrl.ForeColor = Drawing.Color.Red
                    myTableCell.Controls.Add(ctrl)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Walks rows 0..RIndex to turn a grid column CIndex into a position among row RIndex's cells.
    ''' In earlier rows, cells whose RowSpan reaches RIndex and that come before that row's own
    ''' result (found recursively) add their spans to TrueCIndex. In the target row, cells are
    ''' counted until the summed spans reach CIndex.
    ''' </summary>
    Function getCellIndex(ByRef grid As WebControls.DataGrid, ByVal RIndex As Integer, ByVal CIndex As Integer) As Integer
        Dim i As Integer
        Dim j As Integer = 0
        Dim TrueCIndex As Integer = 0
        Dim bb As Boolean = chkGridRCIndex(grid, RIndex, 0, "µÃµ½ @µ¥Ôª¸ñµÄcellIndex£¬ÐÐºÅ£º631£»")
        ' Keeps the row inside the grid; for example, 7 in a 5-row grid becomes 4.
        RIndex = Math.Min(Math.Max(0, RIndex), grid.Items.Count - 1)
        '对行号进行越界检查
        TrueCIndex = 0
        Dim TmpGridRow As WebControls.DataGridItem
        Dim kLen As Integer
        Dim k As Integer
        Dim TmpCell As WebControls.TableCell
        Dim CellNum As Integer = 0 '当前行数所有单元格

        For i = 0 To RIndex
            TmpGridRow = grid.Items(i)
            CellNum = 0
            If i <> RIndex Then

                kLen = TmpGridRow.Cells.Count
                For k = 0 To kLen - 1
                    TmpCell = TmpGridRow.Cells(k)

                    If CIndex = 0 Then
                        Exit For
                        '退出循环
                    End If
                    If CellNum >= CIndex Then
                        Exit For
                        '退出循环
                    Else
                        CellNum += System.Math.Max(1, TmpCell.ColumnSpan)
                        '前面操作是计算此行单元格在网格中占的列数，
                        ' 例如第一行有三个单元格，但是每个单元格的colspan分别是2,2,4，这样第一行的单元格在网格中应该占8列
                        '后面要用到，所以前面的操作是为此服务
                        If TmpCell.RowSpan >= RIndex - i + 1 Then

                            '当前单元格span的行数大于TRIndex一起占，则所占列数加在TTrueCIndex中
                            If k >= getCellIndex(grid, i, CIndex) Then

                                'GetCellIndex(grid, i, CIndex)：判断此行已占的单元格数和CIndex大小
                                Exit For
                                '退出循环
                            Else
                                TrueCIndex += System.Math.Max(1, TmpCell.ColumnSpan)
                            End If
                        End If
                    End If
                Next
            Else

                ' Example, with nothing carried from earlier rows: spans 2, 2, 4 and CIndex = 3.
                ' After the first cell TrueCIndex is 2, after the second 4, which is at least 3,
                ' so the count returned is 2.
                For Each TmpCell In TmpGridRow.Cells
                    If CIndex = 0 Then
                        Exit For
                        '退出循环
                    End If
                    If TrueCIndex >= CIndex Then
                        Exit For
                    Else
                        TrueCIndex += System.Math.Max(1, TmpCell.ColumnSpan)
                    End If
                    j = j + 1
                Next
            End If
        Next
        Return j


    End Function
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Function updNodeValue(ByRef oXml As Xml.XmlDocument, ByRef oRoot As Xml.XmlElement) As Boolean
        If oXml Is Nothing Then
            updNodeValue = False
            Exit Function
        End If
        If oRoot Is Nothing Then
            updNodeValue = False
            Exit Function
        End If
        If PanelMain.Controls.Count = 0 Then
            updNodeValue = True
            Exit Function
        End If

        Dim bResult As Boolean = False
        Dim i, nLen As Integer '每張表(sheet)
        Dim ob As Xml.XmlNode
        Dim iColIndex As Integer = 0
        Dim strLocateErrorAt As String = ""

        Try
            nLen = oRoot.ChildNodes.Count '外層sheets的數量
            For i = 0 To nLen - 1
                ob = oRoot.ChildNodes(i)
                ' updByGrid returns True when any cell on this sheet got an error mark. The
                ' sheet's name is added to the list shown in the message.
                If updByGrid(oXml, ob, i) Then
                    bResult = True

                    If strLocateErrorAt = "" Then
                        strLocateErrorAt = ob.Attributes("name").Value
                    Else
                        strLocateErrorAt = strLocateErrorAt & Space(1) & mRm.GetString("00040") & _
                            Space(1) & ob.Attributes("name").Value
                    End If
                    If iColIndex = 0 Then iColIndex = i

                End If

            Next
        Catch exy As System.Xml.XmlException
            errWindow.errDebug(Me, exy.LineNumber, exy.Message, True)
            Return False
        End Try

        If bResult Then
            ' The joined sheet names and today's short date are passed to publicCls.rmFunc
            ' together with a resource template.
            lblErrDesc.Text = _
                publicCls.rmFunc( _
                mRm.GetString("00181"), _
                New String() {strLocateErrorAt, Today.ToShortDateString})
            ' Tab cells sit at even positions (2*i) because a separator follows each tab. All
            ' panels are hidden and tabs reset before the chosen sheet is shown.
            If CType(txtCurSheet.Value, Double) <> iColIndex Then
                txtCurSheet.Value = CStr(iColIndex)
                For i = 0 To nLen - 1
                    trSheets.Cells(2 * i).Attributes.Add("class", "LeftNavOff")
                    Dim ResultPanel As WebControls.Panel
                    ResultPanel = CType(PanelMain.FindControl("Panel" & i.ToString), WebControls.Panel)
                    ResultPanel.Style.Item("DISPLAY") = "none"
                Next
                trSheets.Cells(2 * iColIndex).Attributes.Add("class", "LeftNavUp")
                Dim ResultPanel1 As WebControls.Panel
                ResultPanel1 = CType(PanelMain.FindControl("Panel" & iColIndex.ToString), WebControls.Panel)
                ResultPanel1.Style.Item("DISPLAY") = "block"
            End If

            lblErrDesc.Visible = True

            ' False tells btnSave_Click to rebuild the form with the error marks instead of
            ' saving.
            Return False
        Else
            lblErrDesc.Visible = False

            Return True
        End If
    End Function


    '將網格的數據賦值到Xml對象
    'id             ob.id
    'text           ob.value
    'error
    '以上兩個放到cell下
    'readonly
    'maxLength
    '放cstyle下面
    Function updByGrid(ByRef Xml As Xml.XmlDocument, ByRef Snode As Xml.XmlNode, Optional ByVal no As Integer = 0) As Boolean


        '取得網格控件
        Dim Grid As WebControls.DataGrid
        Dim TC As WebControls.TableCell
        Dim TMPControl As System.Web.UI.Control
        ' updByGrid finds Grid<no> by the sheet's position and copies values back into the sheet
        ' XML. Cells with an ID are type-0 text cells and take TC.Text. Other cells are searched
        ' for TextBox and DropDownList children whose IDs match cell ids. Non-blank values of
        ' numeric or date fields are checked, and the cell's error attribute is set to "*" (not
        ' numeric), "**" (not a date) or cleared. Returns True when any error mark was set.
        If Not PanelMain.FindControl("Panel" & no.ToString) Is Nothing Then
            Grid = CType(PanelMain.FindControl("Panel" & no.ToString).FindControl("Grid" & no.ToString), WebControls.DataGrid)
        End If

        If Grid Is Nothing Then Exit Function

        Dim TNode As Xml.XmlNode
        Dim FSNode As Xml.XmlNode
        Dim TmpNode As Xml.XmlNode
        Dim Attr As Xml.XmlAttribute
        Dim CtrlNode As Xml.XmlNode
        Dim CtrlType As String
        Dim tmpDataGridItem As WebControls.DataGridItem
        Dim BoolError As Boolean = False '只有需要加關聯關係才會為true﹐和賦值無關！
        Dim TextError As String = ""


        Dim BaseType As String
        Dim StringValue As String
        Dim FocusItem As WebControls.ListItem

        For Each tmpDataGridItem In Grid.Items '循環每行

            For Each TC In tmpDataGridItem.Cells
                If TC.ID <> "" Then

                    ' The id is searched across all tables of the sheet, so cell ids must be
                    ' unique within one sheet.
                    TNode = Snode.SelectSingleNode("table/cell" & "[./@id='" & TC.ID & "']")
                    If Not TNode Is Nothing Then '該id存在則賦值
                        If CType(TNode.Attributes("type").Value, Double) = 0 Then
                            ''對於普通單元格
                            StringValue = TC.Text
                            TNode.SelectSingleNode("text").InnerText = StringValue
                            TextError = ""
                            '若該欄位需要檢查
                            If StringValue.Trim <> "" Then
                                ' Only fields whose fld child has a baseType are checked; a
                                ' non-blank value assumes the fld child exists.
                                If Not TNode.SelectSingleNode("fld").Attributes("baseType") Is Nothing Then
                                    BaseType = TNode.SelectSingleNode("fld").Attributes("baseType").Value
                                    If BaseType = CStr(esTypeNum) Then
                                        If Not IsNumeric(StringValue) Then
                                            TextError = "*"
                                        End If
                                    ElseIf BaseType = CStr(esTypeDate) Then

                                        If Not IsDate(StringValue) Then

                                            TextError = "**"
                                        End If
                                    End If
                                End If
                            End If
                            If TextError <> "" Then
                                BoolError = True
                                If Not TNode.Attributes("error") Is Nothing Then
                                    TNode.Attributes("error").Value = TextError
                                Else
                                    Attr = Xml.CreateAttribute("error")
                                    Attr.Value = TextError
                                    TNode.Attributes.Append(Attr)
                                End If
                            Else
                                If Not TNode.Attributes("error") Is Nothing Then
                                    TNode.Attributes("error").Value = ""
                                End If
                            End If


                        End If

                    End If
                Else
                    For Each TMPControl In TC.Controls
                        TNode = Snode.SelectSingleNode("table/cell" & "[./@id='" & TMPControl.ID & "']")
                        If Not TNode Is Nothing Then '該id存在則賦值
                            CtrlNode = TNode.SelectSingleNode("text")
                            ' The lowercase type name selects the branch. LinkButtons, Labels and
                            ' HtmlButtons in the same cell have no matching cell id, or are simply
                            ' not copied.
                            CtrlType = TMPControl.GetType().Name.ToLower()
                            If CtrlType = "textbox" Then
                                CtrlNode.InnerText = CType(TMPControl, WebControls.TextBox).Text
                            ElseIf CtrlType = "dropdownlist" Then

                                CtrlNode.InnerText = CType(TMPControl, WebControls.DropDownList).SelectedItem.Text

                                ''思考單一選項
                                TmpNode = TNode.SelectSingleNode("options")
                                ' When options carries a non-empty formula attribute, its option
                                ' elements are rebuilt from the list's current items, so the XML
                                ' stores the list as it was posted.
                                If Not TmpNode.Attributes("formula") Is Nothing Then
                                    If TmpNode.Attributes("formula").Value <> "" Then '有計算公式的選項清單不處理
                                        TmpNode.InnerXml = ""
                                        For Each FocusItem In CType(TMPControl, WebControls.DropDownList).Items
                                            FSNode = Xml.CreateElement("option")
                                            FSNode.InnerText = FocusItem.Text
                                            TmpNode.AppendChild(FSNode)
                                        Next
                                    End If
                                End If
                            End If

                            StringValue = CtrlNode.InnerText
                            '對於普通單元格
                            CtrlNode = Nothing
                            TextError = ""
                            '若該欄位需要檢查
                            If StringValue.Trim <> "" Then
                                If Not TNode.SelectSingleNode("fld").Attributes("baseType") Is Nothing Then
                                    BaseType = TNode.SelectSingleNode("fld").Attributes("baseType").Value
                                    If BaseType = CStr(esTypeNum) Then
                                        If Not IsNumeric(StringValue) Then
                                            TextError = "*"
                                        End If
                                    ElseIf BaseType = CStr(esTypeDate) Then

                                        If Not IsDate(StringValue) Then

                                            TextError = "**"
                                        End If
                                    End If
                                End If
                            End If
                            If TextError <> "" Then
                                BoolError = True
                                If Not TNode.Attributes("error") Is Nothing Then
                                    TNode.Attributes("error").Value = TextError
                                Else
                                    Attr = Xml.CreateAttribute("error")
                                    Attr.Value = TextError
                                    TNode.Attributes.Append(Attr)
                                End If
                            Else
                                If Not TNode.Attributes("error") Is Nothing Then
                                    TNode.Attributes("error").Value = ""
                                End If
                            End If

                        End If
                    Next
                End If
            Next
        Next
        Return BoolError

    End Function


    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '請勿過程化工作流程代碼﹐否則機制絕對崩潰﹗﹗﹗
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Sub setValByXML(ByVal oRoot As Xml.XmlElement)
        ' Pushes the XML text back into every sheet's controls, after postback handlers may have
        ' changed the XML. The guard tests mBookRoot while the loop uses oRoot; both are the same
        ' element when called from PreRender.
        If mBookRoot Is Nothing Then Exit Sub
        If PanelMain.Controls.Count = 0 Then Exit Sub

        Dim i, nLen As Integer '每張表(sheet)

        Try
            nLen = oRoot.ChildNodes.Count '外層sheets的數量
            For i = 0 To nLen - 1
                Call setCellValue(oRoot.ChildNodes(i), i)
            Next
        Catch exy As System.Xml.XmlException
            errWindow.errDebug(Me, exy.LineNumber, exy.Message, True)
            Call Me.delBtnSave()
            Exit Sub
        End Try

    End Sub
    ''' <summary>
    ''' Mirrors updByGrid in the other direction. Type-0 cells with an ID get their text; TextBoxes
    ''' get their text. DropDownLists with a non-empty options formula are refilled from XML, and
    ''' the item whose text equals the stored value is selected.
    ''' </summary>
    Sub setCellValue(ByVal Snode As Xml.XmlNode, Optional ByVal no As Integer = 0)

        Dim Grid As WebControls.DataGrid
        Dim TmpNode As Xml.XmlNode
        Dim tmpOptNode As Xml.XmlNode
        Dim tmpNode2 As Xml.XmlNode
        Dim TC As WebControls.TableCell
        Dim CtrlType As String
        Dim ITEM As System.Web.UI.Control
        Dim tmpDataGridItem As WebControls.DataGridItem
        Dim tmpListItem As WebControls.ListItem


        If Not PanelMain.FindControl("Panel" & no.ToString) Is Nothing Then
            Grid = CType(PanelMain.FindControl("Panel" & no.ToString).FindControl("Grid" & no.ToString), WebControls.DataGrid)
        End If

        If Grid Is Nothing Then Exit Sub

        For Each tmpDataGridItem In Grid.Items
            For Each TC In tmpDataGridItem.Cells
                If TC.ID <> "" Then
                    TmpNode = Snode.SelectSingleNode("table/cell" & "[./@id='" & TC.ID & "']")
                    If Not TmpNode Is Nothing Then '該id存在則賦值
                        If CType(TmpNode.Attributes("type").Value, Double) = 0 Then
                            TC.Text = TmpNode.SelectSingleNode("text").InnerText
                        End If
                    End If
                Else
                    For Each ITEM In TC.Controls
                        TmpNode = Snode.SelectSingleNode("table/cell" & "[./@id='" & ITEM.ID & "']")
                        CtrlType = ITEM.GetType().Name.ToLower()
                        ' Only the TextBox and DropDownList branches read TmpNode, so buttons and
                        ' error Labels in the same cell, which match no cell id, are passed over.
                        If CtrlType = "textbox" Then
                            CType(ITEM, WebControls.TextBox).Text = TmpNode.SelectSingleNode("text").InnerText
                        ElseIf CtrlType = "dropdownlist" Then
                            tmpOptNode = TmpNode.SelectSingleNode("options")

                            If Not tmpOptNode.Attributes("formula") Is Nothing Then
                                If tmpOptNode.Attributes("formula").Value <> "" Then '有計算公式的選項清單不處理
                                    CType(ITEM, WebControls.DropDownList).Items.Clear()
                                    For Each tmpNode2 In tmpOptNode
                                        Dim newListItem As New System.Web.UI.WebControls.ListItem(tmpNode2.InnerText)
                                        CType(ITEM, WebControls.DropDownList).Items.Add(newListItem)
                                    Next
                                End If
                            End If

                            If CType(ITEM, WebControls.DropDownList).Items.Count > 0 Then

                                ' Clearing the selection first leaves nothing selected when no
                                ' item's text matches the stored value.
                                CType(ITEM, WebControls.DropDownList).SelectedIndex = -1

                                tmpListItem = CType(ITEM, WebControls.DropDownList).Items.FindByText( _
                                TmpNode.SelectSingleNode("text").InnerText)
                                If Not tmpListItem Is Nothing Then tmpListItem.Selected = True

                            End If
                        End If
                    Next
                End If
            Next
        Next

    End Sub
    ''' <summary>
    ''' Generates browser VBScript for client formulas (type 0). setFClient creates a
    ''' "cal&lt;resultClientId&gt;" sub for each formula in mFSHash. setParaClient then adds "call
    ''' cal&lt;id&gt;" lines to mReHash for each operand control. Each mReHash entry becomes "sub
    ''' &lt;operandId&gt;_onchange", which IE's VBScript binds to that element's change event by
    ''' name, so editing an operand recomputes every formula that uses it.
    ''' </summary>
    Sub setClientFsByXML(ByVal oRoot As Xml.XmlElement)
        If oRoot Is Nothing Then Exit Sub

        Dim i, nLen As Integer
        Dim sheetNodes As Xml.XmlNodeList
        Dim FNode As Xml.XmlNode
        Dim PNode As Xml.XmlNode

        Try
            ' Both maps start empty, so each sub name is emitted once.
            mReHash.Clear()
            mFSHash.Clear()

            ' The order is required: setFClient fills mClientIdHash and mFSHash, which
            ' setParaClient reads.
            sheetNodes = oRoot.SelectNodes("formula[@type='0']")
            nLen = sheetNodes.Count
            For i = 0 To nLen - 1
                FNode = sheetNodes(i)
                setFClient(FNode)
            Next


            sheetNodes = oRoot.SelectNodes("formula/paras/para[../../@type='0']")
            nLen = sheetNodes.Count
            For i = 0 To nLen - 1
                PNode = sheetNodes(i)
                setParaClient(PNode)
            Next


            Dim key As String
            Dim dicEnum As System.Collections.IDictionaryEnumerator = mReHash.GetEnumerator()
            Dim trSb As New system.Text.StringBuilder()
            Dim trSb2 As New system.Text.StringBuilder()
            While dicEnum.MoveNext()
                key = CType(dicEnum.Key, System.String)
                With trSb
                    .Append("sub " + key + "_onchange" + vbCrLf)
                    .Append("on error resume next " + vbCrLf)
                    ' With "on error resume next", a failing call leaves the rest of the change
                    ' handler running.
                    .Append(dicEnum.Value.ToString() + vbCrLf)
                    .Append("end sub" + vbCrLf)
                End With
            End While

            Dim traceStr As String = trSb.ToString()
            trSb = Nothing

            dicEnum = mFSHash.GetEnumerator()
            trSb = New system.Text.StringBuilder()

            With trSb
                While dicEnum.MoveNext()
                    key = CType(dicEnum.Key, String)
                    .Append("sub cal" + key + vbCrLf)
                    .Append("dim oCal" + vbCrLf)
                    .Append("dim sSpec,result,theDoc " + vbCrLf)
                    .Append("set theDoc = document " + vbCrLf)
                    .Append("on error resume next " + vbCrLf)
                    ' Each calculation sub creates the ESCalculator.Calculator object in the
                    ' browser, evaluates the built sSpec, and releases the object.
                    .Append("set oCal = createobject(""ESCalculator.Calculator"")" + vbCrLf)
                    .Append(dicEnum.Value.ToString() + vbCrLf)
                    .Append("set oCal = nothing" + vbCrLf)
                    .Append("set theDoc = nothing" + vbCrLf)
                    .Append("end sub" + vbCrLf)
                End While
            End With

            traceStr += trSb.ToString()
            trSb = Nothing

            If traceStr <> "" Then
                ' The script is registered only when at least one sub was produced.
                errWindow.innerScript(Me, traceStr, "vbscript", "showChgClientScript", True, 0)
            End If

        Catch exy As System.Xml.XmlException
            errWindow.errDebug(Me, exy.LineNumber, exy.Message, True)
            Call Me.delBtnSave()
        Catch ex As Exception
            ' An exception from setFClient, such as two client formulas targeting the same
            ' control, is reported with code -949 and disables saving.
            errWindow.errDebug(Me, "-949", ex.Message, True)
            Call Me.delBtnSave()
        End Try
    End Sub
    ''' <summary>
    ''' For every operand of a server formula (type 1), setParaServer wires its control to post back
    ''' on change and run refresh.
    ''' </summary>
    Sub setServerFsByXML(ByVal oRoot As Xml.XmlElement)
        If mFsRoot Is Nothing Then Exit Sub

        Dim i, nLen As Integer
        Dim sheetNodes As Xml.XmlNodeList
        Dim PNode As Xml.XmlNode

        Try
            mServerFsHash.Clear()
            sheetNodes = oRoot.SelectNodes("formula/paras/para[../../@type='1']")
            nLen = sheetNodes.Count
            For i = 0 To nLen - 1
                PNode = sheetNodes(i)
                setParaServer(PNode.Attributes("sheet").Value, PNode.Attributes("cell").Value)
            Next

        Catch exy As System.Xml.XmlException
            errWindow.errDebug(Me, exy.LineNumber, exy.Message, True)
            Call Me.delBtnSave()
        Catch ex As Exception
            errWindow.errDebug(Me, "-949", ex.Message, True)
            Call Me.delBtnSave()
        End Try
    End Sub
    ''' <summary>
    ''' Finds the operand control by searching each DataGridItem, since each item is its own naming
    ''' container. TextBoxes and DropDownLists get AutoPostBack plus the refresh handler; plain
    ''' table cells get nothing, as the user cannot change them. A "sheet!cell" key already present
    ''' is skipped, so a control shared by several formulas is wired once.
    ''' </summary>
    Sub setParaServer(ByVal sSheet As String, ByVal sCell As String)
        Dim tempControl As Object = New Object()
        Dim TmpGridItem As WebControls.DataGridItem

        If mServerFsHash.ContainsKey(sSheet & "!" & sCell) Then Exit Sub

        mServerFsHash.Add(sSheet & "!" & sCell, "1")


        For Each TmpGridItem In CType(PanelMain.FindControl("panel" & sSheet).FindControl("Grid" & sSheet), WebControls.DataGrid).Items
            tempControl = TmpGridItem.FindControl(sCell)
            If Not tempControl Is Nothing Then Exit For
        Next

        If tempControl Is Nothing Then Exit Sub

        Dim tempType As String
        tempType = tempControl.GetType().Name.ToLower()

        If tempType = "tablecell" Then
        ElseIf tempType = "textbox" Then
            CType(tempControl, WebControls.TextBox).AutoPostBack = True
            AddHandler CType(tempControl, WebControls.TextBox).TextChanged, AddressOf refresh
        ElseIf tempType = "dropdownlist" Then
            CType(tempControl, WebControls.DropDownList).AutoPostBack = True
            AddHandler CType(tempControl, WebControls.DropDownList).SelectedIndexChanged, AddressOf refresh
        End If
    End Sub

    ''' <summary>
    ''' Change handler for server-formula operands. It first copies all posted values into the XML,
    ''' then recomputes the formulas that use the changed cell and stores the result in Session.
    ''' PreRender then writes the new values back into the controls.
    ''' </summary>
    Sub refresh(ByVal sender As Object, ByVal e As System.EventArgs)

        updNodeValue(mBookXml, mBookRoot)
        Session("XML") = mBookRoot.OuterXml

        Dim sId As String = sender.id
        Dim sheetCell As String


        ' The parent chain leads to the DataGrid: a TableCell sits three levels below it and a
        ' control inside a cell four levels. Substring(4) of "Grid2" gives the sheet number "2".
        If sender.GetType().Name.ToLower() = "tablecell" Then
            sheetCell = sender.parent.parent.parent.id.ToString.Substring(4)
        Else
            sheetCell = sender.parent.parent.parent.parent.id.ToString.Substring(4)
        End If
        Try
            Call updXMLAtServer(mFsRoot, mBookRoot, sheetCell, sId)
            Session("XML") = mBookRoot.OuterXml

        Catch exy As System.Xml.XmlException
            errWindow.errDebug(Me, exy.LineNumber, exy.Message, True)

        Catch ex As Exception
            errWindow.errDebug(Me, "-1029", ex.Message, True)
        End Try
    End Sub
    ''' <summary>
    ''' Re-evaluates every formula that has a parameter at this sheet and cell, of either type,
    ''' through setFValue in document order.
    ''' </summary>
    Sub updXMLAtServer(ByVal Root As Xml.XmlElement, ByRef BRoot As Xml.XmlElement, ByVal Sheet As String, ByVal Cell As String)
        Dim ParaNodes As Xml.XmlNodeList
        Dim ParaNode As Xml.XmlNode
        Dim FNode As Xml.XmlNode
        ParaNodes = Root.SelectNodes("formula/paras/para[@sheet='" & Sheet & "' and @cell='" & Cell & "']")
        For Each ParaNode In ParaNodes
            FNode = ParaNode.ParentNode.ParentNode
            setFValue(FNode, Root, BRoot)
        Next

    End Sub

    ''' <summary>
    ''' Evaluates one formula on the server. Each {sheet!cell} placeholder in its text is replaced
    ''' by that cell's current XML text (quoted when needed), the ESCalculator.Calculator evaluates
    ''' the result, and with action "0" the answer is written to the result cell's text. When the
    ''' result cell is itself an operand, updXMLAtServer is called for it, so dependent formulas
    ''' update in turn.
    ''' </summary>
    Sub setFValue(ByVal FNode As Xml.XmlNode, ByVal Root As Xml.XmlElement, ByRef BRoot As Xml.XmlElement)
        Dim ReSheet As String
        Dim ReCell As String
        Dim Text As String
        Dim TmpNode As Xml.XmlNode
        Dim PNode As Xml.XmlNode
        Dim CNode As Xml.XmlNode
        Dim PSheet As String
        Dim PCell As String
        Dim factor As String
        Dim Action As String
        Dim PSpec As String

        ReSheet = FNode.Attributes("resultSheet").Value
        ReCell = FNode.Attributes("resultCell").Value
        Text = FNode.SelectSingleNode("text").InnerText
        TmpNode = FNode.SelectSingleNode("paras")


        For Each PNode In TmpNode.ChildNodes
            PSheet = PNode.Attributes("sheet").Value
            PCell = PNode.Attributes("cell").Value
            PSpec = "{" & PSheet & "!" & PCell & "}"



            ' The sheet attribute is the 0-based position of the sheet among the workbook root's
            ' children.
            CNode = BRoot.ChildNodes(CType(PSheet, Integer))
            TmpNode = CNode.SelectSingleNode("table/cell/text[../@id='" & PCell & "']")

            factor = ""
            If Not TmpNode Is Nothing Then
                factor = TmpNode.InnerText
            End If


            ' Non-numeric text is always quoted. Numeric or empty text is quoted only when
            ' isString reports a non-numeric, non-logical field. Example: "{0!A1}+{0!B1}" with A1
            ' = "2" and B1 = "3" in numeric fields gives "2+3".
            If Not IsNumeric(factor) And factor <> "" Then
                factor = """" & factor & """"
            Else

                If isString(CType(PSheet, Integer), PCell) Then
                    factor = """" & factor & """"
                End If
            End If
            Text = Replace(Text, PSpec, factor)
        Next


        Dim Cal As ESCalculator.Calculator = New ESCalculator.Calculator
        Cal.ServerName = Session("ServerName")
        Cal.DBName = Session("DBName")

        ' Quoted string results are unwrapped; for example, a result of "abc" in quotes is stored
        ' as abc.
        Text = CStr(Cal.Calculate(Text))

        If Left(Text, 1) = """" And Right(Text, 1) = """" Then
            Text = Text.Substring(1, Text.Length - 2)
        End If

        Action = FNode.Attributes("action").Value

        ' Action "1" writes nothing back on the server side.
        If Action = "0" Then
            CNode = BRoot.ChildNodes(CType(ReSheet, Integer))
            TmpNode = CNode.SelectSingleNode("table/cell/text[../@id='" & ReCell & "']")
            If Not TmpNode Is Nothing Then
                TmpNode.InnerText = Text
            End If

        ElseIf Action = "1" Then

        End If

        Dim RootNode As Xml.XmlNode
        Dim RNodes As Xml.XmlNodeList
        ' FNode's parent is the formula root, so the query finds every formula that uses this
        ' result cell as an operand.
        RootNode = FNode.ParentNode
        '查找
        RNodes = RootNode.SelectNodes("formula/paras/para[@sheet='" & ReSheet & "'and @cell='" & ReCell & "']")
        If RNodes.Count > 0 Then updXMLAtServer(Root, BRoot, ReSheet, ReCell)

    End Sub

    ''' <summary>
    ''' Links one client-formula operand to its formula's calculation sub. Operands also used by a
    ''' server formula are skipped, because their change already posts back. The result and operand
    ''' client IDs come from mClientIdHash, which setFClient filled.
    ''' </summary>
    Sub setParaClient(ByVal PNode As Xml.XmlNode)
        Dim ParaNodes As Xml.XmlNodeList
        Dim FCtrlId As String
        Dim PCtrlId As String
        Dim ReSheet As String
        Dim ReCell As String
        Dim PSheet As String
        Dim PCell As String
        Dim newarray As Object
        ParaNodes = mFsRoot.SelectNodes("formula/paras/para[../../@type='1' and @sheet='" & PNode.Attributes("sheet").Value & "' and @cell='" & PNode.Attributes("cell").Value & "']")
        If ParaNodes.Count > 0 Then Exit Sub


        ReSheet = PNode.ParentNode.ParentNode.Attributes("resultSheet").Value
        ReCell = PNode.ParentNode.ParentNode.Attributes("resultCell").Value
        newarray = Split(mClientIdHash(ReSheet & "!" & ReCell), "|")
        FCtrlId = newarray(0)

        PSheet = PNode.Attributes("sheet").Value
        PCell = PNode.Attributes("cell").Value
        newarray = Split(mClientIdHash(PSheet & "!" & PCell), "|")
        PCtrlId = newarray(0)


        If IsNothing(PCtrlId) Then
            Throw New Exception(PNode.Attributes("sheet").Value & "!" & PNode.Attributes("cell").Value & " " & mRm.GetString("00157"))
        End If
        ' An empty ID means no control was recorded for that operand, so no change hook is added.
        If PCtrlId = "" Then Exit Sub


        ' Only formulas that received a calculation sub get a call. A second formula on the same
        ' operand appends another call line.
        If mFSHash.ContainsKey(FCtrlId) Then
            If mReHash.ContainsKey(PCtrlId) = False Then
                mReHash.Add(PCtrlId, "call cal" + FCtrlId)
            Else
                mReHash(PCtrlId) &= vbCr & "call cal" & FCtrlId
            End If
        End If

    End Sub

    ''' <summary>
    ''' Builds the VBScript body of sub cal&lt;resultClientId&gt;. It resolves and caches the client
    ''' ID and type of the result and operand controls, turns the formula text into a VBScript
    ''' string expression assigned to sSpec, then adds the Calculate call and the assignment to the
    ''' result control. Any control that cannot be found ends the method without adding the formula.
    ''' </summary>
    Sub setFClient(ByVal FNode As Xml.XmlNode)
        Dim array As Object
        Dim ReSheet As String
        Dim ReCell As String
        Dim FCtrlId As String
        Dim FCtrlType As String
        Dim FText As String
        Dim tmpObjControl As Object
        Dim Tmp As String
        Dim TmpFS As String
        Dim Action As String
        Dim objTag As String
        Dim PNode As Xml.XmlNode
        Dim tmpNode1 As Xml.XmlNode
        Dim RootNode As Xml.XmlNode
        Dim BSpec As String
        Dim RNodes As Xml.XmlNodeList
        Dim PSheet As String
        Dim PCell As String
        Dim PCtrlId As String
        Dim Spec As String
        Dim PCtrlType As String
        Dim tmpDataGridItem As WebControls.DataGridItem

        ReSheet = FNode.Attributes("resultSheet").Value
        ReCell = FNode.Attributes("resultCell").Value
        FText = FNode.SelectSingleNode("text").InnerText

        If mClientIdHash.ContainsKey(ReSheet & "!" & ReCell) = True Then
            array = Split(mClientIdHash(ReSheet & "!" & ReCell), "|")
            FCtrlId = array(0)
            FCtrlType = array(1)
        Else
            tmpObjControl = New Object()
            If PanelMain.FindControl("panel" & ReSheet) Is Nothing Then
                Exit Sub
            End If
            If PanelMain.FindControl("panel" & ReSheet).FindControl("Grid" & ReSheet) Is Nothing Then
                Exit Sub
            End If
            For Each tmpDataGridItem In CType(PanelMain.FindControl("panel" & ReSheet).FindControl("Grid" & ReSheet), WebControls.DataGrid).Items
                tmpObjControl = tmpDataGridItem.FindControl(ReCell)
                If Not tmpObjControl Is Nothing Then Exit For
            Next

            If tmpObjControl Is Nothing Then Exit Sub

            FCtrlId = tmpObjControl.ClientID
            FCtrlType = tmpObjControl.GetType().Name.ToLower()
            mClientIdHash.Add(ReSheet & "!" & ReCell, FCtrlId & "|" & FCtrlType)
        End If

        Tmp = "result = oCal.Calculate(sSpec) " & vbCrLf
        Tmp = Tmp & "result = clearDblMarks(result) " & vbCrLf
        ' The target property depends on the control: a table cell takes innerText, and a TextBox
        ' or DropDownList takes value. Action "1" always writes innerText.
        Tmp = Tmp & "theDoc.all(""" & FCtrlId & """)."
        Action = FNode.Attributes("action").Value
        If Action = "0" Then
            objTag = FCtrlType.ToLower
            If objTag = "tablecell" Then
                Tmp = Tmp & "innerText"
            ElseIf objTag = "textbox" Then
                Tmp = Tmp & "value"
            ElseIf objTag = "dropdownlist" Then
                Tmp = Tmp & "value"
            End If

        ElseIf Action = "1" Then

            Tmp = Tmp & "innerText"
        End If
        Tmp = Tmp & " = result" & vbCrLf

        TmpFS = FText
        ' The placeholders replaced below are those left in the text returned by
        ' publicCls.instead.
        TmpFS = publicCls.instead(TmpFS, 2)
        PNode = FNode.SelectSingleNode("paras")
        Dim bIsString As Boolean

        For Each tmpNode1 In PNode.ChildNodes

            PSheet = tmpNode1.Attributes("sheet").Value
            PCell = tmpNode1.Attributes("cell").Value
            BSpec = "{" & PSheet & "!" & PCell & "}"


            If mClientIdHash.ContainsKey(PSheet & "!" & PCell) = True Then
                array = Split(mClientIdHash(PSheet & "!" & PCell), "|")
                PCtrlId = array(0)
                PCtrlType = array(1)
            Else
                tmpObjControl = New Object()
                If PanelMain.FindControl("panel" & PSheet) Is Nothing Then
                    Exit Sub
                End If
                If PanelMain.FindControl("panel" & PSheet).FindControl("Grid" & PSheet) Is Nothing Then
                    Exit Sub
                End If
                For Each tmpDataGridItem In CType(PanelMain.FindControl("panel" & PSheet).FindControl("Grid" & PSheet), WebControls.DataGrid).Items
                    tmpObjControl = tmpDataGridItem.FindControl(PCell)
                    If Not tmpObjControl Is Nothing Then Exit For
                Next

                If tmpObjControl Is Nothing Then Exit Sub

                PCtrlId = tmpObjControl.ClientID
                PCtrlType = tmpObjControl.GetType().Name.ToLower()
                mClientIdHash.Add(PSheet & "!" & PCell, PCtrlId & "|" & PCtrlType)
            End If
            bIsString = isString(CType(PSheet, Integer), PCell)
            ' A string operand is wrapped in escaped quotes inside the literal. A numeric one is
            ' spliced out of the literal as isNeg(...) so its value is joined in at run time.
            If bIsString Then
                Spec = """"""" & theDoc.all(""" & PCtrlId & """)."
            Else
                Spec = """ & isNeg(theDoc.all(""" & PCtrlId & """)."
            End If
            objTag = PCtrlType.ToLower()
            If objTag = "tablecell" Then
                Spec = Spec & "innerText"
            ElseIf objTag = "textbox" Then
                Spec = Spec & "value"
            ElseIf objTag = "dropdownlist" Then
                Spec = Spec & "value"
            End If
            If bIsString Then
                Spec = Spec & " & """""""
            Else
                Spec = Spec & ") & """
            End If
            TmpFS = Replace(TmpFS, BSpec, Spec)
        Next

        If Left(TmpFS, 5) = """"""" & " Then
            TmpFS = """" & TmpFS
        ElseIf Left(TmpFS, 4) = """ & " Then
            TmpFS = Mid(TmpFS, 4)
        Else
            TmpFS = """" & TmpFS
        End If

        If Right(TmpFS, 5) = " & """"""" Then
            TmpFS = TmpFS & """"
        ElseIf Right(TmpFS, 4) = " & """ Then
            TmpFS = Left(TmpFS, Len(TmpFS) - 4)
        Else
            TmpFS = TmpFS & """"
        End If

        TmpFS = "sSpec=" & TmpFS & vbCrLf

        TmpFS = TmpFS & Tmp
        RootNode = FNode.ParentNode
        RNodes = RootNode.SelectNodes("formula/paras/para[@sheet='" & ReSheet & "' and @cell='" & ReCell & "']")

        ' When the result cell is itself an operand, the sub ends by calling the result control's
        ' _onchange, so chained client formulas recompute.
        If RNodes.Count > 0 Then
            '查找
            TmpFS = TmpFS & vbCrLf & "call " & FCtrlId & "_onchange"
        End If

        ' Hashtable.Add throws if two client formulas target the same control. setClientFsByXML's
        ' general handler then reports the error.
        mFSHash.Add(FCtrlId, TmpFS)

    End Sub


    '******************************************************
    '功能：判斷網格的行號列號是否超過了界限
    Public Function chkGridRCIndex(ByVal Grid As WebControls.DataGrid, _
        Optional ByVal RIndex As Integer = 0, _
        Optional ByVal CIndex As Integer = 0, _
        Optional ByVal desc As String = "") As Boolean
        ' Returns False after reporting when the row is outside the grid or the column is outside
        ' that row's Cells. Hidden span cells still count toward Cells.Count.
        If RIndex > (Grid.Items.Count - 1) Or RIndex < 0 Then
            errWindow.errDebug(Me, -101101, desc & Grid.ID & mRm.GetString("00158") & RIndex.ToString + mRm.GetString("00159") + (Grid.Items.Count - 1).ToString, True)
            Return False
        End If

        '对列号进行越界检查
        If CIndex > (Grid.Items(RIndex).Cells.Count - 1) Or CIndex < 0 Then
            errWindow.errDebug(Me, -101101, desc & Grid.ID & mRm.GetString("00160") & RIndex.ToString & mRm.GetString("00161") + CIndex.ToString + mRm.GetString("00159") + (Grid.Items(RIndex).Cells.Count - 1).ToString, True)
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' On validation errors, the XML with its error attributes is stored and the form rebuilt, so
    ''' the red marks appear and nothing is saved. Otherwise dates are written back as numbers,
    ''' commas are normalized if enabled, and the browser is redirected to save.aspx with the
    ''' identifiers. Response.Redirect ends the request here.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        If Not updNodeValue(mBookXml, mBookRoot) Then
            Session("XML") = mBookRoot.OuterXml

            '賦值
            setFormByXML(mBookRoot)
            Exit Sub
        End If
        Session("XML") = mBookRoot.OuterXml


        '日期處理
        setValueByDate(mBookRoot)
        '欄位值是否存入數據庫時要去千分位
        If miIfHasComma = 1 Then
            RemoveComma(mBookRoot)
        End If

        Session("XML") = mBookRoot.OuterXml
        Dim sUrl As String
        sUrl = "save.aspx?repref=" & ViewState("repref") & _
            "&wiId=" & ViewState("wiId") & _
            "&wiNo=" & ViewState("wiNo") & _
            "&rcId=" & ViewState("rcId")
        If ViewState("aepUrl") <> "" Then
            ' aepUrl is URL-encoded so its own query string survives as one parameter.
            sUrl += "&aepUrl=" & Server.UrlEncode(CStr(ViewState("aepUrl")))
        End If
        Response.Redirect(sUrl)
    End Sub

    Private Sub btnLeave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLeave.Click
        Dim Item As ESWorkFlow.workItem
        Item = New ESWorkFlow.workItem
        Item.Connect(Session("ServerName"), Session("DBName"))

        '檢項狀態﹐存值、設置完成標識符
        If Not Item.checkIn(ViewState("wiId")) Then
            errWindow.errDebug(Me, Item.ErrNumber - vbObjectError, Item.ErrDescription, True)
        End If

    End Sub
    ''' <summary>
    ''' Copies the posted values, then re-evaluates every server formula (type 1) in document order.
    ''' Each setFValue also cascades to formulas that depend on its result.
    ''' </summary>
    Private Sub btnAppFormula_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAppFormula.Click
        '保存輸入值﹐重算服務器公式
        updNodeValue(mBookXml, mBookRoot)
        If Not mFsRoot Is Nothing Then
            For Each FNode As Xml.XmlNode In mFsRoot.SelectNodes("formula[@type='1']")
                setFValue(FNode, mFsRoot, mBookRoot)
            Next
        End If
        Session("XML") = mBookRoot.OuterXml
    End Sub
    Sub refreshChart(ByVal sender As Object, ByVal e As System.EventArgs)
        '刷新曲線欄位值
        updNodeValue(mBookXml, mBookRoot)
        Session("XML") = mBookRoot.OuterXml

        '定位曲線圖
        Dim chartsxml As New Xml.XmlDocument
        Dim chartsroot As System.Xml.XmlElement
        Dim nodeList As System.Xml.XmlNodeList, node As System.Xml.XmlNode
        Dim sheetId As String


        ' The part of the sender's parent ID after its first five characters is used as the sheet
        ' number in the chart query.
        sheetId = sender.parent.id.ToString.Substring(5)
        chartsxml.LoadXml(Session("charts"))
        chartsroot = chartsxml.DocumentElement
        ' The sheet value is not quoted, so XPath compares @sheet numerically.
        nodeList = chartsroot.SelectNodes("chart[@sheet=" & sheetId & "]")
        For Each node In nodeList
            ' Every chart on that sheet takes the type selected in the cboChartType list of the
            ' same parent, and the charts are rendered again from the updated XML.
            node.SelectSingleNode("chartType").InnerText = CType(sender.parent.findcontrol("cboChartType"), WebControls.DropDownList).SelectedItem.Value
        Next
        Session("charts") = chartsroot.OuterXml
        ESWeb.inc.chartCLs.setCharts(Me, Session("charts"), mBookRoot, AddressOf Me.refreshChart)
    End Sub
    ''' <summary>
    ''' Handles the insert/delete buttons. Posted values are saved first. The sheet number comes
    ''' from the Grid four parents above the button, and CommandArgument is the 1-based row or
    ''' column. Insert passes the work to inc.fsCls.InsertRC and reloads the workbook and formulas
    ''' it returns. Delete blanks the matching cells and recomputes dependent formulas; the row or
    ''' column itself stays.
    ''' </summary>
    Sub btnNewDelCR(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.CommandEventArgs)
        Dim strAct As String
        updNodeValue(mBookXml, mBookRoot)
        Session("XML") = mBookRoot.OuterXml
        Dim iRowIndex As Integer 'R序号,C 关键字
        Dim iColIndex As Integer
        iRowIndex = CType(e.CommandArgument, Integer)

        iColIndex = CType(sender.parent.parent.parent.parent.id.ToString().Substring(4), Integer)
        strAct = Left(e.CommandName, 6)
        Dim commFlag As String = Mid(e.CommandName, 7, 1)
        Dim commId As String = Mid(e.CommandName, 8)

        If strAct = "insert" Then
            '增加
            Dim strXML As String
            Dim strFormula As String
            ' setFormByXML runs only when InsertRC returns a non-empty workbook string; server
            ' wiring is redone only when a new formula string comes back.
            If inc.fsCls.InsertRC(iRowIndex, iColIndex, commId, _
                mBookXml, mBookRoot, mFsXml, mFsRoot, commFlag, _
                strXML, strFormula) Then

                If strXML.Trim() <> "" Then
                    Session("XML") = strXML
                    setFormByXML(mBookRoot)
                End If

                '重置FsObj
                If strFormula.Trim() <> "" Then
                    Session("formula") = strFormula
                    mFsXml = New Xml.XmlDocument
                    mFsXml.LoadXml(strFormula)
                    mFsRoot = mFsXml.DocumentElement
                    setServerFsByXML(mFsRoot)
                End If
            End If
        ElseIf strAct = "delete" Then
            '刪除行列 
            Dim objNode As Xml.XmlNode
            Dim objNodeList As Xml.XmlNodeList
            Dim strTag As String
            Dim strCell As String
            If mBookRoot Is Nothing Then Exit Sub
            If commFlag = "R" Then
                strTag = "@r1"
            ElseIf commFlag = "C" Then
                strTag = "@c1"
            End If
            ' Matches cells in sheet index iColIndex+1 (1-based) and table commId whose r1 or c1
            ' equals the argument. Example: "deleteR5" with argument "3" on Grid1 blanks the cells
            ' of table 5 in the sheet with index 2 whose r1 is 3.
            objNodeList = mBookRoot.SelectNodes( _
                "sheet/table/cell[../../@index='" & CType(iColIndex + 1, String) & "' and ../@id='" & commId & "' and " & strTag & " = '" & CType(iRowIndex, String) & "']")
            For Each objNode In objNodeList
                objNode.SelectSingleNode("text").InnerText = ""
                strCell = objNode.Attributes("id").Value
                If Not mFsRoot Is Nothing Then
                    ' Formula operands use the 0-based sheet number, which is why iColIndex is
                    ' used here without the +1.
                    Dim fsNodes As XML.XmlNodeList = mFsRoot.SelectNodes( _
                            "formula/paras/para[@sheet='" & CType(iColIndex, String) & "'and @cell='" & strCell & "']")
                    If fsNodes.Count > 0 Then
                        updXMLAtServer(mFsRoot, mBookRoot, CType(iColIndex, String), strCell)
                    End If

                End If
            Next
            Session("XML") = mBookRoot.OuterXml
        End If


    End Sub

    ''' <summary>
    ''' True when the cell's fld has a baseType other than numeric or logical. False when there is
    ''' no workbook, no fld, or no baseType. index is the sheet's position among the root's
    ''' children.
    ''' </summary>
    Overloads Function isString(ByVal index As Integer, ByVal id As String) As Boolean
        If mBookRoot Is Nothing Then Return False

        Dim tmpNode As Xml.XmlNode
        tmpNode = mBookRoot.ChildNodes(index)
        Dim Fld As Xml.XmlNode

        Fld = tmpNode.SelectSingleNode("table/cell/fld[../@id='" & id & "']")

        If Not Fld Is Nothing Then

            If Not Fld.Attributes("baseType") Is Nothing Then
                Dim BaseType As String = Fld.Attributes("baseType").Value
                If CType(BaseType, Double) <> esTypeNum And CType(BaseType, Double) <> esTypeLogic Then
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' For date fields whose text carries a numeric value attribute, publicCls.numToDate converts
    ''' the number, and a result IsDate accepts is written as the server culture's short date. It
    ''' returns True whenever any date field exists, even if none changed.
    ''' </summary>
    Function setDateByValue(ByRef bookRoot As System.Xml.XmlElement) As Boolean
        Dim vNodes As Xml.XmlNodeList = _
            bookRoot.SelectNodes("sheet/table/cell/text[../fld/@baseType='" & CStr(esTypeDate) & "']")
        If vNodes.Count = 0 Then Return False

        Dim vNode As Xml.XmlNode
        Dim tmpValue As String
        Dim sDate As String
        For Each vNode In vNodes
            If vNode.Attributes("value") Is Nothing Then Continue For
            tmpValue = vNode.Attributes("value").Value
            sDate = ""
            If IsNumeric(tmpValue) Then
                sDate = publicCls.numToDate(CType(tmpValue, Double))
            End If
            If IsDate(sDate) Then
                vNode.InnerText = CType(sDate, Date).ToShortDateString
            End If
        Next

        Return True


    End Function

    ''' <summary>
    ''' Reverse of setDateByValue: date fields with non-empty, parseable text get their value
    ''' attribute set from publicCls.dateToNum. The attribute is created through mBookXml, so
    ''' bookRoot must belong to that document.
    ''' </summary>
    Function setValueByDate(ByRef bookRoot As System.Xml.XmlElement) As Boolean
        Dim vNodes As Xml.XmlNodeList = _
            bookRoot.SelectNodes("sheet/table/cell/text[../fld/@baseType='" & CStr(esTypeDate) & "']")
        If vNodes.Count = 0 Then Return False
        Dim tmpValue As String
        Dim vNumber As Double
        Dim vNode As Xml.XmlNode

        Dim vAttr As Xml.XmlAttribute
        For Each vNode In vNodes
            tmpValue = vNode.InnerText
            If tmpValue = "" Then Continue For
            If Not IsDate(tmpValue) Then Continue For
            vNumber = publicCls.dateToNum(tmpValue)
            If vNode.Attributes("value") Is Nothing Then
                vAttr = mBookXml.CreateAttribute("value")
                vAttr.Value = CStr(vNumber)
                vNode.Attributes.Append(vAttr)
            Else
                vNode.Attributes("value").Value = CStr(vNumber)
            End If


        Next
        Return True
    End Function
    ''' <summary>
    ''' For numeric fields with a numeric value attribute, the text becomes the value with thousands
    ''' grouping and up to four decimals. Under a culture with comma grouping, 1234567.5 shows as
    ''' "1,234,567.5". It returns True whenever any numeric field exists.
    ''' </summary>
    Function AddComma(ByRef bookRoot As System.Xml.XmlElement) As Boolean
        Dim vNodes As Xml.XmlNodeList = _
            bookRoot.SelectNodes("sheet/table/cell/text[../fld/@baseType='" & CStr(esTypeNum) & "']")
        If vNodes.Count = 0 Then Return False
        Dim tmpValue As String
        Dim vNumber As String
        Dim vNode As Xml.XmlNode

        For Each vNode In vNodes
            If vNode.Attributes("value") Is Nothing Then

                Continue For
            End If
            tmpValue = vNode.Attributes("value").Value
            If IsNumeric(tmpValue) Then

                vNumber = Format(CType(tmpValue, Double), "###,###,###,###,###.####")
                vNode.InnerText = vNumber
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Text that IsNumeric accepts, including grouped text such as "1,234.5", is converted to a
    ''' Double and stored plainly in the value attribute ("1234.5"). The display text keeps its
    ''' commas.
    ''' </summary>
    Function RemoveComma(ByRef bookRoot As System.Xml.XmlElement) As Boolean
        Dim vNodes As Xml.XmlNodeList = _
            bookRoot.SelectNodes("sheet/table/cell/text[../fld/@baseType='" & CStr(esTypeNum) & "']")
        If vNodes.Count = 0 Then Return False
        Dim tmpValue As String
        Dim vNumber As String
        Dim vNode As Xml.XmlNode

        Dim vAttr As Xml.XmlAttribute
        For Each vNode In vNodes
            tmpValue = vNode.InnerText
            If IsNumeric(tmpValue) Then
                vNumber = CStr(CType(tmpValue, Double))
                If vNode.Attributes("value") Is Nothing Then
                    vAttr = mBookXml.CreateAttribute("value")
                    vAttr.Value = vNumber
                    vNode.Attributes.Append(vAttr)
                Else
                    vNode.Attributes("value").Value = vNumber
                End If
            End If
        Next
        Return True
    End Function
End Class
End Namespace

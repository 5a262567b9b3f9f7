' Shared helpers for Web Forms pages: a row of command link buttons, DropDownList filling and
' selection from SQL or a delimited string, marking the sorted DataGrid column, quote doubling,
' conversion between serial day numbers and date strings, disabling inputs in panels, and filling
' @ placeholders. The list and grid helpers catch their own exceptions and pass the message to
' errWindow.errDebug, with text built by rmFunc from ResourceManager strings found in the page's
' Application under "RM". CreateDropList ends by calling SetDropListValue, and numToDate and
' dateToNum are inverses over the same day origin.
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Text
Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports ES
Imports System.Resources
Public Class publicCls
    Enum SortType
        Asc = 0
        Desc = 1
        NoSort = 2
    End Enum
#Region " 建立功能列表 "
    ''' <summary>
    ''' Rebuilds tr with one centred cell per comma-separated entry of the form
    ''' name:command[:argument[:script[:language]]], then appends a trailing empty cell. Example:
    ''' "Save:save:1:check()" gives a LinkButton with ID save_0, text Save, CommandName save,
    ''' CommandArgument 1 and onclick "javascript:return check();". Every button raises hand through
    ''' its Command event, so the handler tells buttons apart by CommandName. Each entry needs at
    ''' least two parts.
    ''' </summary>
    Public Shared Sub funcBanner(ByVal funcList As String, ByVal bgColor As String, ByVal fontColor As String, ByVal w As Integer, ByRef tr As TableRow, ByVal hand As System.Web.UI.WebControls.CommandEventHandler)
        '建立页面的功能菜单列表
        'funclist的格式：功能按钮名称1:value_control:clientScript:language,功能按钮名称2:....
        '如：<tr id="trFuncList" runat="server"></tr>
        Dim i As Integer
        Dim ary As Array
        Dim count As Integer
        Dim td As TableCell
        ' Clearing first lets the method run again on postback without doubling the buttons.
        tr.Controls.Clear()
        If IsDBNull(funcList) Or (funcList = "") Then Exit Sub
        '根据","拆分字符串
        ary = Split(funcList, ",")
        For i = 0 To ary.GetUpperBound(0)
            Dim arySub As Array
            Dim bu As LinkButton
            Dim script As String
            '根据":"进一步拆分字符串
            arySub = Split(ary(i), ":")
            count = arySub.Length
            bu = New LinkButton
            With bu
                ' Appending the entry index keeps IDs unique when two entries share a command
                ' name.
                .ID = arySub(1) & "_" & i  '按钮id
                .Text = arySub(0)           '按钮名称
                .ForeColor = Drawing.Color.FromName(fontColor) '按钮前景色
                .CommandName = arySub(1)    '保存功能名称
            End With

            If (count >= 3) Then
                bu.CommandArgument = arySub(2)  '如果有值功能，设置"值功能栏位"
            End If

            script = ""
            If count >= 4 Then
                If arySub(3).ToString().Trim() <> "" Then
                    script = "return " + arySub(3) + ";"  '添加脚本
                End If

                If count >= 5 Then
                    ' With vbscript as the language the return prefix is dropped, so the example's
                    ' onclick becomes javascript:vbscript:check();.
                    If String.Compare(arySub(4), "vbscript", True) = 0 And (arySub(3).ToString().Trim() <> "") Then
                        script = arySub(3) + ";"  '添加脚本
                    End If
                End If
            End If

            If script.Trim = "" Then
            Else
                If count >= 5 Then
                    bu.Attributes.Add("onclick", "javascript:" + arySub(4) + ":" + script)
                Else
                    bu.Attributes.Add("onclick", "javascript:" + script)
                End If


            End If


            '添加click事件，调用自定义函数
            AddHandler bu.Command, hand
            '
            td = New TableCell
            With td
                .Width = Unit.Pixel(w)
                .HorizontalAlign = HorizontalAlign.Center
                .Controls.Add(bu)
            End With
            '
            tr.Cells.Add(td)
        Next


        td = New TableCell()
        tr.Cells.Add(td)

        tr.BackColor = Drawing.Color.FromName(bgColor)


    End Sub

#End Region

#Region " DropDownList 控件函数 "

#Region " 建立下拉式列表（conn,strSql,table的第一栏是Value，第二栏是文本的显示内容） "
    ''' <summary>
    ''' Fills the list from a query whose first column is the value and second the text; a
    ''' one-column result uses column 0 for both. An empty result gets one placeholder row with
    ''' value "" and a resource text, which needs a second column to exist. Sorting goes through a
    ''' DataView on sortColumn (default 1, the text), or on column 0 when there is only one column.
    ''' Any failure, a bad query included, leaves a single error item and reports code -518 with the
    ''' control ID, exception message and SQL.
    ''' </summary>
    Public Shared Sub CreateDropList(ByRef objDropDownList As DropDownList, ByVal connString As String, ByVal selectCommandText As String, Optional ByVal defaultVal As String = "", Optional ByVal sortColumn As Integer = 1, Optional ByVal sortTypeValue As publicCls.SortType = publicCls.SortType.Asc)
        'conn:数据库连接字符串
        'strSql: sql语句 select 输出两个字段，一个是value，一个是对应的text值
        'table: 数据表
        'objDropDownList:下拉式控件
        Dim rm As ResourceManager
        rm = objDropDownList.Page.Application("RM")

        Try
            Dim da As New SqlDataAdapter(selectCommandText, connString)
            Dim dss As New DataSet
            da.Fill(dss, "selectTable")
            Dim dt As DataTable = dss.Tables("selectTable")

            If dt.Rows.Count = 0 Then
                Dim dr As DataRow
                dr = dt.NewRow()
                With dr
                    .Item(0) = ""
                    .Item(1) = rm.GetString("00061")
                End With
                dt.Rows.Add(dr)
            End If
            '
            Dim dv As DataView = New DataView(dt)

            If sortTypeValue <> publicCls.SortType.NoSort Then
                Dim expression As String
                If dt.Columns.Count > 1 Then
                    expression = dt.Columns(sortColumn).Caption
                Else
                    expression = dt.Columns(0).Caption
                End If
                If sortTypeValue = publicCls.SortType.Desc Then
                    expression = expression & " desc"
                ElseIf sortTypeValue = publicCls.SortType.Asc Then
                    expression = expression & " asc"
                End If

                dv.Sort = expression
            End If

            With objDropDownList
                '设置数据的来源
                .DataSource = dv
                '第一列作为DropDownList的value
                .DataValueField = dt.Columns(0).Caption
                '第二列作为DropDownList的text
                .DataTextField = .DataValueField
                If dt.Columns.Count >= 2 Then
                    .DataTextField = dt.Columns(1).Caption
                End If
                .DataBind()
            End With
            ' Nothing becomes "", which SetDropListValue looks up as a real value: on an empty
            ' result this selects the placeholder row.
            If defaultVal Is Nothing Then defaultVal = ""
            SetDropListValue(objDropDownList, defaultVal)
        Catch ex As Exception
            objDropDownList.Items.Clear()
            Dim li As New ListItem
            With li
                .Value = ""
                .Text = rm.GetString("00062")
            End With
            objDropDownList.Items.Add(li)
            '写入错误日志
            errWindow.errDebug(objDropDownList.Page, "-518", rmFunc(rm.GetString("00063"), objDropDownList.ID.ToString, ex.Message, selectCommandText))
        End Try

    End Sub
#End Region

#Region " 设置下拉式列表选中值（保证一定有个选中值。)"
    ''' <summary>
    ''' Selects the item whose value matches sVal, or, only when sVal is left at [noVal], the item
    ''' whose text matches sText; both are trimmed before lookup. Returns 1 on a match and -1
    ''' otherwise, leaving the current selection as it was. A value that is given but not found does
    ''' not fall back to the text.
    ''' </summary>
    Public Shared Function SetDropListValue(ByRef objDropDownList As DropDownList, Optional ByVal sVal As String = "[noVal]", Optional ByVal sText As String = "[noText]") As Integer
        Dim rm As ResourceManager
        rm = objDropDownList.Page.Application("RM")
        '
        Try
            Dim li As ListItem

            If sVal Is Nothing Then sVal = "[noVal]"
            If sText Is Nothing Then sText = "[noText]"

            If String.Compare(sVal.Trim, "[noVal]") <> 0 Then
                li = objDropDownList.Items.FindByValue(sVal.Trim)
                If Not (li Is Nothing) Then
                    ' The old selection is cleared first because a DropDownList with two selected
                    ' items throws when rendered.
                    objDropDownList.SelectedIndex = -1
                    li.Selected = True
                    Return 1
                End If
            ElseIf String.Compare(sText, "[noText]") <> 0 Then
                li = objDropDownList.Items.FindByText(sText.Trim)
                If Not (li Is Nothing) Then
                    objDropDownList.SelectedIndex = -1
                    li.Selected = True
                    Return 1
                End If
            End If
            Return -1
        Catch ex As Exception
            '写入错误日志
            errWindow.errDebug(objDropDownList.Page, "-191", rmFunc(rm.GetString("00064"), objDropDownList.ID.ToString, ex.Message))
            Return -1
        End Try
    End Function
#End Region

#Region " 建立下拉式列表(sting的格式 value1:text1,value2:text2,...)"
    ''' <summary>
    ''' Rebuilds the list from "value:text" entries. An entry without a colon becomes an item whose
    ''' value and text are equal, and one with two or more colons is skipped. The selection is the
    ''' last item whose value equals defaultVal after trimming, or index 0 when none does. Example:
    ''' "1:Yes,2:No,Maybe" with defaultVal "2" selects No at index 1. A failure leaves one error
    ''' item and reports code -607.
    ''' </summary>
    Public Shared Sub CreateDropListBydef(ByRef objDropDownList As DropDownList, ByVal strItemList As String, Optional ByVal defaultVal As String = "")
        'strItemList:设置下拉菜单的具体内容（string的格式 value1:text1,value2:text2,...)
        Dim itemAry() As String
        Dim valAry() As String
        Dim i As Integer
        Dim k As Integer
        Dim li As ListItem
        Dim rm As ResourceManager
        rm = objDropDownList.Page.Application("RM")

        '
        Try
            objDropDownList.Items.Clear()
            k = 0
            itemAry = Split(strItemList, ",")
            For i = 0 To itemAry.Length - 1
                valAry = Split(itemAry(i), ":")
                If valAry.Length = 2 Then
                    li = New ListItem
                    With li
                        .Value = valAry(0)
                        .Text = valAry(1)
                    End With
                    objDropDownList.Items.Add(li)
                ElseIf valAry.Length = 1 Then
                    objDropDownList.Items.Add(valAry(0))
                End If
                '设置默认值: the index of the item added, as a skipped entry adds none
                If valAry.Length <= 2 And String.Compare(valAry(0).Trim, defaultVal.Trim) = 0 Then k = objDropDownList.Items.Count - 1
            Next
            objDropDownList.SelectedIndex = k
        Catch ex As Exception
            objDropDownList.Items.Clear()
            Dim li2 As New ListItem
            With li2
                .Value = ""
                .Text = rm.GetString("00062")
            End With
            objDropDownList.Items.Add(li2)
            '写入错误日志
            errWindow.errDebug(objDropDownList.Page, "-607", rmFunc(rm.GetString("00065"), objDropDownList.ID.ToString, ex.Message, strItemList))
        End Try

    End Sub
#End Region

#End Region

#Region " 在DataGrid的标题添加排序标识 "
    Public Shared Sub setGridHeaderText(ByRef dbGrid As System.Web.UI.WebControls.DataGrid, ByVal strSortField As String)
        'dbGrid:dataGrid的名字
        'strSortField：排序所参照的栏
        '*需要在dataGrid的html行中加上  AllowSorting="true"  AutoGenerateColumns="false"
        '
        Dim colText As String
        Dim colName As String
        Dim strSign As String
        Dim i As Integer
        Dim nHttpException As HttpException
        Dim numCells As Integer
        Dim hideTr As TableRow
        
        Try
            strSortField = strSortField.Trim


            If strSortField = "" Then Exit Sub
            If Not dbGrid.AllowSorting Then Exit Sub

            '取得排序的栏位
            If (strSortField.ToLower.IndexOf(" desc") <> -1) Or (strSortField.ToLower.IndexOf(" asc") <> -1) Then
                colName = strSortField.Substring(0, strSortField.IndexOf(" "))  '排序所依照的栏位
            Else
                Exit Sub
            End If

            If strSortField.ToLower.IndexOf(" desc") > -1 Then
                strSign = "¡ý"
            ElseIf strSortField.ToLower.IndexOf(" asc") > -1 Then
                strSign = "¡ü"
            Else
                Exit Sub
            End If

            If Not dbgrid.AutoGenerateColumns Then  '不自动产生栏位

                numCells = dbGrid.Columns.Count
                For i = 0 To numCells - 1
                    '取栏位名称
                    colText = dbgrid.Columns(i).HeaderText.Trim
                    If colText <> "" Then
                        '欲设置排序之栏位先去掉原来的排序符号"↓"或"↑"
                        If (colText.LastIndexOf("¡ý") = colText.Length - 1) Or (colText.LastIndexOf("¡ü") = colText.Length - 1) Then
                            dbgrid.Columns(i).HeaderText = colText.Substring(0, colText.Length - 1)
                        End If
                        If String.Compare(dbgrid.Columns(i).SortExpression, colName, True) = 0 Then
                            '新增排序符号"↓"或"↑"
                            dbgrid.Columns(i).HeaderText += strSign
                        End If
                    End If
                Next

                ' If binding throws an HttpException with that ErrorCode, the grid moves to its
                ' last page; the Finally block binds again in every case.
                Try
                    dbGrid.DataBind()
                Catch nHttpException

                    If nHttpException.ErrorCode = -2147467259 Then dbgrid.CurrentPageIndex = dbgrid.PageCount - 1 ' 可向下移1页
                Finally
                    dbGrid.DataBind()
                End Try

            Else
                hideTr = New TableRow
                ' With paging on, the header is taken from the second child row, and the first row
                ' is treated as the top pager.
                If Not dbGrid.AllowPaging Then
                    ' 不分页
                    hideTr = dbgrid.Controls(0).Controls(0)
                Else
                    ' 分页
                    hideTr = dbgrid.Controls(0).Controls(1)
                End If
                numCells = hideTr.Cells.Count
                For i = 0 To numCells - 1
                    If hideTr.Cells(i).Controls.Count > 0 Then

                        If (String.Compare(hideTr.Cells(i).Controls(0).GetType().Name, "linkbutton", True) = 0) Or (String.Compare(hideTr.Cells(i).Controls(0).GetType().Name, "datagridlinkbutton", True) = 0) Then

                            '取栏位名称
                            colText = CType(hideTr.Cells(i).Controls(0), LinkButton).Text.Trim
                            If colText <> "" Then
                                '欲设置排序之栏位先去掉原来的排序符号"↓"或"↑"
                                If (colText.LastIndexOf("¡ý") = colText.Length - 1) Or (colText.LastIndexOf("¡ü") = colText.Length - 1) Then
                                    CType(hideTr.Cells(i).Controls(0), LinkButton).Text = colText.Substring(0, colText.Length - 1)
                                End If
                                If String.Compare(colText, colName, True) = 0 Then
                                    '新增排序符号"↓"或"↑"
                                    CType(hideTr.Cells(i).Controls(0), LinkButton).Text = colText + strSign
                                End If
                            End If
                        End If

                    End If
                Next
            End If
        Catch ex As Exception
            '写入错误日志
            errWindow.errDebug(dbGrid.Page, "-4001", ex.Message)
        End Try
    End Sub

#End Region
#Region " 将要处理的单引号"
    ''' <summary>
    ''' Right-trims s, then doubles quotes: k 1 doubles single quotes, k 2 doubles double quotes,
    ''' and any other value doubles both. Example: instead("O'Neil ", 1) returns "O''Neil". A blank
    ''' or Nothing string comes back unchanged, trailing spaces included.
    ''' </summary>
    Public Shared Function instead(ByVal s As String, ByVal k As Short) As String
        Dim f As String
        f = s
        If Trim(s) = "" Then Return f
        f = RTrim(f)
        If k = 1 Then
            f = Replace(f, "'", "''")
        ElseIf k = 2 Then
            f = Replace(f, Chr(34), Chr(34) + Chr(34))
        Else
            f = Replace(f, "'", "''")
            f = Replace(f, Chr(34), Chr(34) + Chr(34))
        End If
        Return f
    End Function
#End Region


#Region "数字型日期转为Date型日期"
    ''' <summary>
    ''' Turns a serial day number into a short date string and appends the time of day only when the
    ''' fraction is not zero. The whole part counts days from 1/1/1900 with an offset of 2. The
    ''' fraction is split in milliseconds: minute holds 3,600,000 (one hour) and hour holds
    ''' 86,400,000 (one day). Example: 3.5 gives 1/2/1900 with 12:00:00 appended, in the server
    ''' culture's format.
    ''' </summary>
    Public Shared Function numToDate(ByVal x As Double) As String
        'x:数字型日期（例："3.12345)
        Dim strtime As String
        Dim ms As Long
        Dim second As Long
        Dim minute As Long
        Dim hour As Long
        Dim rd, rh, rm As Integer
        Dim rs As Integer
        Dim intx As Integer
        Dim y As Double
        Dim ddate As String

        strtime = ""

        ms = 1000
        second = 60 * ms
        minute = 60 * second
        hour = 24 * minute

        intx = Int(x)
        y = x - intx

        ddate = DateAdd("d", intx - 2, #1/1/1900#).ToShortDateString

        ' rh is whole hours, e.g. 0.5 × 86,400,000 \ 3,600,000 = 12; rm and rs then take the
        ' remainders as minutes and seconds.
        rh = (y * hour) \ minute
        rm = (y * hour - rh * minute) \ second
        rs = (y * hour - rh * minute - rm * second) \ ms

        If rh = 0 And rm = 0 And rs = 0 Then
        Else
            strtime = TimeSerial(rh, rm, rs)
            ddate &= " " & strtime

        End If

        Return ddate
    End Function
#End Region

#Region "Date型日期转为数字型"
    ''' <summary>
    ''' Inverse of numToDate: the days since 1/1/1900 plus 2, plus the time of day as a fraction of
    ''' a day rounded to ten decimals. Example: "1900-01-02 12:00" gives 1 + 2 + 0.5 = 3.5. A string
    ''' that IsDate rejects returns 0.
    ''' </summary>
    Public Shared Function dateToNum(ByVal s As String) As Double
        Dim ms As Long
        Dim lngSecond As Long
        Dim lngMinute As Long
        Dim lngHour As Long
        Dim dtime As Date
        Dim rd As Double
        Dim rh, rm As Long
        Dim rs As Double
        Dim stime As String

        ms = 1000
        lngSecond = 60 * ms
        lngMinute = 60 * lngSecond
        lngHour = 24 * lngMinute

        If IsDate(s) = False Then
            dateToNum = 0
            Exit Function
        End If

        dtime = CType(s, Date)
        rd = DateDiff("d", #1/1/1900#, dtime) + 2
        rh = Hour(dtime)
        rm = Minute(dtime)
        rs = Second(dtime)

        If rh = 0 And rm = 0 And rs = 0 Then
        Else
            ' Milliseconds since midnight divided by 86,400,000, rounded by the format string and
            ' parsed back.
            stime = Format((rh * lngMinute + rm * lngSecond + rs * ms) / lngHour, "0.0000000000")
            rs = CType(stime, Double)

            rd += rs

        End If

        dateToNum = rd

    End Function
#End Region

#Region "将Panel内的所有tag设置成不可用"
    ''' <summary>
    ''' Disables TextBox, DropDownList, RadioButton and HtmlInputText controls that sit directly in
    ''' the panel, recursing only into nested Panels; inputs inside other containers stay enabled.
    ''' The exact type name is compared in lower case, so subclasses with other names are not
    ''' matched. The property calls are late-bound on Object.
    ''' </summary>
    Public Shared Sub setPanelDisabled(ByRef pal As Panel)
        '将Panel内的所有tag设置成不可用
        Dim tlist As String
        tlist = "|dropdownlist|textbox|radiobutton|htmlinputtext|"
        Dim c As Object
        Dim s As String
        For Each c In pal.Controls
            s = c.GetType().Name.ToLower()
            If tlist.IndexOf("|" + s + "|") <> -1 Then
                ' An HTML input has Disabled where the web controls have Enabled.
                If s = "htmlinputtext" Then c.Disabled = True Else c.enabled = False
            End If


            If s = "panel" Then
                Dim p As System.Web.UI.WebControls.Panel
                p = CType(c, Panel)
                '遍历
                setPanelDisabled(p)
            End If
        Next
    End Sub
#End Region


    ''' <summary>
    ''' Replaces each @ in s, left to right, with the matching parameter in square brackets, and
    ''' stops once no @ is left; surplus parameters are ignored and surplus @ signs stay. Example:
    ''' rmFunc("@ failed: @", "list1", "timeout") returns "[list1] failed: [timeout]".
    ''' </summary>
    Public Shared Function rmFunc(ByVal s As String, ByVal ParamArray Params() As String) As String
        '将第一个@ 替换成 Parms(0) 第二个 替换成 Parms(1) 以此类推
        Dim i, nextpos As Integer
        If IsArray(Params) Then
            For i = 0 To UBound(Params, 1)
                nextpos = InStr(1, s, "@")
                If nextpos > 0 Then
                    s = Mid(s, 1, nextpos - 1) + "[" + Params(i) + "]" + Mid(s, nextpos + 1)
                Else
                    Exit For
                End If
            Next
        End If
        Return s
    End Function
End Class

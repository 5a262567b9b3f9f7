Namespace Appfunc
Partial Public Class log
    ''' <summary>
    ''' One page of the operation log for the period, operator, description and template that
    ''' Page_Load keeps in ViewState, sorted by txtSortField.
    ''' </summary>
    Private Sub setDbGrid1()
        ' Connects first and asks for the log only on success, so a failed connect leaves strXML
        ' empty and falls into the error branch below.
        Dim objAgent As New ESAgent.repAgent
        Dim strXML As String = ""
        If objAgent.Connect(Session("ServerName"), Session("DBName")) Then
            strXML = objAgent.GetLog(ViewState("startdate"), ViewState("enddate"), ViewState("operator"), ViewState("desc"), ViewState("rtid"))
        End If
        ' An empty string from either a failed connect or GetLog reports the agent's error and
        ' leaves the grid unbound.
        If strXML = "" Then
            errWindow.errDebug(Me, objAgent.errNumber - vbObjectError, objAgent.ErrDescription, True)
            Exit Sub
        End If

        Dim xmlDoc As New Xml.XmlDocument
        xmlDoc.LoadXml(strXML)
        Dim entries As Xml.XmlNodeList = xmlDoc.DocumentElement.ChildNodes
        Dim dt As New DataTable
        With dt.Columns
            .Add("time", Type.GetType("System.DateTime"))
            .Add("operator", Type.GetType("System.String"))
            .Add("desc", Type.GetType("System.String"))
            .Add("template", Type.GetType("System.String"))
        End With

        Dim pageSize As Integer = Application("pageSize")
        lblRecordNum.Text = entries.Count
        ' For example, 23 entries with a page size of 10 gives Ceiling(2.3) = 3 pages, and zero
        ' entries still gives 1 page through Max.
        ViewState("PageCount") = Math.Max(1, Math.Ceiling(lblRecordNum.Text / pageSize))
        ' A shorter log pulls the index back to the last page, so index 2 with only 2 pages
        ' becomes 1.
        If ViewState("CurrentPageIndex") + 1 > ViewState("PageCount") Then
            ViewState("CurrentPageIndex") = ViewState("PageCount") - 1
        End If
        Dim i As Integer
        ' Only the current page's entries become rows, so index 2 with 23 entries and a page size
        ' of 10 takes entries 20 to 22.
        For i = ViewState("CurrentPageIndex") * pageSize To Math.Min(entries.Count, (ViewState("CurrentPageIndex") + 1) * pageSize) - 1
            With CType(entries(i), Xml.XmlElement)
                ' ParseExact throws on a time in any other format, and nothing here catches it.
                dt.Rows.Add(New Object() {Date.ParseExact(.GetAttribute("time"), "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture), .GetAttribute("user"), .GetAttribute("desc"), .GetAttribute("template")})
            End With
        Next

        Dim dv As New DataView(dt)
        ' The sort runs after the page was cut out, so it orders only the rows of this page, not
        ' the whole log.
        dv.Sort = txtSortField.Value
        With dbGrid1
            .Columns(0).HeaderText = mRm.GetString("00264") '操作时间
            .Columns(1).HeaderText = mRm.GetString("00265") '操作人
            .Columns(2).HeaderText = mRm.GetString("00266") '操作描述
            .Columns(3).HeaderText = mRm.GetString("00267") '报表
            .HeaderStyle.BackColor = System.Drawing.Color.FromName(Application("thBgColor"))
            .DataSource = dv
            .DataBind()
            If .AllowSorting Then
                publicCls.setGridHeaderText(dbGrid1, txtSortField.Value)
            End If
        End With
        ShowButton()
    End Sub
End Class
End Namespace

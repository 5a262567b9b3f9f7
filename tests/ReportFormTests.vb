Imports System.Collections.Generic
Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' The report form (Appfunc/main.aspx), its charts and the tree popup as the site serves them, for
''' zhang over the seed: template 1 (two sheets, a row- and a column-expanding table, a server-side
''' and a client-side formula, a chart), template 2 (a registration rule) and cases 1 to 4.
''' </summary>
Public Class ReportFormTests
    ''' <summary>
    ''' Each test instance has its own session, signed in after the reset. The helpers below all
    ''' read w.Html, the latest response of this session.
    ''' </summary>
    Private ReadOnly w As New WebTestHelper

    Public Sub New()
        WebTestHelper.ResetData()
        w.SignIn("zhang", "zhang123")
    End Sub

    ''' <summary>The form name of a cell's control or a button of a sheet's grid (Grid0$ctl04$B4).</summary>
    Private Function N(ByVal id As String) As String
        ' The grid and row parts of the name vary with the layout, so the name is looked up in the
        ' current page. The word boundary keeps B5 from matching B5A, and a missing control fails
        ' with the id in the message.
        Dim m As Match = Regex.Match(w.Html, "(Grid\d+\$ctl\d+\$" & id & ")\b")
        Assert.True(m.Success, id & " is not on the page")
        Return m.Groups(1).Value
    End Function

    ''' <summary>The client id of a cell's control (Grid0_ctl04_B4_3).</summary>
    Private Function Cid(ByVal id As String) As String
        ' Looks only in Grid0, the first sheet, and returns an empty string when the control is
        ' absent.
        Return Regex.Match(w.Html, "id=""(Grid0_ctl\d+_" & id & "_\d+)""").Groups(1).Value
    End Function

    ''' <summary>The grid row of a cell's control.</summary>
    Private Function Row(ByVal id As String) As Integer
        ' Grid0$ctl04$B4 gives 4, which lets tests compare cell positions after rows are inserted.
        Return CInt(Regex.Match(N(id), "ctl(\d+)").Groups(1).Value)
    End Function

    Private Function V(ByVal id As String) As String
        ' Only input elements are matched, so this reads text fields and not selects or text
        ' areas.
        Return WebTestHelper.Attr(Regex.Match(w.Html, "<input[^>]*name=""" & Regex.Escape(N(id)) & """[^>]*>").Value, "value")
    End Function

    ''' <summary>Types into a cell that posts back on change.</summary>
    Private Sub Type(ByVal id As String, ByVal value As String)
        ' The field is both the event target and its posted value, like a change that triggers the
        ' control's postback.
        w.PostBack(N(id), "", WebTestHelper.Values(N(id), value))
    End Sub

    Private Shared Function Wi(ByVal id As Integer) As String
        ' Tests expect "1" while the case is open through the item and "0" once it is left.
        Return CType(WebTestHelper.Store().SelectSingleNode("/db/workitems/wi[@id='" & id & "']"), XmlElement).GetAttribute("state")
    End Function

    <Fact>
    Public Sub MenuTemplateOpensNewCase()
        w.GetPage("main/left_begin.aspx")
        ' The new-case URL is taken from the left menu's link for the template instead of being
        ' built by hand.
        Dim html As String = w.GetPage(Regex.Match(w.Html, "href=(\S+) target=main>月度销售报表").Groups(1).Value)
        Assert.EndsWith("/Appfunc/main.aspx?repref=1", w.Url)
        ' The first sheet's tab is selected, and the second sheet's panel starts hidden.
        Assert.Matches("clkSheet\(0\);"" class=""LeftNavSel""[^>]*>销售</td>", html)
        Assert.Matches("clkSheet\(1\);"" class=""LeftNavOff""[^>]*>说明</td>", html)
        Assert.Contains("function clkSheet(no) {", html)
        Assert.Matches("<div id=""Panel1""[^>]*DISPLAY: none", html)
        Assert.Matches("<td id=""Grid0_ctl\d+_A1_0"">地区</td>", html)
        Assert.Matches("readonly=""ReadOnly"" name=""Grid0\$ctl\d+\$B6""", html)
        Assert.Matches("<input type=""text"" name=""Grid0\$ctl\d+\$D2""", html)
        Assert.Matches("name=""Grid0\$ctl\d+\$B2""[^>]*>\s*<option selected=""selected"" value=""人民币"">人民币</option>\s*<option value=""美元"">", html)
        ' B1 is read-only and gets a button that opens the 地区 tree popup.
        Assert.Matches("readonly=""ReadOnly"" name=""Grid0\$ctl\d+\$B1""[^>]*/><button [^>]*popUp\(&quot;地区&quot;[^>]*>...</button>", html)
        ' D1 comes prefilled with a fixed date.
        Assert.Equal(New Date(2026, 11, 1), Date.Parse(V("D1")))
        Assert.Matches("btnR2_4&#39;,&#39;&#39;\)"">删除行</a>", html)
        Assert.Matches("btnR2_6&#39;,&#39;&#39;\)"">增加行</a>", html)
        Assert.Matches("btnC5_4&#39;,&#39;&#39;\)"">增加行</a>", html)
        Assert.Contains("<a id=""aSelect"" onclick=""qryFrame(this)""", html)
        Assert.Contains("a.href = ""rcFrame.aspx?repref="" + (m ? m[1] : """");", html)
        Assert.Contains("<caption>产品数量 (Bar)</caption>", html)
    End Sub

    <Fact>
    Public Sub ToDoWorkItemOpensItsCase()
        w.GetPage("main/todolist.aspx")
        ' The to-do link's href is HTML-encoded, so &amp; has to be decoded before the URL is
        ' requested.
        w.GetPage(WebUtility.HtmlDecode(Regex.Match(w.Html, "href=""(\.\./Appfunc/main\.aspx\?wiId=1&[^""]*)""").Groups(1).Value))
        Assert.Contains("/Appfunc/main.aspx?wiId=1&", w.Url)
        Assert.Equal("上海", V("B1"))
        ' The stored amount is shown with a group separator.
        Assert.Equal("3,000", V("D6"))
        ' Opening the case through its work item checks the item out (state 1).
        Assert.Equal("1", Wi(1))
        w.PostBack("btnSave")
        ' Save leads to save.aspx, carrying the template, work item, step number and case.
        Assert.Contains("/Appfunc/save.aspx?repref=1&wiId=1&wiNo=0&rcId=1", w.Url)
    End Sub

    <Fact>
    Public Sub CasesOpenForEditingOrReadOnlyAndRuleTemplateRefusesNewCase()
        ' The user's own case opens editable, with Save and row buttons.
        w.GetPage("Appfunc/main.aspx?repref=1&rcId=1")
        Assert.Contains("id=""btnSave""", w.Html)
        Assert.Contains("btnR2_6", w.Html)
        ' The other user's case and a case of template 2 open read-only, without Save or any row
        ' buttons.
        For Each q As String In New String() {"repref=1&rcId=3", "repref=2&rcId=4"}
            w.GetPage("Appfunc/main.aspx?" & q)
            Assert.DoesNotContain("id=""btnSave""", w.Html)
            Assert.DoesNotContain("btnR2_", w.Html)
            Assert.Equal(If(q.EndsWith("3"), "北京", "车床"), V("B1"))
        Next
        ' Template 2 refuses a second new case with a message box and sends the browser back to
        ' the to-do list.
        w.GetPage("Appfunc/main.aspx?repref=2")
        Assert.Contains("MsgBox space(5) & ""本报表不能重复新建"" & space(15)", w.Html)
        Assert.Contains("window.location.href=""../main/todolist.aspx""", w.Html)
    End Sub

    <Fact>
    Public Sub DropDownWithFormulaOptionsAndUnlistedTextOpens()
        Dim doc As XmlDocument = WebTestHelper.Store()
        ' Case 1's B2 gets a text that is not in the list and a formula on its options, and the
        ' document is written back to the file it was loaded from.
        Dim b2 As XmlElement = doc.SelectSingleNode("/db/cases/case[@id='1']/book//cell[@id='B2']")
        b2.SelectSingleNode("text").InnerText = "欧元"
        CType(b2.SelectSingleNode("options"), XmlElement).SetAttribute("formula", "=R1C1")
        doc.Save(New Uri(doc.BaseURI).LocalPath)
        w.GetPage("Appfunc/main.aspx?repref=1&rcId=1")
        ' Only the two listed currencies appear: the unlisted text adds no option, the formula
        ' does not replace them, and the page still opens.
        Assert.Matches("name=""Grid0\$ctl\d+\$B2""[^>]*>\s*<option [^>]*value=""人民币"">人民币</option>\s*<option value=""美元"">美元</option>\s*</select>", w.Html)
    End Sub

    <Fact>
    Public Sub TypedNumberRecomputesServerFormulaAndClientFormulaIsEmitted()
        w.GetPage("Appfunc/main.aspx?repref=1")
        Dim b4 As String = Cid("B4"), c4 As String = Cid("C4")
        ' B4 is also a parameter of the server formula B6, so its change posts back instead.
        Assert.Contains("sub " & Cid("D2") & "_onchange" & vbCrLf & "on error resume next " & vbCrLf & "call cal" & c4, w.Html)
        ' D2's change handler calls C4's client formula, while B4 gets no client handler.
        Assert.DoesNotContain("sub " & b4 & "_onchange", w.Html)
        Assert.Contains("sub cal" & c4 & vbCrLf, w.Html)
        ' C4's client formula multiplies B4 by D2, each passed through isNeg.
        Assert.Contains("sSpec= isNeg(theDoc.all(""" & b4 & """).value) & ""*"" & isNeg(theDoc.all(""" & Cid("D2") & """).value)", w.Html)
        Assert.Contains("theDoc.all(""" & c4 & """).value = result", w.Html)
        ' B6 is computed on the server from B4 and B5: B4 = 7 gives 7, then B5 = 5 gives 12.
        Type("B4", "7")
        Assert.Equal("7", V("B6"))
        Type("B5", "5")
        Assert.Equal("12", V("B6"))
    End Sub

    <Fact>
    Public Sub ExpandingTablesInsertAndDeleteRowsAndColumns()
        w.GetPage("Appfunc/main.aspx?repref=1")
        Type("B4", "1")
        ' Inserting after row 5 puts B5A directly below B5 and moves the insert button two rows
        ' down, as btnR2_7.
        w.PostBack(N("btnR2_6"))
        Assert.Equal(Row("B5") + 1, Row("B5A"))
        Assert.Equal("", V("A5A"))
        Assert.Equal(Row("B5") + 2, Row("btnR2_7"))
        Type("B5A", "7")
        ' B6 now also counts B5A: 1 + 7 = 8, and a client formula now reads the new cell.
        Assert.Equal("8", V("B6"))
        Assert.Contains("sSpec= isNeg(theDoc.all(""" & Cid("B5A") & """).value)", w.Html)
        ' Row 4 is deleted with "p" posted in A4. Afterwards A4 and B4 are empty and B6 is 7, so
        ' neither the posted text nor B4's 1 survives, and only B5A's 7 is left in the sum.
        w.PostBack(N("btnR2_4"), "", WebTestHelper.Values(N("A4"), "p"))
        Assert.Equal("", V("A4"))
        Assert.Equal("", V("B4"))
        Assert.Equal("7", V("B6"))

        ' D8 sums the column cells: C8 = 4 gives 4, the inserted C8A = 6 gives 10, and deleting
        ' C8's column leaves 6.
        Type("C8", "4")
        Assert.Equal("4", V("D8"))
        w.PostBack(N("btnC5_4"))
        Assert.Equal(Row("C8"), Row("C8A"))
        Type("C8A", "6")
        Assert.Equal("10", V("D8"))
        ' The column insert leaves the client formula still reading D2.
        Assert.Contains("isNeg(theDoc.all(""" & Cid("D2") & """).value)", w.Html)
        w.PostBack(N("btnC5_3"))
        Assert.Equal("", V("C8"))
        Assert.Equal("6", V("D8"))
    End Sub

    <Fact>
    Public Sub PostbackKeepsChosenSheetAndMultiLineText()
        w.GetPage("Appfunc/main.aspx?repref=1")
        Dim text As String = "第一行" & vbLf & "第二行"
        ' txtCurSheet 1 is posted with the B4 change to pick the second sheet, and Y2 holds two
        ' lines joined by a bare line feed.
        w.PostBack(N("B4"), "", WebTestHelper.Values(N("B4"), "1", N("Y2"), text, "txtCurSheet", "1"))
        ' A second postback checks that both survive more than one round trip.
        Type("B5", "2")
        Assert.Matches("<div id=""Panel0""[^>]*DISPLAY: none", w.Html)
        Assert.Matches("<div id=""Panel1""[^>]*DISPLAY:block", w.Html)
        ' The multi-line value comes back unchanged, line feed included.
        Assert.Equal(text, w.FormFields()(N("Y2")))
    End Sub

    <Fact>
    Public Sub AppFormulaKeepsTypedValuesAndRecomputesServerFormulas()
        w.GetPage("Appfunc/main.aspx?repref=1")
        w.PostBack("btnAppFormula", "", WebTestHelper.Values(N("D6"), "999", N("Y1"), "李四", N("B4"), "3", N("B5"), "4", N("B8"), "5", N("C8"), "6"))
        ' Apply keeps the typed D6 and Y1 and recomputes the server formulas: B6 = 3 + 4 = 7 and
        ' D8 = 5 + 6 = 11.
        Assert.Equal("999|李四|7|11", String.Join("|", V("D6"), V("Y1"), V("B6"), V("D8")))
    End Sub

    <Fact>
    Public Sub SaveChecksValuesThenHandsThemToSavePage()
        w.GetPage("Appfunc/main.aspx?repref=1&rcId=1")
        ' Invalid values keep the browser on main.aspx with an error naming the sheet. The bad
        ' number is marked with one red star and the bad date with two.
        w.PostBack("btnSave", "", WebTestHelper.Values(N("D6"), "abc", N("D1"), "x"))
        Assert.Contains("/Appfunc/main.aspx", w.Url)
        Assert.Matches("<span id=""lblErrDesc""[^>]*>工作表 \[销售\] 中有错误的数据", w.Html)
        Assert.Matches("name=""Grid0\$ctl\d+\$D6""[^>]*/><span style=""color:Red;"">\*</span>", w.Html)
        Assert.Matches("name=""Grid0\$ctl\d+\$D1""[^>]*/><span style=""color:Red;"">\*\*</span>", w.Html)

        ' Valid values, the separator included, pass on to save.aspx with empty wiId and wiNo,
        ' since the case was opened without a work item. The Save there writes the book.
        w.PostBack("btnSave", "", WebTestHelper.Values(N("D6"), "12,345.5", N("D1"), "2026-11-15"))
        Assert.Contains("/Appfunc/save.aspx?repref=1&wiId=&wiNo=&rcId=1", w.Url)
        w.PostBack("btnSave")
        Dim book As XmlNode = WebTestHelper.Store().SelectSingleNode("/db/cases/case[@id='1']/book")
        Dim d1 As XmlElement = book.SelectSingleNode(".//cell[@id='D1']/text"), d6 As XmlElement = book.SelectSingleNode(".//cell[@id='D6']/text")
        ' D1 is stored in a numeric form, while D6 keeps its typed text and stores its number
        ' without the separator.
        Assert.Equal("46341", d1.GetAttribute("value"))
        Assert.Equal("12,345.5", d6.InnerText)
        Assert.Equal("12345.5", d6.GetAttribute("value"))
    End Sub

    <Fact>
    Public Sub ChartTypeChangeRedrawsAndIsKept()
        w.GetPage("Appfunc/main.aspx?repref=1&rcId=1")
        ' Bar widths follow the values, with the largest at 200px: 10 gives 100px and 20 gives
        ' 200px.
        Assert.Contains("<caption>产品数量 (Bar)</caption><tr><td>产品A</td><td><div style=""background-color:#6A8CCB;height:12px;width:100px""></div></td><td>10</td></tr>" & _
            "<tr><td>产品B</td><td><div style=""background-color:#6A8CCB;height:12px;width:200px""></div></td><td>20</td></tr>", w.Html)
        ' Changing the type redraws the chart; a later Apply keeps both the chosen type and the
        ' drawing.
        w.PostBack("cboChartType", "", WebTestHelper.Values("cboChartType", "Pie"))
        Assert.Contains("<caption>产品数量 (Pie)</caption>", w.Html)
        w.PostBack("btnAppFormula")
        Assert.Contains("<option selected=""selected"" value=""Pie"">", w.Html)
        Assert.Contains("<caption>产品数量 (Pie)</caption>", w.Html)
    End Sub

    <Fact>
    Public Sub ChartShowsThePageValuesAndStaysAfterInsert()
        w.GetPage("Appfunc/main.aspx?repref=1")
        Type("B4", "50")
        ' 50 is the only value, so its bar takes the full 200px.
        Assert.Contains("width:200px""></div></td><td>50</td>", w.Html)
        w.PostBack(N("btnR2_6"))
        Assert.Contains("name=""cboChartType""", w.Html)
        ' After a row insert the chart is still there and still draws B4's 50, with an empty label
        ' because no product name was typed.
        Assert.Contains("<caption>产品数量 (Bar)</caption><tr><td></td><td><div style=""background-color:#6A8CCB;height:12px;width:200px""></div></td><td>50</td>", w.Html)
    End Sub

    <Fact>
    Public Sub TreePopupFillsTreeViewOrCancels()
        w.GetPage("Appfunc/main.aspx?repref=1")
        ' The popup receives the tree name and the current value, both URL-encoded.
        Assert.Contains("window.showModalDialog(""popupTree.aspx?treename="" + encodeURIComponent(treeName) + ""&value="" + encodeURIComponent(value)", w.Html)
        Dim html As String = w.GetPage("Appfunc/popupTree.aspx?treename=" & Uri.EscapeDataString("地区") & "&value=" & Uri.EscapeDataString("南京"))
        Dim adds() As String = {"Nodes.Add ,,""N1"",""华东""", "Nodes.Add ""N1"",4,""N2"",""上海""", "Nodes.Add ""N1"",4,""N3"",""南京""", _
            "Nodes.item(""N3"").selected=true", "Nodes.Add ,,""N4"",""华北""", "Nodes.Add ""N4"",4,""N5"",""北京"""}
        For i As Integer = 1 To adds.Length - 1
            ' Each line must be present and come before the next, which proves tree order and that
            ' 南京 is selected right after it is added. And evaluates both sides, and a missing
            ' later line gives -1, which fails the comparison.
            Assert.True(html.IndexOf(adds(i - 1)) >= 0 And html.IndexOf(adds(i - 1)) < html.IndexOf(adds(i)), adds(i))
        Next
        Assert.Contains("<object id=""TreeView1""", html)
        Assert.Matches("name=""txtOldValue"" id=""txtOldValue"" type=""hidden"" value=""南京""", html)
        html = w.GetPage("Appfunc/popupTree.aspx?treename=nope&value=")
        ' An unknown tree sends the popup to the error page and cancels it.
        Assert.Contains("showError.aspx?errMessage=Tree+%27nope%27+does+not+exist.&errNumber=60", html)
        Assert.Contains("doCancel();", html)
    End Sub

    <Fact>
    Public Sub LeaveChecksWorkItemBackIn()
        w.GetPage("Appfunc/main.aspx?wiId=1&rcId=1&wiNo=0&repref=1")
        Assert.Equal("1", Wi(1))
        ' Leave checks the work item back in, from state 1 to 0.
        w.PostBack("btnLeave")
        Assert.Equal("0", Wi(1))
    End Sub
End Class

Imports System.Collections.Generic
Imports System.Text.RegularExpressions

''' <summary>
''' Saving a case from main.aspx's Save through save.aspx, and the done list (haveDone.aspx), through
''' the pages as the site serves them. Seed: wi 1 waits for zhang on case 1 (step 填报); wi 2 is
''' zhang's completed step on case 2, whose next step wi 3 waits for wang; wi 4 waits for zhang.
''' </summary>
Public Class SaveTests
    ''' <summary>
    ''' One test reassigns b to a second user's session, and from then on every helper acts as that
    ''' user.
    ''' </summary>
    Private b As New WebTestHelper

    Public Sub New()
        WebTestHelper.ResetData()
    End Sub

    ''' <summary>Opens main.aspx with that query, types the values there and goes on by Save.</summary>
    Private Function ToSave(ByVal q As String, ByVal ParamArray kv() As String) As String
        b.GetPage("Appfunc/main.aspx?" & q)
        ' The key/value pairs are posted together with the Save click, so typed cells reach
        ' save.aspx; the returned HTML is the save page.
        Return b.PostBack("btnSave", "", WebTestHelper.Values(kv))
    End Function

    Private Function Input(ByVal name As String) As String
        ' Returns the first input of that name in the current page, or an empty string when there
        ' is none, which tests use to show a field is absent.
        Return Regex.Match(b.Html, "<input[^>]*name=""" & Regex.Escape(name) & """[^>]*>").Value
    End Function

    Private Shared Function Node(ByVal xpath As String) As XmlElement
        ' Each call loads the data file afresh, so it reflects the site's latest writes.
        Return WebTestHelper.Store().SelectSingleNode(xpath)
    End Function

    Private Shared Sub SetState(ByVal wiId As String, ByVal state As String)
        Dim doc As XmlDocument = WebTestHelper.Store()
        Dim w As XmlElement = doc.SelectSingleNode("/db/workitems/wi[@id='" & wiId & "']")
        w.SetAttribute("state", state)
        w.SetAttribute("completeTime", "2024-05-09 10:00:00")
        ' The changed state is written back to the file the document was loaded from, before any
        ' page is requested.
        doc.Save(New Uri(doc.BaseURI).LocalPath)
    End Sub

    ''' <summary>Clicks the link of that text in the done list's row that shows rowText.</summary>
    Private Function RowCmd(ByVal rowText As String, ByVal linkText As String) As String
        ' Splitting on "<tr" gives one piece per row, and the first piece containing rowText is
        ' used. The postback target of the link with that text is then posted.
        Dim tr As String = Array.Find(Split(b.Html, "<tr"), Function(s) s.Contains(rowText))
        Return b.PostBack(Regex.Match(tr, "__doPostBack\(&#39;([^&]+)&#39;,&#39;&#39;\)"">" & linkText).Groups(1).Value)
    End Function

    <Fact>
    Public Sub NewMonthlyCaseSavesWithEachIndexTypeAndOpensAgain()
        ' The period is built from today's year and month, the values a new case is expected to
        ' default to.
        Dim y As Integer = Today.Year, m As Integer = Today.Month
        Dim period As String = "[" & y & "]年[" & m & "]月"
        b.SignIn("zhang", "zhang123")
        ' Three new cases, one per index option. Option 0 uses the default joining template,
        ' period, department and filler; option 1 uses the typed 华东一区; option 2 uses B1's 上海
        ' posted with Save.
        For t As Integer = 0 To 2
            Dim html As String = ToSave("repref=1", "Grid0$ctl01$B1", "上海")
            If t = 0 Then
                Assert.Contains("<option selected=""selected"" value=""月度销售报表"">", html)
                Assert.Contains("value=""zhang""", Input("txtUserName"))
                Assert.Contains("<option selected=""selected"" value=""财务部"">", html)
                Assert.Contains("value=""" & y & """", Input("txtYy2"))
                Assert.Contains("<option selected=""selected"" value=""" & m & """>" & m & "月</option>", html)
                Dim inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
                Assert.Equal(New Date(y, m, 1), Date.Parse(WebTestHelper.Attr(Input("txtStartDate"), "value"), inv))
                ' The end date is the last second of the month: the first day of the next month
                ' minus one second.
                Assert.Equal(New Date(y, m, 1).AddMonths(1).AddSeconds(-1), Date.Parse(WebTestHelper.Attr(Input("txtEndDate"), "value"), inv))
                Assert.Contains("value=""月度销售报表," & period & ",财务部,zhang""", Input("txtIndexDefault"))
                Assert.Matches("(?s)地区.*销售额.*填报日期", html)
                ' Only the main table's fields are offered, not the detail table's.
                Assert.DoesNotContain("产品", html)
            End If
            html = b.PostBack("btnSave", "", WebTestHelper.Values("grpIndex", "optIndex" & t, "txtIndex", "华东一区"))
            Assert.Contains("MsgBox space(5) & ""保存成功""", html)
            Dim c As XmlElement = Node("/db/cases/case[last()]")
            ' case[last()] is the case just saved, with filler and department 1, the year and
            ' month in timeInfo, and indexType t.
            Assert.Equal({"1", "1", "yy=" & y & ",mm=" & m, period, CStr(t)}, {c.GetAttribute("fillerId"), c.GetAttribute("deptId"), c.GetAttribute("timeInfo"), c.GetAttribute("timeDesc"), c.GetAttribute("indexType")})
            Assert.Equal({"月度销售报表," & period & ",财务部,zhang", "华东一区", "上海"}(t), c.GetAttribute("index"))
            ' Every save appends a log entry naming the new case.
            Assert.Equal("Saved case " & c.GetAttribute("id"), Node("/db/log/entry[last()]").GetAttribute("desc"))
        Next
        ' The report query lists the last case (7) on its last page; it opens with its values.
        b.GetPage("Appfunc/rcFrame.aspx?repref=1")
        b.GetPage("Appfunc/rptQuery.aspx")
        ' The four seed cases plus three new ones make the last case number 7, listed on the last
        ' page.
        Assert.Contains("上海 " & period & " zhang 财务部", Regex.Replace(Regex.Replace(b.PostBack("btnLast"), "<[^>]+>", " "), "\s+", " "))
        Assert.Contains("main.aspx?repref=1&amp;rcId=7""", b.Html)
        ' Reopening case 7's save page shows its period disabled and keeps the filler.
        ToSave("repref=1&rcId=7")
        Assert.Matches("value=""\[" & y & "\]年\[" & m & "\]月""[^>]*disabled", Input("txtTimeDesc"))
        Assert.Contains("value=""zhang""", Input("txtUserName"))
    End Sub

    <Fact>
    Public Sub ExistingCaseUpdatesAndKeepsItsPeriodReadOnly()
        b.SignIn("zhang", "zhang123")
        ToSave("repref=1&rcId=2")
        ' An existing case shows its period disabled and no year input.
        Assert.Contains("disabled", Input("txtTimeDesc"))
        Assert.Equal("", Input("txtYy2"))
        ' Department 销售部 is stored as deptId 2 and the index as typed, while period and start stay
        ' as they were. The fill time changes, and no fifth case is added.
        b.PostBack("btnSave", "", WebTestHelper.Values("cboDept", "销售部", "grpIndex", "optIndex1", "txtIndex", "南京二"))
        Dim c As XmlElement = Node("/db/cases/case[@id='2']")
        Assert.Equal({"2", "南京二", "yy=2026,mm=10", "2026-10-01 00:00:00"}, {c.GetAttribute("deptId"), c.GetAttribute("index"), c.GetAttribute("timeInfo"), c.GetAttribute("startTime")})
        Assert.NotEqual("2026-10-25 09:30:00", c.GetAttribute("fillTime"))
        Assert.Equal(4, WebTestHelper.Store().SelectNodes("/db/cases/case").Count)
    End Sub

    <Fact>
    Public Sub WorkItemGoesToThePickedUserOfTheNextStep()
        b.SignIn("zhang", "zhang123")
        Dim html As String = ToSave("wiId=1&rcId=1&wiNo=0&repref=1")
        ' The next step, 审核, offers user id 2 in its drop-down.
        Assert.Matches("(?s)id=""GridUser"".*>审核</span>.*<option value=""2"">wang</option>", html)
        ' Picking user 2 completes wi 1: it leaves the to-do list and shows in the done list under
        ' the case's description.
        b.PostBack("btnSave", "", WebTestHelper.Values("GridUser$ctl01$cboUser", "2"))
        Assert.DoesNotContain("wiId=1&amp;", b.GetPage("main/todolist.aspx"))
        Assert.Contains("五月销售报表", b.GetPage("Appfunc/haveDone.aspx"))
        ' The new item for step 1 goes to user 2, waiting (state 0), and is marked as sent by the
        ' first user.
        Dim w As XmlElement = Node("/db/workitems/wi[@rcId='1' and @no='1']")
        Assert.Equal({"2", "0", "审核", "zhang"}, {w.GetAttribute("userId"), w.GetAttribute("state"), w.GetAttribute("taskName"), w.GetAttribute("sendBy")})
        Dim wang As New WebTestHelper
        wang.SignIn("wang", "wang123")
        Assert.Contains("main.aspx?wiId=" & w.GetAttribute("id") & "&amp;rcId=1&amp;wiNo=1", wang.GetPage("main/todolist.aspx"))
        ' Past the first step the case's settings are read-only and the index is not asked.
        b = wang
        ' Past the first step, ToSave now runs in the second user's session.
        html = ToSave("wiId=" & w.GetAttribute("id") & "&rcId=1&wiNo=1&repref=1")
        Assert.Matches("<select name=""cboDept"" id=""cboDept"" class=""aspNetDisabled"">\s*<option selected=""selected"" value=""财务部"">", html)
        Assert.DoesNotContain("optIndex0", html)
        Assert.DoesNotContain("GridUser", html)
        ' Saving completes that item (state 2) and leaves the department at 1.
        b.PostBack("btnSave")
        Assert.Equal({"2", "1"}, {Node("/db/workitems/wi[@id='" & w.GetAttribute("id") & "']").GetAttribute("state"), Node("/db/cases/case[@id='1']").GetAttribute("deptId")})
    End Sub

    <Fact>
    Public Sub LeaveChecksTheWorkItemInAndBackKeepsTheValues()
        b.SignIn("zhang", "zhang123")
        ToSave("wiId=1&rcId=1&wiNo=0&repref=1", "Grid0$ctl01$B1", "南京")
        ' Reaching the save page leaves the work item checked out.
        Assert.Equal("1", Node("/db/workitems/wi[@id='1']").GetAttribute("state"))
        b.PostBack("btnLeave")
        Assert.Equal("0", Node("/db/workitems/wi[@id='1']").GetAttribute("state"))
        ' Back returns to main.aspx with ifBack=1 and keeps the typed 南京.
        b.PostBack("btnBack")
        Assert.EndsWith("Appfunc/main.aspx?repref=1&ifBack=1&rcId=1", b.Url)
        Assert.Equal("南京", b.FormFields()("Grid0$ctl01$B1"))
    End Sub

    <Fact>
    Public Sub DoneListPagesSortsOpensUndoesAndRedoes()
        ' Completing wi 1, 4 and 3 puts three of the first user's items in the done list, two per
        ' page. Since wi 3 belongs to the other user, it also marks wi 2's next step completed.
        SetState("1", "2")
        SetState("4", "2")
        SetState("3", "2")
        b.SignIn("zhang", "zhang123")
        Dim html As String = b.GetPage("Appfunc/haveDone.aspx")
        Assert.Matches("(?s)lblRecordNum"">3<.*lblPageNum"">2<", html)
        Assert.Matches("(?s)五月销售报表.*四月销售报表", html)
        Assert.Matches("(?s)lblCurPage"">2<.*", b.PostBack("btnNext"))
        Assert.Contains("三月销售报表", b.Html)
        Assert.DoesNotContain("四月销售报表", b.Html)
        b.GetPage("Appfunc/haveDone.aspx")
        ' The first click on the start-time header sorts ascending, putting 四月 before 五月.
        Assert.Matches("(?s)发起时间¡ü.*四月销售报表.*五月销售报表", b.PostBack("dbGrid$ctl00$ctl02"))
        RowCmd("四月销售报表", "打开")
        ' Open leads to case 2's form with an aepUrl parameter.
        Assert.Contains("Appfunc/main.aspx?repref=1&rcId=2&aepUrl=", b.Url)
        ' wi 2's next step (wi 3) is completed: neither undo nor redo can take it back.
        For Each cmd As String In {"撤消", "重做"}
            ' The done list is reloaded before each command, because the previous post left the
            ' error response.
            b.GetPage("Appfunc/haveDone.aspx")
            Assert.Contains("showError.aspx?errMessage=The+next+step+of+work+item+2+is+already+completed.&errNumber=54", RowCmd("四月销售报表", cmd))
        Next
        SetState("3", "0")
        ' Once wi 3 waits again, undo deletes it, gives wi 2 back to the first user's to-do list
        ' and drops it from the done list.
        RowCmd("四月销售报表", "撤消")
        Assert.Contains("MsgBox space(5) & ""本步工作已经撤消。""", b.Html)
        Assert.DoesNotContain("四月销售报表", b.Html)
        Assert.Null(Node("/db/workitems/wi[@id='3']"))
        Assert.Contains("wiId=2&amp;", b.GetPage("main/todolist.aspx"))
        Dim wang As New WebTestHelper
        wang.SignIn("wang", "wang123")
        Assert.DoesNotContain("wiId=3&amp;", wang.GetPage("main/todolist.aspx"))
        b.GetPage("Appfunc/haveDone.aspx")
        ' Redo reopens wi 4 on case 3 for editing, checks it out (state 1) and logs the redo.
        RowCmd("三月销售报表", "重做")
        Assert.Contains("Appfunc/main.aspx?repref=1&rcId=3&wiId=4&aepUrl=", b.Url)
        Assert.Equal("1", Node("/db/workitems/wi[@id='4']").GetAttribute("state"))
        Assert.Contains("btnSave", b.Html)
        Assert.Equal("Redid work item 4", Node("/db/log/entry[last()]").GetAttribute("desc"))
    End Sub
End Class

Imports System.Collections.Generic
Imports System.Linq
Imports System.Net
Imports System.Text.RegularExpressions

''' <summary>
''' The query frame of a template (data and report queries with their condition pages) and the
''' operation log, through the pages as the site serves them. Each test starts from the seed data:
''' template 1 has cases 1 (上海) and 2 (南京) of zhang and 3 (北京) of wang, all seen by zhang.
''' </summary>
Public Class QueryTests
    ''' <summary>
    ''' Each test gets its own instance, so the data is reset before every test, and one test's
    ''' deletes or added log entries cannot leak into the next.
    ''' </summary>
    Public Sub New()
        WebTestHelper.ResetData()
    End Sub

    ''' <summary>Signs in and opens the query frame of template 1.</summary>
    Private Shared Function Open(Optional ByVal user As String = "zhang", Optional ByVal pwd As String = "zhang123") As WebTestHelper
        ' The query pages below are requested without a template number, so this visit to
        ' rcFrame.aspx with repref=1 has to come first to put template 1 in the session.
        Dim w As New WebTestHelper
        w.SignIn(user, pwd)
        w.GetPage("Appfunc/rcFrame.aspx?repref=1")
        Return w
    End Function

    Private Shared Function Count(ByVal html As String) As String
        ' Returns the digits inside the lblRecordNum element, or an empty string when the page has
        ' no such label, so a missing label fails an equality check instead of throwing.
        Return Regex.Match(html, "lblRecordNum"">(\d+)<").Groups(1).Value
    End Function

    ''' <summary>A grid's rows as text, header first, rows joined with "|".</summary>
    Private Shared Function Rows(ByVal html As String, ByVal grid As String) As String
        ' Only the first table whose id equals the grid name is taken, matched lazily up to its
        ' first closing tag. In each row the tags become spaces and whitespace runs collapse, so
        ' cells 上海 and 3000 read "上海 3000", and a header with two rows gives three parts joined by
        ' "|".
        Dim t As String = Regex.Match(html, "<table[^>]* id=""" & grid & """.*?</table>", RegexOptions.Singleline).Value
        Dim out As New List(Of String)
        For Each r As Match In Regex.Matches(t, "<tr[^>]*>(.*?)</tr>", RegexOptions.Singleline)
            out.Add(Regex.Replace(Regex.Replace(r.Groups(1).Value, "<[^>]+>", " "), "\s+", " ").Trim())
        Next
        Return String.Join("|", out)
    End Function

    Private Shared Function HasCase(ByVal id As String) As Boolean
        ' Reads the data file directly instead of a page, so it shows whether a delete really
        ' removed the case and not just its row on screen.
        Return WebTestHelper.Store().SelectSingleNode("/db/cases/case[@id='" & id & "']") IsNot Nothing
    End Function

    <Fact>
    Public Sub FrameOpensOnDataTabAndKeepsTheChosenTab()
        Dim w As New WebTestHelper
        w.SignIn("zhang", "zhang123")
        ' The template's main page must carry the query link before the frame is opened.
        Assert.Contains("<a id=""aSelect"" onclick=""qryFrame(this)"" href=""rcFrame.aspx"">", w.GetPage("Appfunc/main.aspx?repref=1"))
        Dim html As String = w.GetPage("Appfunc/rcFrame.aspx?repref=1")
        Assert.Contains("<frame name=""rcHead"" src=""rcHead.aspx""", html)
        Assert.Contains("<frame name=""rcmain""", html)
        html = w.GetPage("Appfunc/rcHead.aspx")
        ' With no tab chosen yet, the head frame sends the main frame to the data query.
        Assert.Contains("window.parent.rcmain.location.href=""dataQuery.aspx"";", html)
        Assert.Matches("onclick=""jscript:clkMenu\(2\);""[^>]*>&nbsp;&nbsp;&nbsp;数据查询&nbsp;", html)
        Assert.Matches("onclick=""jscript:clkMenu\(4\);""[^>]*>&nbsp;&nbsp;&nbsp;报表查询&nbsp;", html)
        ' clkMenu puts the tab's number in txtCurMenu before the link posts back.
        html = w.PostBack("Sheet2", "", WebTestHelper.Values("txtCurMenu", "4"))
        ' After tab 4 is posted, the head points at the report query. Reopening the frame and the
        ' head checks that the choice outlives the request, and posting tab 2 switches it back.
        Assert.Contains("window.parent.rcmain.location.href=""rptQuery.aspx"";", html)
        w.GetPage("Appfunc/rcFrame.aspx?repref=1")
        Assert.Contains("window.parent.rcmain.location.href=""rptQuery.aspx"";", w.GetPage("Appfunc/rcHead.aspx"))
        w.PostBack("Sheet1", "", WebTestHelper.Values("txtCurMenu", "2"))
        Assert.Contains("window.parent.rcmain.location.href=""dataQuery.aspx"";", w.GetPage("Appfunc/rcHead.aspx"))
    End Sub

    <Fact>
    Public Sub DataQueryPagesSortsSelectsAndDeletes()
        Dim w As WebTestHelper = Open()
        Dim html As String = w.GetPage("Appfunc/dataQuery.aspx")
        Assert.Contains("[ 销售主表 ]", html)
        Assert.Equal("删除 打开 数据录入 地区 销售额 填报日期|删除 打开 数据录入 上海 3000 2026-11-01|删除 打开 数据录入 南京 650 2026-10-20", Rows(html, "dbGrid1"))
        Assert.Contains("href=""main.aspx?repref=1&amp;rcId=1"" target=""_parent"">打开</a>", html)
        ' Grids show two rows a page, so the count of 3 includes the case that only appears on
        ' page 2.
        Assert.Equal("3", Count(html))
        ' The first row is selected: case 1's detail table.
        Assert.Equal("产品 数量|产品A 10|产品B 20", Rows(html, "dbGrid2"))
        ' wang's case: no data-entry link.
        html = w.PostBack("btnNext")
        ' Index 1 of the split is the first data row, since index 0 is the header.
        Assert.Equal("删除 打开 北京 1400 2026-11-20", Rows(html, "dbGrid1").Split("|"c)(1))
        Assert.Equal("产品 数量|产品B 30|产品C 40", Rows(html, "dbGrid2"))

        w.PostBack("btnFirst")
        ' This header control sorts by fill date; the first click is ascending, putting 南京 before
        ' 上海.
        html = w.PostBack("dbGrid1$ctl00$ctl04")
        Assert.Matches("\|删除 打开 数据录入 南京 650 2026-10-20\|删除 打开 数据录入 上海 ", Rows(html, "dbGrid1"))
        ' A second click sorts the whole result the other way: wang's newest case leads page 1.
        html = w.PostBack("dbGrid1$ctl00$ctl04")
        Assert.Matches("\|删除 打开 北京 1400 2026-11-20\|删除 打开 数据录入 上海 3000 2026-11-01$", Rows(html, "dbGrid1"))
        ' A third click restores the ascending order. The second data row, selected next, is case
        ' 1, so its detail rows come back.
        w.PostBack("dbGrid1$ctl00$ctl04")
        html = w.PostBack("dbGrid1$ctl02$ctl02")
        Assert.Equal("产品 数量|产品A 10|产品B 20", Rows(html, "dbGrid2"))
        ' Two clicks on the detail grid's header reverse its order, so 产品B now precedes 产品A.
        w.PostBack("dbGrid2$ctl00$ctl01")
        html = w.PostBack("dbGrid2$ctl00$ctl01")
        Assert.Equal("产品 数量|产品B 20|产品A 10", Rows(html, "dbGrid2"))

        ' In ascending order the first data row is case 2. Deleting it must remove both the case
        ' and its work items from the data file, and the count drops from 3 to 2.
        html = w.PostBack("dbGrid1$ctl01$ctl00")
        Assert.False(HasCase("2"))
        Assert.Null(WebTestHelper.Store().SelectSingleNode("/db/workitems/wi[@rcId='2']"))
        Assert.Equal("2", Count(html))
        Assert.DoesNotContain("南京", html)
    End Sub

    <Fact>
    Public Sub DataConditionsNarrowTheQueryAndComeBack()
        Dim w As WebTestHelper = Open()
        ' Internet Explorer gets the validators: numbers and dates are checked before the query posts.
        Dim req As HttpWebRequest = WebRequest.Create(WebTestHelper.Base & "Appfunc/dataCond.aspx")
        req.CookieContainer = w.Cookies
        req.UserAgent = "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1)"
        Dim html As String = New IO.StreamReader(req.GetResponse().GetResponseStream()).ReadToEnd()
        ' The validator script lines are joined by a bare line feed, so this exact match needs the
        ' page to emit LF endings.
        Assert.Contains("cpv1_2.type = ""Double"";" & vbLf & "cpv1_2.controltovalidate = ""txtv1_2"";" & vbLf & "cpv1_2.errormessage = ""[销售主表] - [销售额] 必须是数字"";", html)
        Assert.Contains("cpv2_3.type = ""Date"";", html)
        Assert.Contains("<a id=""btnQry"" href=""javascript:WebForm_DoPostback(&quot;btnQry&quot;,&quot;&quot;,null,false,true,", html)

        ' Row of each field: 1 地区, 2 销售额, 3 填报日期 (main table), 5 产品, 6 数量 (detail table).
        For Each c As String() In {
                New String() {"2", ">", "1000", "", "上海 3000,北京 1400"}, New String() {"2", ">=", "1400", "", "上海 3000,北京 1400"},
                New String() {"2", "<", "1400", "", "南京 650"}, New String() {"2", "<=", "1400", "", "南京 650,北京 1400"},
                New String() {"1", "=", "北京", "", "北京 1400"}, New String() {"1", "<>", "北京", "", "上海 3000,南京 650"},
                New String() {"3", "between", "2026-10-01", "2026-11-10", "上海 3000,南京 650"}, New String() {"5", "like", "%C", "", "南京 650,北京 1400"}}
            ' Each case goes from the query page to the condition page, then posts btnQry with
            ' only that row's checkbox, operator and one or two values. The result must land on
            ' dataQuery.aspx with ifHasCond=1.
            w.GetPage("Appfunc/dataQuery.aspx")
            w.PostBack("btnGotoCond")
            html = w.PostBack("btnQry", "", WebTestHelper.Values("chkfldName_" & c(0), "on", "cboop_" & c(0), c(1), "txtv1_" & c(0), c(2), "txtv2_" & c(0), c(3)))
            Assert.EndsWith("dataQuery.aspx?ifHasCond=1", w.Url)
            ' The pattern keeps region and amount per data row. Rows with a data-entry link match
            ' the first alternative, a row without one matches after 打开, and the header matches
            ' neither because 销售额 is not digits. Only one group is filled, so joining them gives
            ' e.g. "上海 3000"; for > 1000, 650 drops out.
            Assert.Equal(c(4), String.Join(",", From m As Match In Regex.Matches(Rows(html, "dbGrid1"), "数据录入 (\S+ \d+)|打开 (\S+ \d+)") Select m.Groups(1).Value & m.Groups(2).Value))
        Next
        ' The detail table shows the rows meeting its condition.
        Assert.Equal("产品 数量|产品C 8", Rows(html, "dbGrid2"))

        ' The condition page restores the last posted condition: the product row's checkbox, the
        ' like operator and %C.
        html = w.GetPage("Appfunc/dataCond.aspx")
        Assert.Contains("<input id=""chkfldName_5"" type=""checkbox"" name=""chkfldName_5"" checked=""checked"" />", html)
        Assert.Contains("<option selected=""selected"" value=""like"">", html)
        Assert.Contains("value=""%C"" name=""txtv1_5""", html)
        html = w.PostBack("btnBack")
        ' Going back from the condition page keeps the condition applied, so the count stays at
        ' the two cases it matched.
        Assert.Equal("2", Count(html))
        Assert.Contains("checked=""checked""", w.GetPage("Appfunc/dataCond.aspx"))
    End Sub

    <Fact>
    Public Sub ReportQueryListsCasesAndDeletesOnlyOwn()
        Dim w As WebTestHelper = Open()
        Dim html As String = w.GetPage("Appfunc/rptQuery.aspx")
        ' The list's first page holds two cases with description, period, filler, department and
        ' fill time; the third case sits on page 2.
        Assert.Equal("查看 删除 报表说明 时标 填报人 填报部门 填报时间|查看 删除 上海 [2026]年[11]月 zhang 财务部 2026-11-20 10:00|查看 删除 南京 [2026]年[10]月 zhang 财务部 2026-10-25 09:30", Rows(html, "dbGrid"))
        Assert.Contains("<a href=""main.aspx?repref=1&amp;rcId=1"" target=""_parent"">查看</a>", html)
        Assert.Equal("3", Count(html))
        html = w.PostBack("btnNext")
        Assert.Equal("查看 北京 [2026]年[11]月 wang 销售部 2026-11-21 14:00", Rows(html, "dbGrid").Split("|"c)(1))
        ' The link is gone; a posted delete is refused all the same.
        w.PostBack("dbGrid$ctl01$ctl01")
        Assert.True(HasCase("3"))

        w.PostBack("btnFirst")
        ' The fill-time header sorts ascending on the first click and descending on the second,
        ' which puts the other user's case first. A third click restores ascending, so the first
        ' data row deleted below is case 2.
        html = w.PostBack("dbGrid$ctl00$ctl04")
        Assert.Matches("填报时间¡ü\|查看 删除 南京 .*\|查看 删除 上海 ", Rows(html, "dbGrid"))
        html = w.PostBack("dbGrid$ctl00$ctl04")
        Assert.Matches("填报时间¡ý\|查看 北京 .*\|查看 删除 上海 [^|]*$", Rows(html, "dbGrid"))
        w.PostBack("dbGrid$ctl00$ctl04")
        html = w.PostBack("dbGrid$ctl01$ctl01")
        Assert.False(HasCase("2"))
        Assert.Equal("2", Count(html))
    End Sub

    <Fact>
    Public Sub ReportConditionsNarrowTheListAndComeBack()
        Dim w As WebTestHelper = Open()
        w.GetPage("Appfunc/rptQuery.aspx")
        Dim html As String = w.PostBack("btnGotoCond")
        ' Both drop-downs open on 全部: the department with an empty value and the filler with -1,
        ' which the cases below post to mean no restriction.
        Assert.Contains("<option selected=""selected"" value=""""> 全部</option>", html)
        Assert.Contains("<option value=""-1""> 全部</option>", html)
        ' Template name, department, filler, fill time from-to, keywords; "" and -1 are "all".
        For Each c As String() In {
                New String() {"销售", "", "-1", "", "", "", "3"}, New String() {"设备", "", "-1", "", "", "", "0"},
                New String() {"", "2", "-1", "", "", "", "1"}, New String() {"", "", "1", "", "", "", "2"},
                New String() {"", "", "-1", "2026-11-21", "2026-11-30", "", "1"}, New String() {"", "1", "1", "", "2026-11-19", "南", "1"}}
            ' Each case reloads the condition page and posts all six fields, so none of the
            ' previous case's values stay in the form. For example, department 1, filler 1, an end
            ' date and keyword 南 leave one case.
            w.GetPage("Appfunc/rptCond.aspx")
            html = w.PostBack("btnQry", "", WebTestHelper.Values("txtrepName", c(0), "cbofillDept", c(1), "cbofiller", c(2), "txtfillTime1", c(3), "txtfillTime2", c(4), "txtkeywords", c(5)))
            Assert.Equal(c(6), Count(html))
        Next
        ' That last condition leaves only the 南京 case.
        Assert.Contains("南京", html)
        html = w.GetPage("Appfunc/rptCond.aspx")
        Assert.Contains("value=""南"" name=""txtkeywords""", html)
        Assert.Contains("<option selected=""selected"" value=""1"">zhang</option>", html)
        ' Back returns to the list with the last conditions still applied, so the count stays at
        ' one.
        html = w.PostBack("btnBack")
        Assert.Equal("1", Count(html))
    End Sub

    <Fact>
    Public Sub LogListsEntriesOfThePeriod()
        ' Two entries put first in the log: one today, one yesterday.
        Dim doc As XmlDocument = WebTestHelper.Store()
        Dim log As XmlNode = doc.SelectSingleNode("/db/log")
        For Each d As Integer In {-1, 0}
            Dim e As XmlElement = doc.CreateElement("entry")
            ' Both entries are timed at 08:00 of today and yesterday, so the day, week and month
            ' views below can be predicted whatever day the test runs.
            e.SetAttribute("time", Today.AddDays(d).ToString("yyyy-MM-dd") & " 08:00:00")
            e.SetAttribute("userId", "2")
            e.SetAttribute("desc", "day" & d)
            e.SetAttribute("rtId", "1")
            log.PrependChild(e)
        Next
        Dim dir As String = Environment.GetEnvironmentVariable("ES_DATA_DIR")
        ' The file goes to ES_DATA_DIR or, when that is unset or empty, to run/data under the
        ' repository root. The pages requested next are expected to list the two new entries.
        If dir = "" Then dir = IO.Path.Combine(WebTestHelper.RepoRoot(), "run", "data")
        doc.Save(IO.Path.Combine(dir, "ES.xml"))

        Dim w As New WebTestHelper
        w.SignIn("SYSADMIN", "admin")
        ' Type 1 lists only today's entries, so only day0 shows, with userId 2 rendered as a user
        ' name and rtId 1 as the template title.
        Dim html As String = w.GetPage("Appfunc/log.aspx?type=1")
        Assert.Equal("操作时间 操作人 操作描述 报表|" & Today.ToString("yyyy-MM-dd") & " 08:00:00 wang day0 月度销售报表", Rows(html, "dbGrid1"))
        ' Type 2 lists yesterday's entry alone, hence a count of 1.
        Assert.Contains("day-1", w.GetPage("Appfunc/log.aspx?type=2"))
        Assert.Equal("1", Count(w.Html))
        ' DayOfWeek gives Sunday as 0, so it is mapped to 7. A Wednesday (3) goes back 2 days and
        ' a Sunday goes back 6, both landing on that week's Monday.
        Dim monday As Date = Today.AddDays(1 - If(Today.DayOfWeek = 0, 7, Today.DayOfWeek))
        For Each t As String In {"3", "4"}
            html = w.GetPage("Appfunc/log.aspx?type=" & t)
            Assert.Contains("day0", html)
            ' Yesterday's entry belongs to the week view only when today is after Monday, and to
            ' the month view only when today is not the 1st, so the check holds on any day.
            Assert.Equal(If(t = "3", Today > monday, Today.Day > 1), html.Contains("day-1"))
        Next

        ' This range holds three seed entries; two clicks on the time header sort it the other
        ' way, and paging reaches the third entry.
        html = w.GetPage("Appfunc/log.aspx?type=5&startdate=2026-11-20&enddate=2026-11-21")
        Assert.Equal("3", Count(html))
        w.PostBack("dbGrid1$ctl00$ctl00")
        html = w.PostBack("dbGrid1$ctl00$ctl00")
        Assert.Equal("操作时间¡ý 操作人 操作描述 报表|2026-11-20 11:00:00 zhang Saved case 4 设备登记|2026-11-20 10:00:00 zhang Saved case 1 月度销售报表", Rows(html, "dbGrid1"))
        html = w.PostBack("btnNext")
        Assert.EndsWith("2026-11-21 14:00:00 wang Saved case 3 月度销售报表", Rows(html, "dbGrid1"))
        ' An empty range gives a count of 0 and a grid with only its header row.
        Assert.Equal("0", Count(w.GetPage("Appfunc/log.aspx?type=5&startdate=2000-01-01&enddate=2000-01-02")))
        Assert.Equal("操作时间 操作人 操作描述 报表", Rows(w.Html, "dbGrid1"))
        ' A user other than SYSADMIN sees his own entries.
        w = New WebTestHelper
        w.SignIn("zhang", "zhang123")
        ' For a user other than SYSADMIN the same range counts only that user's own two entries.
        Assert.Equal("2", Count(w.GetPage("Appfunc/log.aspx?type=5&startdate=2026-11-20&enddate=2026-11-21")))
    End Sub
End Class

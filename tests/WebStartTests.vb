Imports System.Collections.Generic
Imports System.Text.RegularExpressions

''' <summary>
''' The start of the web application as the site serves it: sign-in, frames and menu, the to-do
''' list, change password, leaving, the error page. Each test starts from the seed data.
''' </summary>
Public Class WebStartTests
    ''' <summary>
    ''' Each test starts from a fresh seed copy, so a changed password or an ended session in one
    ''' test cannot reach another.
    ''' </summary>
    Public Sub New()
        WebTestHelper.ResetData()
    End Sub

    Private Shared Function Sessions() As Integer
        ' One session element is added per sign-in and removed on leaving.
        Return WebTestHelper.Store("server").SelectNodes("/server/sessions/session").Count
    End Function

    ''' <summary>The to-do grid's work item ids, in the order shown.</summary>
    Private Shared Function WiIds(ByVal html As String) As String
        Dim ids As New List(Of String)
        ' Captures each row's work item id in page order; for the first page of the seed list the
        ' result is "1,4".
        For Each m As Match In Regex.Matches(html, "main\.aspx\?wiId=(\d+)")
            ids.Add(m.Groups(1).Value)
        Next
        Return String.Join(",", ids)
    End Function

    Private Shared Function PageOf(ByVal html As String) As String
        ' Joins the current-page and page-count labels, giving for example "1/2", or "/" when
        ' neither label is on the page.
        Return Regex.Match(html, "lblCurPage"">(\d+)<").Groups(1).Value & "/" & Regex.Match(html, "lblPageNum"">(\d+)<").Groups(1).Value
    End Function

    <Fact>
    Public Sub SignInOpensFramesAndMenu()
        Dim w As New WebTestHelper
        ' An empty path resolves to the site base, which serves the sign-in form.
        Dim html As String = w.GetPage("")
        Assert.Contains("name=""txtPwd""", html)
        html = w.SignIn("zhang", "zhang123")
        ' Redirects are followed, so Url is the final address after signing in.
        Assert.EndsWith("/esWeb/main/Frameset.aspx", w.Url)
        For Each f As String In New String() {"head", "left", "tail"}
            ' Only the left frame has a different page name: "left" maps to left_begin.aspx, while
            ' "head" maps to head.aspx.
            Assert.Contains("<frame name=""" & f & """ src=""" & If(f = "left", "left_begin", f) & ".aspx""", html)
        Next
        Assert.Contains("<frame name=""main"" src=""todolist.aspx""", html)
        Dim s As XmlElement = WebTestHelper.Store("server").SelectSingleNode("/server/sessions/session")
        ' The first session belongs to the signed-in user, id 1.
        Assert.Equal("1", s.GetAttribute("userId"))

        html = w.GetPage("main/left_begin.aspx")
        Assert.Contains("id=item0 onmouseup=turnit(0); style=cursor:'hand';>我的任务</td>", html)
        Assert.Contains("href=javascript:window.parent.main.location.href='../main/todolist.aspx'; target=main>待办的任务</a>", html)
        Assert.Contains("href=javascript:window.parent.main.location.href='../Appfunc/haveDone.aspx'; target=main>已完成的任务</a>", html)
        Assert.Contains("<a href=../Appfunc/main.aspx?repref=1 target=main>月度销售报表</a>", html)
        Assert.Contains("<a href=../Appfunc/main.aspx?repref=2 target=main>设备登记</a>", html)
        ' A group starts closed; turnit shows and hides its content.
        Assert.Contains("<td id=Content1 style=display:none>", html)
        ' Pins the toggle: turnit(n) switches ContentN's display between "none" and "".
        Assert.Matches("function turnit\(n\) \{\s*var c = document.getElementById\(""Content"" \+ n\);\s*c.style.display = c.style.display == ""none"" \? """" : ""none"";", html)
        ' Resolve takes ".." relative to the current Url, main/left_begin.aspx, so this fetches
        ' /esWeb/images/plus.gif and checks for a GIF header.
        Assert.StartsWith("GIF89a", w.GetPage("../images/plus.gif"))
    End Sub

    <Fact>
    Public Sub SignInRefusesWrongPasswordAndEmptyField()
        Dim w As New WebTestHelper
        Dim html As String = w.SignIn("zhang", "wrong")
        Assert.EndsWith("/esWeb/login.aspx", w.Url)
        Assert.Contains("Wrong user name or password.", html)
        html = w.SignIn("zhang", "")
        Assert.Contains("请输入用户名和密码", html)
        ' Neither refused attempt leaves a session behind.
        Assert.Equal(0, Sessions())
    End Sub

    <Fact>
    Public Sub SysadminLandsOnAdminMenu()
        Dim w As New WebTestHelper
        w.SignIn("SYSADMIN", "admin")
        Dim html As String = w.GetPage("main/left_begin.aspx")
        ' The admin's menu request ends on left_sa.aspx after the redirect.
        Assert.EndsWith("/esWeb/main/left_sa.aspx", w.Url)
        Assert.Contains("href=""../sa/chgPwd.aspx"" target=""main""", html)
        For t As Integer = 1 To 4
            ' One log link for each type, 1 through 4.
            Assert.Contains("href=""../Appfunc/log.aspx?type=" & t & """ target=""main""", html)
        Next
    End Sub

    <Fact>
    Public Sub ToDoListShowsWaitingItemsWithLinks()
        Dim w As New WebTestHelper
        w.SignIn("zhang", "zhang123")
        Dim html As String = w.GetPage("main/todolist.aspx")
        ' Only the first header is plain text; each of the others is a sort link.
        Assert.Matches("<td>打开</td><td><a [^>]*>工作项名称</a></td><td><a [^>]*>工作描述</a></td><td><a [^>]*>发起人</a></td><td><a [^>]*>发起时间</a></td><td><a [^>]*>截止时间</a></td>", html)
        Assert.Contains("<a href=""../Appfunc/main.aspx?wiId=1&amp;rcId=1&amp;wiNo=0&amp;repref=1&amp;aepUrl=HTTP://localhost/esWeb/main/todolist.aspx"">处理</a></td><td>填报</td><td>五月销售报表</td><td>SYSADMIN</td>", html)
        ' Page size 2: wi 1 and 4 on page 1 of 2, wi 5 (waiting, not 2 completed nor 3 of wang) on page 2.
        Assert.Equal("1,4", WiIds(html))
        ' Three waiting items in total at two per page gives the "1/2" below.
        Assert.Contains("lblRecordNum"">3<", html)
        Assert.Equal("1/2", PageOf(html))
    End Sub

    <Fact>
    Public Sub ToDoListSortsByHeaderThenTheOtherWay()
        Dim w As New WebTestHelper
        w.SignIn("zhang", "zhang123")
        Dim html As String = w.GetPage("main/todolist.aspx")
        ' Takes the postback target from the deadline header link; &#39; is the encoded quote
        ' around it.
        Dim target As String = Regex.Match(html, "__doPostBack\(&#39;([^&]+)&#39;,&#39;&#39;\)"">截止时间").Groups(1).Value
        html = w.PostBack(target)
        ' The first click sorts ascending, giving 4,1; the second click on the same header
        ' reverses it.
        Assert.Equal("deadline asc", w.FormFields()("txtSortField"))
        Assert.Equal("4,1", WiIds(html))
        html = w.PostBack(target)
        Assert.Equal("deadline desc", w.FormFields()("txtSortField"))
        Assert.Equal("1,4", WiIds(html))
    End Sub

    <Fact>
    Public Sub ToDoListPagesWithButtonsAndPageBox()
        Dim w As New WebTestHelper
        w.SignIn("zhang", "zhang123")
        w.GetPage("main/todolist.aspx")
        ' Each step lists the control, the page-box value, the expected "current/total" and the
        ' expected ids. Non-numbers and 0 land on page 1, and 9, beyond the count, lands on the
        ' last page, 2.
        Dim steps As String()() = {
            New String() {"btnNext", "", "2/2", "5"}, New String() {"btnPre", "", "1/2", "1,4"},
            New String() {"btnLast", "", "2/2", "5"}, New String() {"btnFirst", "", "1/2", "1,4"},
            New String() {"btnGo", "2", "2/2", "5"}, New String() {"btnGo", "x", "1/2", "1,4"},
            New String() {"btnGo", "9", "2/2", "5"}, New String() {"btnGo", "0", "1/2", "1,4"}}
        For Each s As String() In steps
            Dim html As String
            If s(0) = "btnGo" Then
                ' btnGo is posted as a clicked submit button carrying the box value; the other
                ' buttons go through __EVENTTARGET as link buttons.
                html = w.Post(WebTestHelper.Values("txtCurPage", s(1)), "btnGo")
            Else
                html = w.PostBack(s(0))
            End If
            Assert.Equal(s(2), PageOf(html))
            Assert.Equal(s(3), WiIds(html))
        Next
    End Sub

    <Fact>
    Public Sub ChangePasswordChecksEntriesAndOldPassword()
        Dim w As New WebTestHelper
        w.SignIn("zhang", "zhang123")
        ' Loads the form, so the later posts carry its hidden fields and action.
        w.GetPage("sa/chgPwd.aspx")
        ' Mismatch, then wrong old password, and only the third post, where both checks pass,
        ' changes the password.
        Dim html As String = w.Post(WebTestHelper.Values("txtOldPwd", "zhang123", "txtNewPwd", "n1", "txtNewPwd1", "n2"), "btnOk")
        Assert.Contains("两次输入的新密码不一致", html)
        html = w.Post(WebTestHelper.Values("txtOldPwd", "bad", "txtNewPwd", "n1", "txtNewPwd1", "n1"), "btnOk")
        Assert.Contains("The old password is wrong.", html)
        html = w.Post(WebTestHelper.Values("txtOldPwd", "zhang123", "txtNewPwd", "n1", "txtNewPwd1", "n1"), "btnOk")
        Assert.Contains("密码修改成功", html)
        ' A new helper has an empty cookie jar, so this sign-in proves the new password was
        ' stored.
        Dim w2 As New WebTestHelper
        w2.SignIn("zhang", "n1")
        Assert.EndsWith("/esWeb/main/Frameset.aspx", w2.Url)
    End Sub

    <Fact>
    Public Sub LeaveEndsTheSession()
        Dim w As New WebTestHelper
        w.SignIn("wang", "wang123")
        Assert.Equal(1, Sessions())
        Assert.Contains("main.aspx?wiId=3", w.GetPage("main/todolist.aspx"))
        ' Leaving targets _top, so the whole frameset is replaced.
        Assert.Contains("target=""_top""", w.GetPage("main/head.aspx"))
        ' Posts back the head page, which is the page now held in Html.
        w.PostBack("btnLeave")
        Assert.Equal(0, Sessions())
        Assert.EndsWith("/esWeb/login.aspx", w.Url)
        Assert.DoesNotContain("main.aspx?wiId=", w.GetPage("main/todolist.aspx"))
    End Sub

    <Fact>
    Public Sub MenuWithoutSessionOpensErrorPopup()
        ' Without a session, the menu page opens the error page; the capture is relative to the
        ' site base, which GetPage prefixes.
        Dim m As Match = Regex.Match(New WebTestHelper().GetPage("main/left_begin.aspx"), "window\.open\(""HTTP://localhost/esWeb/(inc/showError\.aspx\?[^""]+)""")
        Assert.True(m.Success)
        Assert.Contains("is not reachable", New WebTestHelper().GetPage(m.Groups(1).Value))
    End Sub

    <Fact>
    Public Sub ErrorPageShowsNumberAndMessageWithBreaks()
        Dim w As New WebTestHelper
        ' The message carries a CR LF pair and markup; the page is expected to show two breaks and
        ' encode the markup.
        Dim html As String = w.GetPage("inc/showError.aspx?errNumber=-3001&errMessage=" & Uri.EscapeDataString("first" & vbCrLf & "second.<p>Please"))
        Assert.Contains("<span id=""lblNumber"">-3001</span>", html)
        Assert.Contains("<span id=""lblError"">first<br><br>second.&lt;p&gt;Please</span>", html)
    End Sub
End Class

Imports System.Reflection
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>Test-only resources: each key reads as itself followed by three "@" slots.</summary>
Friend Class KeyRm
    Inherits Resources.ResourceManager
    ''' <summary>
    ''' Each key comes back as itself plus three "@", so an assertion shows which key was read and
    ''' how many slots were filled. For example, key 00172 filled with 2024 and 2 reads
    ''' "00172[2024][2]@" in PubfuncTests.
    ''' </summary>
    Public Overrides Function GetString(ByVal name As String) As String
        Return name & "@@@"
    End Function
End Class

''' <summary>A Page joined to a request for http://localhost/esWeb/x.aspx, with Application("RM") and a session.</summary>
Friend Module HelperPage
    ''' <summary>
    ''' Receives everything the fake request writes to its response. NewPage replaces it, so Written
    ''' only sees the page created last. The field is shared by every test, which is why the
    ''' assembly turns test parallelization off.
    ''' </summary>
    Private mOut As IO.StringWriter

    Function NewPage() As Page
        ' Fixing the culture to en-US pins expected strings such as "3/15/2024" and "12:00:00 PM"
        ' regardless of the machine's settings.
        Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-US")
        Dim p As New Page
        mOut = New IO.StringWriter
        ' The application is at virtual path /esWeb and the physical path is the temp folder. The
        ' query string is empty and output goes to mOut.
        Dim c As New HttpContext(New Hosting.SimpleWorkerRequest("/esWeb", IO.Path.GetTempPath, "x.aspx", "", mOut))
        ' SetContext is not public. Invoking it binds the page's Request, Response and Application
        ' to this context without running a page life cycle.
        GetType(Page).GetMethod("SetContext", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(p, {c})
        ' Adds an in-process session with id "s" so that Session("target") and similar reads work
        ' on this page.
        SessionState.SessionStateUtility.AddHttpSessionStateToContext(c, New SessionState.HttpSessionStateContainer("s", New SessionState.SessionStateItemCollection, Nothing, 20, False, HttpCookieMode.UseCookies, SessionState.SessionStateMode.InProc, False))
        ' Page-based messages read this resource manager, which is why errDebug's alert shows keys
        ' like 00066@@@.
        p.Application("RM") = New KeyRm
        Return p
    End Function

    ''' <summary>The client script blocks, then the startup scripts, as the page would render them.</summary>
    Function Scripts(ByVal p As Page) As String
        Dim w As New HtmlTextWriter(New IO.StringWriter)
        ' Client script blocks are written before startup scripts, matching page rendering.
        ' InnerScriptPlacesBlockOrStartup relies on that order.
        For Each m In {"WriteClientScriptBlocks", "WriteStartupScriptBlocks"}
            ' These ClientScriptManager writers are internal, so they are reached by reflection
            ' instead of rendering the whole page.
            GetType(ClientScriptManager).GetMethod(m, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(p.ClientScript, {w})
        Next
        Return w.InnerWriter.ToString
    End Function

    Function Written(ByVal p As Page) As String
        ' Response output is buffered, so Flush pushes it through the worker request into mOut.
        p.Response.Flush()
        Return mOut.ToString
    End Function

    Function Cbo(ByVal p As Page) As DropDownList
        Dim d As New DropDownList
        ' The fixed ID appears in error messages, e.g. errMessage=00063[cbo][...] in
        ' DropListFailuresLeaveOneEmptyItemAndShowError.
        d.ID = "cbo"
        ' Adding the list to the page gives it a Page, so errors it reports land in the scripts
        ' that Scripts reads.
        p.Controls.Add(d)
        Return d
    End Function
End Module

Public Class ErrWindowTests
    ''' <summary>
    ''' xUnit creates a new instance for each test, so every test starts with a fresh page and no
    ''' registered scripts.
    ''' </summary>
    Private ReadOnly mPage As Page = NewPage()

    <Fact>
    Public Sub ErrDebugOpensShowErrorOnceAndAlertsEscaped()
        ESWeb.errWindow.errDebug(mPage, "-5", "say ""hi"" & go")
        ESWeb.errWindow.errDebug(mPage, "-6", "later")
        Dim s As String = Scripts(mPage)
        ' Only the first errDebug on a page opens showError; the second message never reaches the
        ' scripts.
        Assert.DoesNotContain("later", s)
        ' In the URL, the message's quotes appear doubled (%22%22), "&" becomes %26 and spaces
        ' become +.
        Assert.Contains("<script language=javascript>" & vbCrLf & "window.open(""HTTP://127.0.0.1/esWeb/inc/showError.aspx?errMessage=say+%22%22hi%22%22+%26+go&errNumber=-5"",""errorPage"",""width=400,height=300,resizable=yes"");" & vbCrLf & "</script>" & vbCrLf, s)
        Dim p As Page = NewPage()
        ' With False, an alert is emitted instead. Its lines are prefixed with keys and escaped
        ' for JavaScript: quotes, backslash, </script>, line break, U+2028 and control characters.
        ESWeb.errWindow.errDebug(p, "-7", "a""b'</script>" & vbCrLf & "c\" & ChrW(&H2028) & Chr(1), False)
        Assert.Contains("alert(""00066@@@-7\n00067@@@a\""b\'\x3c/script\x3e\nc\\\u2028\x01\n"")" & vbCrLf & "</script>", Scripts(p))
    End Sub

    <Fact>
    Public Sub InnerScriptPlacesBlockOrStartup()
        ESWeb.errWindow.innerScript(mPage, "go();")
        ' The second call carries a language, a key, False and 1. The test shows it is registered
        ' as a startup script under "late".
        ESWeb.errWindow.innerScript(mPage, "end();", "vbscript", "late", False, 1)
        Assert.True(mPage.IsClientScriptBlockRegistered("showMsgClientScript"))
        Assert.True(mPage.IsStartupScriptRegistered("late"))
        Dim s As String = Scripts(mPage)
        Assert.Contains("<script language=JavaScript defer>" & vbCrLf & "go();" & vbCrLf & "</script>" & vbCrLf, s)
        Assert.Contains("<script language=vbscript>" & vbCrLf & "end();" & vbCrLf & "</script>" & vbCrLf, s)
        Assert.True(s.IndexOf("go();") < s.IndexOf("end();"))
    End Sub
End Class

Public Class MenuTests
    Private ReadOnly mPage As Page = NewPage()

    <Fact>
    Public Sub ShowTreeGroupsAdjacentLinks()
        Dim a(2, 2) As Object
        Dim v = {"G1", "Open", " a.aspx ", "G1", "Query", "q.aspx", "G2", "Log", "l.aspx"}
        For i = 0 To 8
            ' Row 0 holds the group, row 1 the caption and row 2 the url. For example, i=4 fills
            ' a(1,1)="Query", and the first two links share G1.
            a(i Mod 3, i \ 3) = v(i)
        Next
        mPage.Session("target") = "main"
        ' Numbering starts at 5: G1 gets Img5/item5/Content5 and G2 gets 6. The url " a.aspx " is
        ' written trimmed, with the target taken from Session("target").
        Call New ESWeb.inc.Menu().ShowTree(mPage, a, 5)
        Dim s As String = Written(mPage)
        Assert.StartsWith("<table border=0><tr><td width=24 STYLE=cursor:'hand'; onmouseup=turnit(5); align=right><img src=../images/plus.gif id= Img5></td><td id=item5 onmouseup=turnit(5); style=cursor:'hand';>G1</td></tr><tr><td width=24 id=Aux5></td><td id=Content5 style=display:none>	<table border=0><tr><td><a href=a.aspx target=main>Open</a></td></tr><tr><td><a href=q.aspx target=main>Query</a></td></tr></tr></table></td></tr><tr>", s)
        Assert.Contains("turnit(6); style=cursor:'hand';>G2</td>", s)
        Assert.EndsWith("<a href=l.aspx target=main>Log</a></td></tr></tr></table></td></tr></table>", s)
        Assert.DoesNotContain("Img7", s)
    End Sub

    <Fact>
    Public Sub ShowTreeEmptyAndMenuTitle()
        ' A second dimension of -1 gives zero entries, so only the outer table tags are written.
        Dim a(2, -1) As Object
        Call New ESWeb.inc.Menu().ShowTree(mPage, a, 0)
        Assert.Equal("<table border=0></table>", Written(mPage))
        mPage.Application("focusColor") = "#0000FF"
        ' The title is trimmed and preceded by five &nbsp;, and Application("focusColor") colours
        ' both the text and the rule cell.
        Call New ESWeb.inc.Menu().showMenuTitle(mPage, " Reports ")
        Dim s As String = Written(mPage)
        Assert.Contains("<td width=100% ><font color=#0000FF>&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;Reports</font></td>", s)
        Assert.Contains("<td width=100% bgcolor=#0000FF></td>", s)
        Assert.EndsWith("</table>", s)
    End Sub
End Class

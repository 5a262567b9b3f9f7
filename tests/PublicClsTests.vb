Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ESWeb

Public Class PublicClsTests
    Private ReadOnly mPage As Page = NewPage()

    <Fact>
    Public Sub InsteadDoublesQuotesAndTrimsEnd()
        ' Mode 1 doubles single quotes and trims trailing spaces, mode 2 doubles double quotes,
        ' and mode 0 does both. A string of only spaces comes back untouched.
        Assert.Equal("O''Neil ""x""", publicCls.instead("O'Neil ""x""  ", 1))
        Assert.Equal("O'Neil """"x""""", publicCls.instead("O'Neil ""x""", 2))
        Assert.Equal("O''Neil """"x""""", publicCls.instead("O'Neil ""x""", 0))
        Assert.Equal("   ", publicCls.instead("   ", 1))
    End Sub

    <Fact>
    Public Sub RmFuncFillsEachAtInTurn()
        ' Each argument replaces the next "@" with [argument]. Surplus arguments are ignored and
        ' no arguments leave the text as is.
        Assert.Equal("a [x] b @", publicCls.rmFunc("a @ b @", "x"))
        Assert.Equal("[1]-[2]", publicCls.rmFunc("@-@", "1", "2", "3"))
        Assert.Equal("a @", publicCls.rmFunc("a @"))
    End Sub

    <Fact>
    Public Sub NumToDateAndDateToNumAreInverse()
        ' The values fit OLE Automation day numbers, where day 0 is 12/30/1899. A whole number
        ' prints without a time.
        Assert.Equal("1/2/1900 12:00:00 PM", publicCls.numToDate(3.5))
        Assert.Equal("3/15/2024", publicCls.numToDate(45366))
        ' The fraction 0.2710069444 × 86400 ≈ 23415 seconds, which is 6:30:15.
        Assert.Equal("3/15/2024 6:30:15 AM", publicCls.numToDate(45366.2710069444))
        Assert.Equal(3.5, publicCls.dateToNum("1/2/1900 12:00"))
        Assert.Equal(45366, publicCls.dateToNum("3/15/2024"))
        Assert.Equal(45366.2710069444, publicCls.dateToNum("3/15/2024 6:30:15 AM"))
        ' Text that is not a date converts to 0.
        Assert.Equal(0, publicCls.dateToNum("soon"))
    End Sub

    <Fact>
    Public Sub SetGridHeaderTextMarksSortedColumn()
        Dim g As New DataGrid With {.AllowSorting = True, .AutoGenerateColumns = False}
        For Each h In {"Name", "Age", "Sex"}
            g.Columns.Add(New BoundColumn With {.HeaderText = h, .SortExpression = h.ToLower})
        Next
        ' The sort expression is matched after trimming and ignoring case, and " desc" adds the
        ' marker. The later "Sex" call, without a direction, marks nothing and leaves Age's
        ' marker.
        publicCls.setGridHeaderText(g, " AGE desc ")
        publicCls.setGridHeaderText(g, "Sex")
        Assert.Equal({"Name", "Age¡ý", "Sex"}, g.Columns.Cast(Of DataGridColumn).Select(Function(c) c.HeaderText).ToArray)
        Dim t As New DataTable
        t.Columns.Add("Name")
        t.Columns.Add("Age")
        g = New DataGrid With {.AllowSorting = True, .DataSource = t}
        mPage.Controls.Add(g)
        g.DataBind()
        ' With generated columns, the first control of the grid's inner table is the header row.
        ' The LinkButton put first in a cell stands in for the sort link whose Text gets the
        ' marker.
        Dim hdr As TableRow = g.Controls(0).Controls(0)
        Dim l As New LinkButton With {.Text = "Age"}
        hdr.Cells(1).Controls.AddAt(0, l)
        publicCls.setGridHeaderText(g, "age asc")
        Assert.Equal("Age¡ü", l.Text)
    End Sub

    <Fact>
    Public Sub SetDropListValueSelectsOneByValue()
        Dim d As DropDownList = Cbo(mPage)
        publicCls.CreateDropListBydef(d, "a:A,b:B,c:C", "a")
        d.Items(2).Selected = True
        ' The value is trimmed before matching. The call returns 1 on a match and -1 otherwise,
        ' and clears the earlier manual selection, so exactly one item stays selected.
        Assert.Equal(1, publicCls.SetDropListValue(d, " b "))
        Assert.Equal(1, d.Items.Cast(Of ListItem).Count(Function(i) i.Selected))
        Assert.Equal(-1, publicCls.SetDropListValue(d, "z"))
        Assert.Equal(-1, publicCls.SetDropListValue(d, Nothing, Nothing))
        Assert.Equal("b", d.SelectedValue)
        ' "[noVal]" makes the text argument do the matching: "C" selects value c although the
        ' return is still 1.
        Assert.Equal(1, publicCls.SetDropListValue(d, "[noVal]", "C"))
        Assert.Equal("c", d.SelectedValue)
    End Sub

    <Fact>
    Public Sub CreateDropListBydefBuildsItemsAndDefault()
        Dim d As DropDownList = Cbo(mPage)
        ' Entries with three parts such as "c:d:e" are dropped, and "b" alone is both value and
        ' text. The default " b" is trimmed and selects index 1.
        publicCls.CreateDropListBydef(d, "a:A,b,c:d:e", " b")
        Assert.Equal({"a=A", "b=b"}, d.Items.Cast(Of ListItem).Select(Function(i) i.Value & "=" & i.Text).ToArray)
        Assert.Equal(1, d.SelectedIndex)
        publicCls.CreateDropListBydef(d, "x:y:z,a:A,b", "b")
        Assert.Equal("b", d.SelectedValue)
        Assert.Equal("", Scripts(mPage))
    End Sub

    <Fact>
    Public Sub DropListFailuresLeaveOneEmptyItemAndShowError()
        Dim d As DropDownList = Cbo(mPage)
        ' A Nothing default counts as a failure: the list keeps one placeholder item and the error
        ' window gets -607.
        publicCls.CreateDropListBydef(d, "a:A", Nothing)
        Assert.Equal("=00062@@@", d.Items.Cast(Of ListItem).Single.Value & "=" & d.Items(0).Text)
        Assert.Contains("errNumber=-607""", Scripts(mPage))
        Dim p As Page = NewPage()
        d = Cbo(p)
        d.Items.Add("old")
        ' Port 1 with a one-second timeout makes the query fail. Old items are replaced by the
        ' placeholder, and the message brackets the control ID, the error and the SQL.
        publicCls.CreateDropList(d, "Server=127.0.0.1,1;Connect Timeout=1", "select id, name from dept")
        Assert.Equal("=00062@@@", d.Items.Cast(Of ListItem).Single.Value & "=" & d.Items(0).Text)
        Assert.Contains("errNumber=-518""", Scripts(p))
        Assert.Matches("errMessage=00063%5bcbo%5d%5b.+%5d%5bselect\+id%2c\+name\+from\+dept%5d&", Scripts(p))
    End Sub

    <Fact>
    Public Sub FuncBannerBuildsButtonCells()
        Dim tr As New TableRow
        Dim fired As String = ""
        tr.Cells.Add(New TableCell)
        ' Each entry is text:command:argument:script[:language]. A plain script becomes
        ' "javascript:return …;", a language is placed before the call, and a missing or blank
        ' script adds no onclick.
        publicCls.funcBanner("Save:save:1:check(),Del:del:2:go():VBScript,Back:back,Copy:save::  :js", "Red", "Blue", 80, tr, Sub(o, e) fired = e.CommandName)
        ' The row's existing cell is replaced by four button cells plus one empty trailing cell.
        ' IDs are command_position.
        Assert.Equal(5, tr.Cells.Count)
        Dim b = Enumerable.Range(0, 4).Select(Function(i) CType(tr.Cells(i).Controls(0), LinkButton)).ToArray
        Assert.Equal({"save_0", "del_1", "back_2", "save_3"}, b.Select(Function(x) x.ID).ToArray)
        Assert.Equal({"javascript:return check();", "javascript:VBScript:go();", Nothing, Nothing}, b.Select(Function(x) x.Attributes("onclick")).ToArray)
        Assert.Equal("Save|save|1|Blue|80px", b(0).Text & "|" & b(0).CommandName & "|" & b(0).CommandArgument & "|" & b(0).ForeColor.Name & "|" & tr.Cells(0).Width.ToString)
        Assert.Equal(0, tr.Cells(4).Controls.Count)
        Assert.Equal("Red", tr.BackColor.Name)
        ' OnCommand is protected, so it is invoked by reflection to show that the handler passed
        ' to funcBanner receives the command.
        GetType(LinkButton).GetMethod("OnCommand", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(b(1), {New CommandEventArgs("del", "2")})
        Assert.Equal("del", fired)
        ' An empty spec clears the row but keeps the earlier Red background instead of White.
        publicCls.funcBanner("", "White", "Blue", 80, tr, Nothing)
        Assert.Equal(0, tr.Cells.Count)
        Assert.Equal("Red", tr.BackColor.Name)
    End Sub

    <Fact>
    Public Sub SetPanelDisabledDisablesInputsInNestedPanels()
        Dim pal As New Panel, inner As New Panel
        Dim t As New TextBox, d As New DropDownList, r As New RadioButton, b As New Button, c As New CheckBox, h As New HtmlControls.HtmlInputText
        For Each x As Control In {t, d, b, inner}
            pal.Controls.Add(x)
        Next
        inner.Controls.Add(r)
        inner.Controls.Add(c)
        inner.Controls.Add(h)
        ' Only the TextBox, DropDownList and the nested RadioButton are disabled. The Button,
        ' CheckBox and HtmlInputText stay enabled.
        publicCls.setPanelDisabled(pal)
        Assert.Equal({False, False, False, True, True, True}, {t.Enabled, d.Enabled, r.Enabled, b.Enabled, c.Enabled, h.Disabled})
    End Sub
End Class

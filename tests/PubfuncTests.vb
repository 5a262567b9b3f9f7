Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ESWeb.inc

Public Class PubfuncTests
    Private ReadOnly mPage As Page = NewPage()

    <Fact>
    Public Sub GetMondayMovesSundayForwardOthersBack()
        ' 3/10/2024 is a Sunday and moves forward to Monday 3/11. Wednesday 3/13 and Saturday 3/16
        ' move back to that same Monday.
        For Each d In {#3/10/2024#, #3/11/2024#, #3/13/2024#, #3/16/2024#}
            Assert.Equal(#3/11/2024#, pubfunc.getMonday(d))
        Next
    End Sub

    <Theory>
    <InlineData(1, 0, "2024,0,0,0,0,0,0,0", "1/1/2024 0:0:0|12/31/2024 23:59:59|yy=2024|202400163@@@")>
    <InlineData(2, 0, "2024,2,0,0,0,0,0,0", "7/1/2024 0:0:0|12/31/2024 23:59:59|yy=2024,hy=2|202400163@@@00131@@@")>
    <InlineData(3, 0, "2024,0,2,0,0,0,0,0", "4/1/2024 0:0:0|6/30/2024 23:59:59|yy=2024,qq=2|00172[2024][2]@")>
    <InlineData(4, 0, "2024,0,0,2,0,0,0,0", "2/1/2024 0:0:0|2/29/2024 23:59:59|yy=2024,mm=2|00173[2024][2]@")>
    <InlineData(5, 0, "2024,0,0,4,2,0,0,0", "4/16/2024 0:0:0|4/30/2024 23:59:59|yy=2024,mm=4,hm=2|00175[2024][4]@")>
    <InlineData(5, 0, "2024,0,0,2,2,0,0,0", "2/16/2024 0:0:0|2/29/2024 23:59:59|yy=2024,mm=2,hm=2|00175[2024][2]@")>
    <InlineData(6, 25, "2024,0,0,4,0,3,0,0", "4/21/2024 0:0:0|4/30/2024 23:59:59|yy=2024,mm=4,td=3|00178[2024][4]@")>
    <InlineData(6, 0, "2024,0,0,5,0,3,0,0", "5/21/2024 0:0:0|5/31/2024 23:59:59|yy=2024,mm=5,td=3|00178[2024][5]@")>
    <InlineData(7, 0, "0,0,0,0,0,0,0,0", "3/11/2024 0:0:0|3/17/2024 23:59:59|ww=3/11/2024|3/11/2024--3/17/2024")>
    <InlineData(8, 0, "2024,0,0,4,0,0,5,0", "4/5/2024 0:0:0|4/5/2024 23:59:59|yy=2024,mm=4,dd=5|00179[2024][4][5]")>
    <InlineData(9, 0, "2024,0,0,4,0,0,5,2", "4/5/2024 8:0:0|4/5/2024 15:59:59|yy=2024,mm=4,dd=5,ws=2|00179[2024][4][5] 00143@@@")>
    <InlineData(4, 25, "2024,0,0,3,0,0,0,0", "2/26/2024 0:0:0|3/25/2024 23:59:59|yy=2024,mm=3|00173[2024][3]@")>
    <InlineData(4, 28, "2023,0,0,2,0,0,0,0", "1/29/2023 0:0:0|2/28/2023 23:59:59|yy=2023,mm=2|00173[2023][2]@")>
    <InlineData(4, 28, "2023,0,0,3,0,0,0,0", "3/1/2023 0:0:0|3/28/2023 23:59:59|yy=2023,mm=3|00173[2023][3]@")>
    <InlineData(1, 25, "2024,0,0,0,0,0,0,0", "12/26/2023 0:0:0|12/25/2024 23:59:59|yy=2024|202400163@@@")>
    <InlineData(3, 30, "2024,0,1,0,0,0,0,0", "1/1/2024 0:0:0|3/31/2024 23:59:59|yy=2024,qq=1|00172[2024][1]@")>
    Public Sub TimeCombinerGivesPeriod(ByVal cycle As Integer, ByVal acctDay As Integer, ByVal parts As String, ByVal expected As String)
        ' The eight parts are the values that info reports as yy, hy, qq, mm, hm, td, dd and ws.
        ' The reference date 3/13/2024 is passed between the sixth and seventh.
        Dim p = Split(parts, ",")
        Dim st, et, info, desc As String
        ' Math.Sign turns the accounting day into a flag: 1 when a day is given, 0 otherwise. In
        ' desc, keys are filled by rmFunc, such as "00173[2024][2]@".
        Assert.True(pubfunc.TimeCombiner(New KeyRm, cycle, Math.Sign(acctDay), acctDay, p(0), p(1), p(2), p(3), p(4), p(5), #3/13/2024#, p(6), p(7), st, et, info, desc))
        Assert.Equal(expected, Join({st, et, info, desc}, "|"))
    End Sub

    <Fact>
    Public Sub TimeCombinerCurrentPeriodIsToday()
        Dim st, et, info, desc As String
        ' Cycle 0 with all parts zero and no date gives today from 0:0:0 to 23:59:59, so the
        ' expectation is built from Today when the test runs.
        Assert.True(pubfunc.TimeCombiner(New KeyRm, 0, 0, 0, 0, 0, 0, 0, 0, 0, Nothing, 0, 0, st, et, info, desc))
        Assert.Equal(Today.ToShortDateString & " 0:0:0|" & Today.ToShortDateString & " 23:59:59", st & "|" & et)
    End Sub

    <Fact>
    Public Sub TimeCombinerRejectsMissingPart()
        Dim st, et, info, desc As String
        ' A month cycle without its month fails with an Exception whose message is the resource
        ' key alone.
        Dim ex = Assert.Throws(Of Exception)(Function() pubfunc.TimeCombiner(New KeyRm, 4, 0, 0, 2024, 0, 0, 0, 0, 0, Nothing, 0, 0, st, et, info, desc))
        Assert.Equal("00166@@@", ex.Message)
    End Sub

    Private Function Items(ByVal d As DropDownList) As String
        ' Lists value=text pairs, then the selected index.
        Return Join(d.Items.Cast(Of ListItem).Select(Function(i) i.Value & "=" & i.Text).ToArray, ",") & "|" & d.SelectedIndex
    End Function

    <Fact>
    Public Sub SetCboByXMLAddsBlanksThenRowsAndSelects()
        Dim d As DropDownList = Cbo(mPage)
        Const x As String = "<r><i id='1' name='A'/><i id='2' name='B'/></r>"
        ' "0:--" gives value 0 with text --, while "(all)" has no colon and serves as both. Then
        ' come the XML rows, so value "2" ends up at index 3.
        pubfunc.setCboByXML(d, x, "0:--,(all)", "id,name", "2")
        Assert.Equal("0=--,(all)=(all),1=A,2=B|3", Items(d))
        ' With one field name, "name" supplies both value and text. " : " yields a single-space
        ' blank, and row A is selected at index 1.
        pubfunc.setCboByXML(d, x, " : ", "name", "", "A")
        Assert.Equal(" = ,A=A,B=B|1", Items(d))
        ' No error window is registered when the XML is well formed.
        Assert.Equal("", Scripts(mPage))
    End Sub

    <Fact>
    Public Sub SetCboByXMLFailures()
        Dim d As DropDownList = Cbo(mPage)
        ' Empty XML leaves exactly one item, with an empty value and text 00062@@@.
        pubfunc.setCboByXML(d, "", "0:--", "id,name")
        Assert.Equal("=00062@@@|0", Items(d))
        ' Three field names are rejected by throwing, not through the error window.
        Assert.Equal("00180@@@", Assert.Throws(Of Exception)(Sub() pubfunc.setCboByXML(d, "<r/>", "", "a,b,c")).Message)
        ' Malformed XML keeps the blank item and reports through the error window.
        pubfunc.setCboByXML(d, "<r>" & vbLf & "<i", "0:--", "id,name")
        Assert.Equal("0=--|0", Items(d))
        Assert.Contains("&errNumber=2""", Scripts(mPage))
    End Sub
End Class

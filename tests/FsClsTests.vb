Imports ESWeb.inc

Public Class FsClsTests
    ''' <summary>
    ''' Inserts row (column) 3 next to table 1, whose only line is 2; the formula cell D4 moves to 5,
    ''' its range end 3 to 4 and its relative reference to line 1 grows by one.
    ''' </summary>
    <Theory>
    <InlineData("r", "c", 1, "=SUM(R2C2:R3C2)+R[-3]C1", "R2C2:R3C2", "R[-3]C1", "=SUM(R2C2:R4C2)+R[-4]C1")>
    <InlineData("c", "r", 2, "=SUM(R2C2:R2C3)+R1C[-3]", "R2C2:R2C3", "R1C[-3]", "=SUM(R2C2:R2C4)+R1C[-4]")>
    Public Sub InsertRCShiftsCellsAndFormula(ByVal a As String, ByVal o As String, ByVal type As Integer, ByVal f As String, ByVal a1 As String, ByVal a2 As String, ByVal expected As String)
        Dim u As String = UCase(a)
        Dim b As New XmlDocument, fs As New XmlDocument
        b.LoadXml(String.Format("<book><sheet index='1' {0}n='4' {1}n='4'><table id='1' type='{2}' {0}1='2' {0}n='1' {1}1='1' {1}n='4'><cell id='A2' {0}1='2' {1}1='1'><text>x</text><formula/></cell></table><table id='2' type='0' {0}1='4' {0}n='1' {1}1='1' {1}n='4'><cell id='D4' {0}1='4' {1}1='4'><text/><formula>{3}</formula></cell></table></sheet></book>", a, o, type, f))
        fs.LoadXml(String.Format("<formula><formula resultSheet='0' resultCell='D4'><areas><area sheet='0' {0}1='2' {0}2='3' {0}text1='{1}2' {0}text2='{1}3' {0}Expand='0'>{2}</area><area sheet='0' {0}1='1' {0}2='1' {0}text1='{1}[-3]' {0}text2='' {0}Expand='0'>{3}</area></areas></formula></formula>", a, u, a1, a2))
        Dim sXml As String = "", sFs As String = ""
        Assert.True(fsCls.InsertRC(3, 0, "1", b, b.DocumentElement, fs, fs.DocumentElement, u, sXml, sFs))
        Dim r As New XmlDocument
        r.LoadXml(sXml)
        Dim v = Function(x As String) r.SelectSingleNode(x).InnerText
        Assert.Equal("5|2|3||x|5|" & expected, Join({v("book/sheet/@" & a & "n"), v("//table[@id=1]/@" & a & "n"), v("//table[@id=1]/cell[@id='A2A']/@" & a & "1"), v("//cell[@id='A2A']/text"), v("//cell[@id='A2']/text"), v("//cell[@id='D4']/@" & a & "1"), v("//cell[@id='D4']/formula")}, "|"))
        Assert.NotEqual("", sFs)
        Assert.False(fsCls.InsertRC(3, 0, "1", Nothing, Nothing, fs, Nothing, u, sXml, sFs))
    End Sub

    ''' <summary>
    ''' Inserts row 3: each reference of E6's formula moves once, the range R3C2:R4C2 to R4C2:R5C2,
    ''' though its new start is its old end and the single R3C2 stands at its head.
    ''' </summary>
    <Fact>
    Public Sub InsertRCMovesEachReferenceOnce()
        Dim b As New XmlDocument, fs As New XmlDocument
        b.LoadXml("<book><sheet index='1' rn='6' cn='5'><table id='1' type='1' r1='2' rn='1' c1='1' cn='1'><cell id='A2' r1='2' c1='1'><text/></cell></table><table id='2' type='0' r1='6' rn='1' c1='5' cn='1'><cell id='E6' r1='6' c1='5'><text/><formula>=R3C2+SUM(R3C2:R4C2)+R4C2</formula></cell></table></sheet></book>")
        Dim area As String = "<area sheet='0' r1='{0}' r2='{1}' rtext1='R{0}' rtext2='{2}' rExpand='0'>{3}</area>"
        fs.LoadXml("<formula><formula resultSheet='0' resultCell='E6'><areas>" & String.Format(area, 3, 3, "", "R3C2") & String.Format(area, 3, 4, "R4", "R3C2:R4C2") & String.Format(area, 4, 4, "", "R4C2") & "</areas></formula></formula>")
        Assert.True(fsCls.InsertRC(3, 0, "1", b, b.DocumentElement, fs, fs.DocumentElement, "R", "", ""))
        Assert.Equal("=R4C2+SUM(R4C2:R5C2)+R5C2", b.SelectSingleNode("//cell[@id='E6']/formula").InnerText)
    End Sub

    ''' <summary>Inserts row 3 into table 1 of the second sheet; the first sheet's table 1 covers the same rows.</summary>
    <Fact>
    Public Sub InsertRCPutsCellsIntoTheClickedTableOfItsSheet()
        Dim b As New XmlDocument, fs As New XmlDocument
        Dim sheet As String = "<sheet index='{0}' rn='2' cn='1'><table id='1' type='1' r1='2' rn='1' c1='1' cn='1'><cell id='A2' r1='2' c1='1'><text>s{0}</text></cell></table></sheet>"
        b.LoadXml("<book>" & String.Format(sheet, 1) & String.Format(sheet, 2) & "</book>")
        fs.LoadXml("<formula/>")
        Assert.True(fsCls.InsertRC(3, 1, "1", b, b.DocumentElement, fs, fs.DocumentElement, "R", "", ""))
        Dim ids = Function(i As Integer) String.Join(",", From a As XmlNode In b.SelectNodes("book/sheet[@index=" & i & "]/table/cell/@id") Select a.Value)
        Assert.Equal("A2|A2,A2A", ids(1) & "|" & ids(2))
    End Sub
End Class

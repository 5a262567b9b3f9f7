' Inserts one blank row or column into an XML spreadsheet model and keeps the model consistent:
' InsertRC edits the sheet document oBRoot in place and only reads formula areas from oFRoot. The
' steps run in a fixed order: copy the cells just before the insertion point, shift start indexes
' and grow spans of cells, tables and the sheet, move the copies into the covering table, rewrite
' the sheet's formulas, rename the copies, then serialize and pass the XML to getFs. A False from
' getFs therefore comes after every edit has been made.
Option Strict On

Imports System
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Xml
Imports ESSvr

Namespace inc
Public Class fsCls
    '插入行、列------
    Public Shared Function InsertRC(ByVal N As Integer, ByVal Sheet As Integer, ByVal tId As String, ByRef oBXML As XmlDocument, ByRef oBRoot As XmlElement, ByRef oFXML As XmlDocument, ByRef oFRoot As XmlElement, ByVal RCMark As String, ByRef sXML As String, ByRef sFsXML As String) As Boolean
        Dim i As Integer
        Dim iPos As Integer
        Dim iColon As Integer
        Dim j As Integer
        Dim iNewSpan As Integer
        Dim iStart As Integer
        Dim iSpan As Integer
        Dim aNode As XmlNode
        Dim aNodeList As XmlNodeList
        Dim bNode As XmlNode
        Dim mNode As XmlNode
        Dim Attr As XmlAttribute
        Dim Attr1 As XmlAttribute
        Dim NewNode As XmlElement
        Dim rNodeList As XmlNodeList
        Dim rNode As XmlNode
        Dim strStartAttr As String
        Dim sTemp As String
        Dim strCon As String
        Dim strCon1 As String
        Dim formula As String
        Dim textStartAttr As String
        Dim textEndAttr As String
        Dim strFormula As String
        Dim strExpandAttr As String
        Dim isExpand As Boolean
        Dim strEndAttr, strSpanAttr, textRef, rnType, strStartPath, strSpanPath As String
        Dim MisFun As ESSvr.MiseFuncsClass
        ' RCMark picks the attribute family, r1/rn/r2 with rtext and rExpand for rows or the
        ' c-named set for columns, and rnType is the table @type for that direction.
        If RCMark = "R" Then

            strStartPath = "@r1"
            strSpanPath = "@rn"
            strStartAttr = "r1"
            strSpanAttr = "rn"
            strEndAttr = "r2"
            textStartAttr = "rtext1"
            textEndAttr = "rtext2"
            strExpandAttr = "rExpand"
            rnType = "1"
        ElseIf RCMark = "C" Then

            strStartPath = "@c1"
            strSpanPath = "@cn"
            strStartAttr = "c1"
            strSpanAttr = "cn"
            strEndAttr = "c2"
            textStartAttr = "ctext1"
            textEndAttr = "ctext2"
            strExpandAttr = "cExpand"
            rnType = "2"
        End If

        If oBXML Is Nothing Then
            Return (False)
        End If
        '1)取出所有空白行/列放入一个NodeList
        NewNode = oBXML.CreateElement("cells")

        ' Sheet is zero-based here but one-based in @index. Cells of table tId starting at N-1 are
        ' cloned to start N with empty text; the clones keep their ids and formulas until steps 4
        ' and 5 adjust them.
        aNodeList = oBRoot.SelectNodes("sheet/table/cell[../../@index='" & (Sheet + 1).ToString & "' and ../@id='" & tId & "' and " & strStartPath & "='" & (N - 1) & "']")
        For Each aNode In aNodeList
            bNode = aNode.Clone
            bNode.Attributes(strStartAttr).Value = CStr((CInt(bNode.Attributes(strStartAttr).Value) + 1))
            bNode.SelectSingleNode("text").InnerText = ""
            NewNode.AppendChild(bNode)

        Next

        '2)修改格子所处的行与列序号和跨行/列数
        aNodeList = oBRoot.SelectNodes("sheet/table/cell[../../@index='" & (Sheet + 1).ToString & "' and (" & strStartPath & " >= '" & N.ToString & "' or (" & strStartPath & "+" & strSpanPath & " >= '" & (N - 1) & "' and " & strSpanPath & ">1))]")
        ' This pass covers cells of every table on the sheet, not only tId; XPath 1.0 compares the
        ' quoted values with >= as numbers.
        For Each aNode In aNodeList
            iStart = CInt(aNode.Attributes(strStartAttr).Value)
            If Not aNode.Attributes(strSpanAttr) Is Nothing Then
                iSpan = CInt(aNode.Attributes(strSpanAttr).Value)
            Else

                iSpan = 1
            End If

            If iStart >= N Then
                aNode.Attributes(strStartAttr).Value = CStr(iStart + 1)

            End If
            If (iStart + iSpan) >= N - 1 Then
                ' The span is recomputed from the old end so a cell past N keeps its size while
                ' one straddling N grows: start 3, span 2, N 4 keeps start 3 and gets span 3;
                ' start 5, span 2 becomes start 6 with span 2.
                iNewSpan = iStart + iSpan + 1 - CInt(aNode.Attributes(strStartAttr).Value)
                If iNewSpan > 1 Then
                    If Not (aNode.Attributes(strSpanAttr)) Is Nothing Then
                        aNode.Attributes(strSpanAttr).Value = CStr(iNewSpan)
                    Else
                        Attr = oBXML.CreateAttribute("tabName")
                        Attr.Value = CStr(iNewSpan)
                        aNode.Attributes.Append(Attr)
                    End If
                End If
            End If
        Next
        aNodeList = oBRoot.SelectNodes("sheet/table[../@index='" & (Sheet + 1).ToString & "' and (" & strStartPath & " >= '" & N.ToString & "' or (" & strStartPath & "+" & strSpanPath & " >= '" & (N - 1) & "' and " & strSpanPath & ">=1))]")
        ' Tables get the same shift and growth; the query only matches tables that have a span, so
        ' it is read without a fallback.
        For Each aNode In aNodeList
            iStart = CInt(aNode.Attributes(strStartAttr).Value)
            iSpan = CInt(aNode.Attributes(strSpanAttr).Value)
            If iStart >= N Then
                aNode.Attributes(strStartAttr).Value = CStr(iStart + 1)
            End If
            If (iStart + iSpan) >= N - 1 Then
                aNode.Attributes(strSpanAttr).Value = CStr(iStart + iSpan + 1 - CInt(aNode.Attributes(strStartAttr).Value))

            End If
        Next
        '3)增加行列内容(尺寸同第二步)
        '如果恰恰是一个合并单元InsRange方法会调用mnuInsRange_Click，不会再重复插入行/列
        aNodeList = oBRoot.SelectNodes("sheet[@index='" & (Sheet + 1).ToString & "']")
        For Each aNode In aNodeList
            aNode.Attributes(strSpanAttr).Value = CStr(CInt(aNode.Attributes(strSpanAttr).Value) + 1)
        Next
        sTemp = "sheet[@index='" & (Sheet + 1).ToString & "']/table[@id='" & tId & "' and " & strStartPath & "<='" & N.ToString & "' and (" & strStartPath & "+" & strSpanPath & ")>='" & N.ToString & "' and @type='" & rnType & "']"
        ' Takes table tId of this sheet, of the matching type and with a range that covers N. The
        ' new cells are placed in it.
        mNode = oBRoot.SelectSingleNode(sTemp)

        ' AppendChild moves each node out of NewNode, so item 0 is always the next unmoved clone
        ' and the count taken at loop start bounds the moves.
        For i = 0 To NewNode.ChildNodes.Count - 1

            If Not (NewNode.ChildNodes.Item(0) Is Nothing) Then
                mNode.AppendChild(NewNode.ChildNodes.Item(0))
            End If

        Next


        '4）修改公式（例如：第一步发现插入前为A1公式定义在A10。如果修改后公式为B1： A20那么现在要：A9=@r1+1,A19=@r2+1）
        aNodeList = oBRoot.SelectNodes("sheet/table/cell[../../@index='" & (Sheet + 1).ToString & "' and ./formula!='']")
        For Each aNode In aNodeList
            ' iPos and Sheet are both the zero-based sheet index, so only areas of this sheet's
            ' formulas that point back into the same sheet are rewritten.
            iPos = CInt(aNode.ParentNode.ParentNode.Attributes("index").Value) - 1
            ' The body after the leading '=' is wrapped in commas so every reference has a
            ' delimiter on both sides for the regex below.
            strCon = "," & Mid(aNode.SelectSingleNode("formula").InnerText, 2) & ","
            ' i is the cell's start after step 2, so it equals N only for the clones placed in
            ' step 3.
            i = CInt(aNode.Attributes(strStartAttr).Value)
            rNodeList = oFRoot.SelectNodes("formula/areas/area[../../@resultSheet='" & CStr(iPos) & "' and ../../@resultCell='" & aNode.Attributes("id").Value & "' and @sheet='" & Sheet.ToString & "']")
            For Each rNode In rNodeList
                formula = rNode.InnerText
                j = CInt(rNode.Attributes(strStartAttr).Value)
                textRef = rNode.Attributes(textStartAttr).Value
                isExpand = (CDbl(rNode.Attributes(strExpandAttr).Value) = 1)
                strCon1 = formula

                If j >= N Then
                    j = j + 1
                End If

                ' A bare mark means the cell's own row or column and stays; a bracketed relative
                ' reference is rebuilt from the new distance, e.g. i 6 and j 8 give R[2], with
                ' distance 0 giving the bare mark; other text is absolute and becomes the mark
                ' plus j, e.g. R7 with N 5 turns into R8.
                If textRef = RCMark Then
                    strFormula = RCMark
                ElseIf Mid(textRef, 2, 1) = "[" Then
                    If i = N Then
                        strFormula = textRef
                    Else

                        strFormula = CStr(IIf((j - i) = 0, RCMark, RCMark + "[" + (j - i).ToString + "]"))
                    End If

                Else

                    strFormula = RCMark & CStr(j)
                End If


                ' The start reference is the first occurrence in the area's text.
                If strFormula <> textRef Then

                    strCon1 = Replace(formula, textRef, strFormula, 1, 1)
                End If


                j = CInt(rNode.Attributes(strEndAttr).Value)
                textRef = rNode.Attributes(textEndAttr).Value

                If textRef <> "" Then
                    ' With expansion set, a range ending just before N also grows: R2:R4 with N 5
                    ' becomes R2:R5.
                    If j >= N Or ((isExpand) And (j = N - 1)) Then
                        j = j + 1
                    End If

                    If textRef = RCMark Then
                        strFormula = RCMark
                    ElseIf Mid(textRef, 2, 1) = "[" Then
                        If i = N Then
                            strFormula = textRef
                        Else
                            strFormula = CStr(IIf((j - i) = 0, RCMark, RCMark + "[" + (j - i).ToString + "]"))
                        End If
                    Else

                        strFormula = RCMark & CStr(j)
                    End If

                    ' The end reference is replaced after the ":", so a start already moved onto
                    ' the old end text is left alone.
                    If strFormula <> textRef Then
                        iColon = InStr(strCon1, ":")
                        ' Replace with a start position returns only the text from that position
                        ' on, so everything up to and including the colon is put back in front.
                        strCon1 = Left(strCon1, iColon) & Replace(strCon1, textRef, strFormula, iColon + 1, 1)
                    End If

                End If


                ' Only a whole reference is replaced: the commas around strCon let each one stand
                ' between delimiters, and the new text is marked with Chr(1) until the end, so a
                ' later area never matches a reference that has already moved.
                If formula <> strCon1 Then
                    strCon = Text.RegularExpressions.Regex.Replace(strCon, "(?<=[^\w:\]\x01])" & Text.RegularExpressions.Regex.Escape(formula) & "(?=[^\w:\[\x01])", Chr(1) & strCon1 & Chr(1))
                End If
            Next


            ' Drops the markers and wrapping commas and restores the '=': ",SUM(R2:R5)," becomes
            ' "=SUM(R2:R5)".
            strCon = Replace(strCon, Chr(1), "")
            strCon = "=" & Mid(strCon, 2, Len(strCon) - 2)

            aNode.SelectSingleNode("formula").InnerText = strCon
        Next

        '5)对应的param改名加后缀A
        aNodeList = oBRoot.SelectNodes("sheet/table/cell[../../@index='" & (Sheet + 1).ToString & "' and " & strStartPath & " = '" & N.ToString & "']")
        ' Only the clones start at N now, so this gives them ids distinct from the cells they were
        ' copied from.
        For Each aNode In aNodeList
            Attr1 = aNode.Attributes("id")
            Attr1.Value = Attr1.Value & "A"
        Next
        sXML = oBRoot.OuterXml

        'Re-Cal !!!
        MisFun = New ESSvr.MiseFuncsClass
        ' sFsXML is filled by getFs from the updated XML; a False from it becomes this method's
        ' result.
        If MisFun.getFs(sXML, "", sFsXML) = False Then
            Return (False)
        End If

        Return (True)

    End Function
    Public Sub New()

    End Sub

End Class
End Namespace

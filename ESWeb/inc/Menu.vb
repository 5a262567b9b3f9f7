' Writes HTML straight into a page's response: ShowTree renders a two-level menu whose groups open
' on mouse-up, and showMenuTitle renders a heading band coloured from an application setting.
' Neither returns a value, so the markup lands wherever the response stands when each is called.
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.UI.WebControls
Namespace inc
    Public Class Menu

        ''' <summary>
        ''' arrMenu is read as arrMenu(field, entry): field 0 is the group caption, field 1 the link
        ''' text and field 2 the link URL. Groups are numbered from startnum, so two trees on one
        ''' page need distinct start values to keep their Img, item, Aux and Content ids apart.
        ''' </summary>
        Public Function ShowTree(ByRef myPage As System.Web.UI.Page, ByVal arrMenu As System.Array, ByVal startnum As Int16)
            Dim z
            Dim plus = "../images/plus.gif"
            Dim i, num, linesrc, temp
            temp = ""
            num = startnum - 1
            myPage.Response.Write("<table border=0>")
            For i = 0 To UBound(arrMenu, 2)
                z = arrMenu(0, i)
                ' A group opens only when the caption differs from the previous entry's, so
                ' entries must arrive sorted by caption; a caption that comes back later opens a
                ' second group.
                If z <> temp Then
                    num = num + 1
                    temp = z
                    If i > 0 Then
                        myPage.Response.Write("</tr></table></td></tr>")
                    End If
                    myPage.Response.Write("<tr>")
                    myPage.Response.Write("<td width=24 STYLE=cursor:'hand'; onmouseup=turnit(" & num & "); align=right>")
                    myPage.Response.Write("<img src=" & plus & " id= Img" & num & ">")
                    myPage.Response.Write("</td>")
                    myPage.Response.Write("<td id=item" & num & " onmouseup=turnit(" & num & "); style=cursor:'hand';>")
                    myPage.Response.Write(arrMenu(0, i))
                    myPage.Response.Write("</td>")
                    myPage.Response.Write("</tr>")
                    myPage.Response.Write("<tr>")
                    myPage.Response.Write("<td width=24 id=Aux" & num & "></td>")
                    ' The group's links sit in this cell, hidden until the turnit call for this
                    ' number fires on mouse-up.
                    myPage.Response.Write("<td id=Content" & num & " style=display:none>")
                    myPage.Response.Write("	<table border=0>")
                End If
                myPage.Response.Write("<tr>")
                myPage.Response.Write("<td>")
                myPage.Response.Write("<a href=" & Trim(arrMenu(2, i)) & " target=" & myPage.Session("target") & ">" & arrMenu(1, i) & "</a>")
                myPage.Response.Write("</td>")
                myPage.Response.Write("</tr>")
            Next
            ' After the loop i is UBound plus one, so this is false only for an empty array, where
            ' no group was ever opened.
            If i > 0 Then
                myPage.Response.Write("</tr></table></td></tr>")
            End If
            myPage.Response.Write("</table>")
        End Function

        ''' <summary>
        ''' Writes a spacer row, the trimmed title indented in focusColor, a white row and a
        ''' focusColor row as rules, then a closing spacer.
        ''' </summary>
        Public Function showMenuTitle(ByRef myPage As system.web.ui.Page, ByVal menuTitle As String)

            myPage.Response.Write("<table border=0 width=100% cellspacing=0 >")
            myPage.Response.Write("  <tr>")
            myPage.Response.Write("    <td width=100% height=10>&nbsp;</td>")
            myPage.Response.Write("  </tr>")
            myPage.Response.Write("  <tr>")
            myPage.Response.Write("    <td width=100% ><font color=" & myPage.Application("focusColor") & ">&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;" & Trim(menuTitle) & "</font></td>")
            myPage.Response.Write("  </tr>")
            myPage.Response.Write("  <tr>")
            myPage.Response.Write("    <td width=100% bgcolor=#FFFFFF></td>")
            myPage.Response.Write("  </tr>")
            myPage.Response.Write("  <tr>")
            myPage.Response.Write("    <td width=100% bgcolor=" & myPage.Application("focusColor") & "></td>")
            myPage.Response.Write("  </tr>")
            myPage.Response.Write("  <tr>")
            myPage.Response.Write("    <td width=100% >&nbsp; </td>")
            myPage.Response.Write("  </tr>")
            myPage.Response.Write("</table>")

        End Function

    End Class
End Namespace

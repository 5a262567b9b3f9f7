' Stands in for the report server's ESAgent component: saving a case and taking work items back.
Imports ESSa

Namespace ESAgent

    Partial Public Class repAgent

        ''' <summary>
        ''' Stores the case save.aspx describes (README, "XML exchanged") with its book and charts: a
        ''' new case when rcId is "", else that case. Inside a workflow it completes the work item
        ''' and sends each nextUser task to its user. Returns the case id, or "" with the error set.
        ''' </summary>
        Public Function saveCase(ByVal caseXml As String, ByVal bookXml As String, ByVal chartsXml As String) As String
            Dim doc As XmlDocument = Db()
            If doc Is Nothing Then Return ""
            Dim x As New XmlDocument
            x.LoadXml(caseXml)
            Dim k As XmlElement = x.DocumentElement, c As XmlElement
            Dim rtId As String = k.GetAttribute("rtId"), userId As String = k("filler").InnerText
            Dim t As XmlElement = doc.SelectSingleNode("/db/templates/template[@id='" & Val(rtId) & "']")
            If t Is Nothing Then Fail(30, "Template " & rtId & " does not exist.") : Return ""
            If k.GetAttribute("rcId") = "" Then
                c = doc.CreateElement("case")
                c.SetAttribute("id", NextId(doc, "/db/cases/case"))
                c.SetAttribute("rtId", rtId)
                c.SetAttribute("fillerId", userId)
                doc.SelectSingleNode("/db/cases").AppendChild(c)
            Else
                c = doc.SelectSingleNode("/db/cases/case[@id='" & Val(k.GetAttribute("rcId")) & "']")
                If c Is Nothing Then Fail(40, "Case " & k.GetAttribute("rcId") & " does not exist.") : Return ""
            End If
            c.SetAttribute("deptId", k("deptId").InnerText)
            ' An existing case keeps its period when the page sends none.
            If k("timeInfo").InnerText <> "" Or c.GetAttribute("startTime") = "" Then SetPeriod(c, Val(t.GetAttribute("cycle")), k("timeInfo").InnerText)
            c.SetAttribute("fillTime", Now.ToString("yyyy-MM-dd HH:mm:ss"))
            Keep(c, "book", bookXml)
            Keep(c, "charts", chartsXml)
            ' Index type 2 names fields: the index is the text of their cells in the book.
            Dim sIndex As String = k("index").InnerText
            If k("index").GetAttribute("type") = "2" Then
                sIndex = ""
                For Each f As String In Split(k("index").InnerText, ",")
                    Dim n As XmlNode = c.SelectSingleNode("book//cell[fld/@id='" & Val(f) & "']/text")
                    If n IsNot Nothing Then sIndex &= If(sIndex = "", "", ",") & n.InnerText
                Next
            End If
            c.SetAttribute("indexType", k("index").GetAttribute("type"))
            c.SetAttribute("index", sIndex)

            If k.GetAttribute("wiId") <> "" Then
                Dim w As XmlElement = doc.SelectSingleNode("/db/workitems/wi[@id='" & Val(k.GetAttribute("wiId")) & "']")
                If w Is Nothing Then Fail(50, "Work item " & k.GetAttribute("wiId") & " does not exist.") : Return ""
                Dim u As XmlElement = doc.SelectSingleNode("/db/users/user[@id='" & userId.Replace("'", "") & "']")
                w.SetAttribute("state", "2")
                w.SetAttribute("completeTime", Now.ToString("yyyy-MM-dd HH:mm:ss"))
                For Each n As XmlElement In k.SelectNodes("nextUser/task")
                    Dim s As XmlElement = t.SelectSingleNode("steps/step[@name='" & n.GetAttribute("name").Replace("'", "") & "']")
                    If s Is Nothing Or doc.SelectSingleNode("/db/users/user[@id='" & n.GetAttribute("userId").Trim().Replace("'", "") & "']") Is Nothing Then
                        Fail(52, "Step " & n.GetAttribute("name") & " needs a user.") : Return ""
                    End If
                    Dim nw As XmlElement = doc.CreateElement("wi")
                    nw.SetAttribute("id", NextId(doc, "/db/workitems/wi"))
                    nw.SetAttribute("rcId", c.GetAttribute("id"))
                    nw.SetAttribute("rtId", rtId)
                    nw.SetAttribute("no", s.GetAttribute("no"))
                    nw.SetAttribute("userId", n.GetAttribute("userId").Trim())
                    nw.SetAttribute("state", "0")
                    nw.SetAttribute("taskName", s.GetAttribute("name"))
                    nw.SetAttribute("sendBy", If(u Is Nothing, userId, u.GetAttribute("name")))
                    nw.SetAttribute("sendTime", Now.ToString("yyyy-MM-dd HH:mm:ss"))
                    nw.SetAttribute("description", sIndex)
                    doc.SelectSingleNode("/db/workitems").AppendChild(nw)
                Next
            End If
            AddLog(doc, userId, "Saved case " & c.GetAttribute("id"), rtId)
            Commit(doc)
            Return c.GetAttribute("id")
        End Function

        ''' <summary>Puts the XML under the case as its child of that name, in place of the old one.</summary>
        Private Shared Sub Keep(ByVal c As XmlElement, ByVal name As String, ByVal xml As String)
            If c(name) IsNot Nothing Then c.RemoveChild(c(name))
            Dim e As XmlElement = c.OwnerDocument.CreateElement(name)
            If xml <> "" Then
                Dim x As New XmlDocument
                x.LoadXml(xml)
                If x.DocumentElement.Name = name Then e = c.OwnerDocument.ImportNode(x.DocumentElement, True) Else e.AppendChild(c.OwnerDocument.ImportNode(x.DocumentElement, True))
            End If
            c.AppendChild(e)
        End Sub

        ''' <summary>
        ''' Sets the case's timeInfo and, as the server derives them from it and the template's
        ''' cycle, startTime, endTime and timeDesc (worded as the page's TimeCombiner words it).
        ''' No cycle means today.
        ''' </summary>
        Private Shared Sub SetPeriod(ByVal c As XmlElement, ByVal cycle As Integer, ByVal timeInfo As String)
            Dim p As New Hashtable
            For Each kv As String In Split(timeInfo, ",")
                If InStr(kv, "=") > 0 Then p(Split(kv, "=")(0)) = Split(kv, "=")(1)
            Next
            Dim yy As Integer = Val(p("yy")), mm As Integer = Val(p("mm")), n As Integer = Val(p("hy") & p("qq") & p("hm") & p("td") & p("ws"))
            Dim s As Date = Today, e As Date = Today.AddDays(1), d As String = "[" & yy & "]年[" & mm & "]月"
            Select Case cycle
                Case 1 : s = DateSerial(yy, 1, 1) : e = s.AddYears(1) : d = yy & "年"
                Case 2 : s = DateSerial(yy, n * 6 - 5, 1) : e = s.AddMonths(6) : d = yy & "年" & If(n = 1, "上半年", "下半年")
                Case 3 : s = DateSerial(yy, n * 3 - 2, 1) : e = s.AddMonths(3) : d = "[" & yy & "]年第[" & n & "]季度"
                Case 4 : s = DateSerial(yy, mm, 1) : e = s.AddMonths(1)
                Case 5 : s = DateSerial(yy, mm, n * 15 - 14) : e = s.AddDays(15) : d &= If(n = 1, "上半月", "下半月")
                Case 6 : s = DateSerial(yy, mm, n * 10 - 9) : e = s.AddDays(10) : d &= Mid("上中下", n, 1) & "旬"
                Case 7 : s = CDate(p("ww")) : e = s.AddDays(7) : d = s.ToShortDateString & "--" & s.AddDays(6).ToShortDateString
                Case 8, 9
                    s = DateSerial(yy, mm, Val(p("dd"))) : e = s.AddDays(1) : d &= "[" & s.Day & "]日"
                    If cycle = 9 And n > 0 Then s = s.AddHours(n * 8 - 8) : e = s.AddHours(8) : d &= " " & Mid("早中晚", n, 1) & "班"
                Case Else : d = s.ToShortDateString
            End Select
            c.SetAttribute("timeInfo", timeInfo)
            c.SetAttribute("startTime", s.ToString("yyyy-MM-dd HH:mm:ss"))
            c.SetAttribute("endTime", e.AddSeconds(-1).ToString("yyyy-MM-dd HH:mm:ss"))
            c.SetAttribute("timeDesc", d)
        End Sub
    End Class

    Partial Public Class repMgr

        ''' <summary>
        ''' Takes a completed work item back: its next steps, none yet completed, are withdrawn.
        ''' undo leaves it waiting in its user's to-do list; redo reopens it (checked out) for
        ''' editing. False with the error set when it cannot be taken back.
        ''' </summary>
        Public Function reDoWorkItem(ByVal wiId As Object, ByVal undo As Boolean) As Boolean
            Dim doc As XmlDocument = Db()
            If doc Is Nothing Then Return False
            Dim w As XmlElement = doc.SelectSingleNode("/db/workitems/wi[@id='" & Val(wiId) & "']")
            If w Is Nothing Then Return Fail(50, "Work item " & CStr(wiId) & " does not exist.")
            If w.GetAttribute("state") <> "2" Then Return Fail(53, "Work item " & CStr(wiId) & " is not completed.")
            Dim nx As XmlNodeList = doc.SelectNodes("/db/workitems/wi[@rcId='" & w.GetAttribute("rcId") & "' and number(@no)>" & Val(w.GetAttribute("no")) & "]")
            For Each e As XmlElement In nx
                If e.GetAttribute("state") = "2" Then Return Fail(54, "The next step of work item " & CStr(wiId) & " is already completed.")
            Next
            For Each e As XmlElement In nx
                e.ParentNode.RemoveChild(e)
            Next
            w.SetAttribute("state", If(undo, "0", "1"))
            w.RemoveAttribute("completeTime")
            AddLog(doc, w.GetAttribute("userId"), If(undo, "Undid", "Redid") & " work item " & CStr(wiId), w.GetAttribute("rtId"))
            Commit(doc)
            Return True
        End Function
    End Class

End Namespace

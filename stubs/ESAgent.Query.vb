' Stands in for the report server's ESAgent component: listing and deleting cases, and the
' operation log.
Imports ESSa

Namespace ESAgent

    Partial Public Class repAgent

        ''' <summary>
        ''' The template's cases that the user may see (as ACMgr.GetUserCases), narrowed by rptCond's
        ''' &lt;Cond&gt; XML: &lt;cases&gt;&lt;case id timeDesc filler fillDept fillTime&gt;description&lt;/case&gt;.
        ''' </summary>
        Public Function GetCases(ByVal userId As Object, ByVal repref As Object, ByVal cond As String) As String
            Dim doc As XmlDocument = Db()
            If doc Is Nothing Then Return ""
            Dim ac As New ESSvr.ACMgr, ids As String = ""
            ac.Connect(mServer, mDb)
            If Not ac.GetUserCases(repref, userId, ids, "", -1, #1/1/1900#, #1/1/1900#) Then Fail(ac.ErrNumber - vbObjectError, ac.ErrDescription) : Return ""
            Dim k As New XmlDocument
            Try
                k.LoadXml(If(cond = "", "<Cond/>", cond))
            Catch ex As XmlException
                Fail(70, "Bad conditions: " & ex.Message) : Return ""
            End Try
            Dim t As XmlElement = doc.SelectSingleNode("/db/templates/template[@id='" & Val(repref) & "']")
            Dim out As New XmlDocument
            out.AppendChild(out.CreateElement("cases"))
            If InStr(t.GetAttribute("name"), CondOf(k, "repName")) = 0 And CondOf(k, "repName") <> "" Then Return out.OuterXml
            Dim t1 As String = CondOf(k, "fillTime/@start"), t2 As String = CondOf(k, "fillTime/@end")
            For Each c As XmlElement In doc.SelectNodes("/db/cases/case[@rtId='" & Val(repref) & "']")
                If ids <> "*" And InStr(ids, "'" & c.GetAttribute("id") & "'") = 0 Then Continue For
                If CondOf(k, "fillDept") <> "" And CondOf(k, "fillDept") <> c.GetAttribute("deptId") Then Continue For
                If CondOf(k, "filler") <> "" And CondOf(k, "filler") <> "-1" And CondOf(k, "filler") <> c.GetAttribute("fillerId") Then Continue For
                Dim d As Date
                Date.TryParse(c.GetAttribute("fillTime"), d)
                d = d.Date
                If IsDate(t1) AndAlso d < CDate(t1).Date Then Continue For
                If IsDate(t2) AndAlso d > CDate(t2).Date Then Continue For
                If InStr(c.GetAttribute("index"), CondOf(k, "keywords")) = 0 And CondOf(k, "keywords") <> "" Then Continue For
                Dim x As XmlElement = out.DocumentElement.AppendChild(out.CreateElement("case"))
                x.SetAttribute("id", c.GetAttribute("id"))
                x.SetAttribute("timeDesc", c.GetAttribute("timeDesc"))
                x.SetAttribute("filler", NameIn(doc, "users/user", c.GetAttribute("fillerId")))
                x.SetAttribute("fillDept", NameIn(doc, "depts/dept", c.GetAttribute("deptId")))
                x.SetAttribute("fillTime", c.GetAttribute("fillTime"))
                x.InnerText = c.GetAttribute("index")
            Next
            Return out.OuterXml
        End Function

        Private Shared Function CondOf(ByVal k As XmlDocument, ByVal path As String) As String
            Dim n As XmlNode = k.DocumentElement.SelectSingleNode(path)
            Return If(n Is Nothing, "", n.InnerText.Trim())
        End Function

        Private Shared Function NameIn(ByVal doc As XmlDocument, ByVal path As String, ByVal id As String) As String
            Dim n As XmlElement = doc.SelectSingleNode("/db/" & path & "[@id='" & Replace(id, "'", "") & "']")
            Return If(n Is Nothing, id, n.GetAttribute("name"))
        End Function

        ''' <summary>Removes the case and its work items, and logs it under the case's filler.</summary>
        Public Function DeleteCase(ByVal rcId As Object) As Boolean
            Dim doc As XmlDocument = Db()
            If doc Is Nothing Then Return False
            Dim c As XmlElement = doc.SelectSingleNode("/db/cases/case[@id='" & Val(rcId) & "']")
            If c Is Nothing Then Return Fail(40, "Case " & CStr(rcId) & " does not exist.")
            c.ParentNode.RemoveChild(c)
            For Each w As XmlNode In doc.SelectNodes("/db/workitems/wi[@rcId='" & c.GetAttribute("id") & "']")
                w.ParentNode.RemoveChild(w)
            Next
            AddLog(doc, c.GetAttribute("fillerId"), "Deleted case " & c.GetAttribute("id"), c.GetAttribute("rtId"))
            Commit(doc)
            Return True
        End Function

        ''' <summary>
        ''' The operation log from fromDate to toDate (whole days), of one operator (all for "" or
        ''' SYSADMIN), with desc in the description and of template rtId when given:
        ''' &lt;log&gt;&lt;entry time user desc template/&gt;, user and template by name.
        ''' </summary>
        Public Function GetLog(ByVal fromDate As Date, ByVal toDate As Date, ByVal operatorId As String, ByVal desc As String, ByVal rtId As String) As String
            Dim doc As XmlDocument = Db()
            If doc Is Nothing Then Return ""
            Dim out As New XmlDocument
            out.AppendChild(out.CreateElement("log"))
            For Each e As XmlElement In doc.SelectNodes("/db/log/entry")
                Dim d As Date = Date.ParseExact(e.GetAttribute("time"), "yyyy-MM-dd HH:mm:ss", Globalization.CultureInfo.InvariantCulture).Date
                If d < fromDate.Date Or d > toDate.Date Then Continue For
                If operatorId <> "" And UCase(operatorId) <> "SYSADMIN" And e.GetAttribute("userId") <> operatorId Then Continue For
                If InStr(e.GetAttribute("desc"), desc) = 0 And desc <> "" Then Continue For
                If rtId <> "" And e.GetAttribute("rtId") <> rtId Then Continue For
                Dim x As XmlElement = out.DocumentElement.AppendChild(out.CreateElement("entry"))
                x.SetAttribute("time", e.GetAttribute("time"))
                x.SetAttribute("user", NameIn(doc, "users/user", e.GetAttribute("userId")))
                x.SetAttribute("desc", e.GetAttribute("desc"))
                x.SetAttribute("template", NameIn(doc, "templates/template", e.GetAttribute("rtId")))
            Next
            Return out.OuterXml
        End Function
    End Class

End Namespace

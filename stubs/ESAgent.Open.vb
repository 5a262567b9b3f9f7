' Stands in for the report server's ESAgent component: opening a new case, a case or a work item.
Imports ESSa

Namespace ESAgent

    Partial Public Class repAgent

        ''' <summary>A new case of the template: its book, formula and charts as the template holds them.</summary>
        Public Function newCase(ByVal repref As Object, ByVal userId As Object, ByRef bookXml As String, ByRef fsXml As String, ByRef chartsXml As String) As Boolean
            Dim doc As XmlDocument = Db()
            If doc Is Nothing Then Return False
            Dim t As XmlElement = doc.SelectSingleNode("/db/templates/template[@id='" & Val(repref) & "']")
            If t Is Nothing Then Return Fail(30, "Template " & CStr(repref) & " does not exist.")
            bookXml = t.SelectSingleNode("book").OuterXml
            fsXml = t.SelectSingleNode("formula").OuterXml
            chartsXml = t.SelectSingleNode("charts").OuterXml
            Return True
        End Function

        ''' <summary>
        ''' A case's book and charts, and the formula rebuilt from its book (its expanding tables may
        ''' have grown). Read-only for any user but the case's filler.
        ''' </summary>
        Public Function openCase(ByVal rcId As Object, ByVal userId As Object, ByRef ifReadOnly As Object, ByRef bookXml As String, ByRef fsXml As String, ByRef chartsXml As String) As Boolean
            Dim doc As XmlDocument = Db()
            If doc Is Nothing Then Return False
            Dim c As XmlElement = doc.SelectSingleNode("/db/cases/case[@id='" & Val(rcId) & "']")
            If c Is Nothing Then Return Fail(40, "Case " & CStr(rcId) & " does not exist.")
            ifReadOnly = c.GetAttribute("fillerId") <> CStr(userId)
            Fill(doc, c, bookXml, fsXml, chartsXml)
            Return True
        End Function

        ''' <summary>
        ''' The case of a work item, as openCase gives it, with wiId and wiNo on the book's root. The
        ''' user's waiting work item is marked open (state 1); another's or a completed one is read-only.
        ''' </summary>
        Public Function openWorkItem(ByVal wiId As Object, ByVal userId As Object, ByRef ifReadOnly As Object, ByRef bookXml As String, ByRef fsXml As String, ByRef chartsXml As String) As Boolean
            Dim doc As XmlDocument = Db()
            If doc Is Nothing Then Return False
            Dim w As XmlElement = doc.SelectSingleNode("/db/workitems/wi[@id='" & Val(wiId) & "']")
            If w Is Nothing Then Return Fail(50, "Work item " & CStr(wiId) & " does not exist.")
            Dim c As XmlElement = doc.SelectSingleNode("/db/cases/case[@id='" & w.GetAttribute("rcId") & "']")
            If c Is Nothing Then Return Fail(40, "Case " & w.GetAttribute("rcId") & " does not exist.")
            ifReadOnly = w.GetAttribute("userId") <> CStr(userId) OrElse w.GetAttribute("state") = "2"
            Fill(doc, c, bookXml, fsXml, chartsXml)
            Dim book As New XmlDocument
            book.LoadXml(bookXml)
            book.DocumentElement.SetAttribute("wiId", w.GetAttribute("id"))
            book.DocumentElement.SetAttribute("wiNo", w.GetAttribute("no"))
            bookXml = book.OuterXml
            If Not ifReadOnly Then
                w.SetAttribute("state", "1")
                Commit(doc)
            End If
            Return True
        End Function

        Private Sub Fill(ByVal doc As XmlDocument, ByVal c As XmlElement, ByRef bookXml As String, ByRef fsXml As String, ByRef chartsXml As String)
            Dim ch As XmlNode = c.SelectSingleNode("charts")
            If ch Is Nothing Then ch = doc.SelectSingleNode("/db/templates/template[@id='" & c.GetAttribute("rtId") & "']/charts")
            bookXml = c.SelectSingleNode("book").OuterXml
            chartsXml = If(ch Is Nothing, "", ch.OuterXml)
            Call New ESSvr.MiseFuncsClass().getFs(bookXml, "", fsXml)
        End Sub
    End Class

End Namespace

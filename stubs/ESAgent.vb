' Stands in for the report server's ESAgent component (the report agent the pages talk to). It is
' not the real component: it reads and writes the XML store of ESSa.Store.
Imports ESSa

Namespace ESAgent

    ''' <summary>The report agent. Every member that returns XML returns "" with the error set on failure.</summary>
    Partial Public Class repAgent
        Inherits StoreClient

        ''' <summary>
        ''' The user's waiting work items: &lt;workitems&gt;&lt;wi id rcId no rtId&gt; with taskName, sendBy,
        ''' sendTime, deadline and description elements.
        ''' </summary>
        Public Function todolist(ByVal userId As Object) As String
            Dim doc As XmlDocument = Db()
            If doc Is Nothing Then Return ""
            Dim out As New XmlDocument
            out.AppendChild(out.CreateElement("workitems"))
            For Each e As XmlElement In doc.SelectNodes("/db/workitems/wi[@userId='" & Val(userId) & "' and @state!='2']")
                Dim w As XmlElement = out.CreateElement("wi")
                For Each a As String In New String() {"id", "rcId", "no", "rtId"}
                    w.SetAttribute(a, e.GetAttribute(a))
                Next
                For Each a As String In New String() {"taskName", "sendBy", "sendTime", "deadline", "description"}
                    If e.GetAttribute(a) <> "" Then w.AppendChild(out.CreateElement(a)).InnerText = e.GetAttribute(a)
                Next
                out.DocumentElement.AppendChild(w)
            Next
            Return out.OuterXml
        End Function

        ''' <summary>&lt;depts&gt;&lt;dept id name/&gt;&lt;/depts&gt;</summary>
        Public Function GetDepts() As String
            Return List("/db/depts", "dept")
        End Function

        ''' <summary>&lt;users&gt;&lt;user id name/&gt;&lt;/users&gt;, passwords left out.</summary>
        Public Function GetUsers() As String
            Return List("/db/users", "user")
        End Function

        Private Function List(ByVal path As String, ByVal tag As String) As String
            Dim doc As XmlDocument = Db()
            If doc Is Nothing Then Return ""
            Dim out As New XmlDocument
            out.AppendChild(out.CreateElement(tag & "s"))
            For Each e As XmlElement In doc.SelectNodes(path & "/" & tag)
                Dim x As XmlElement = out.CreateElement(tag)
                x.SetAttribute("id", e.GetAttribute("id"))
                x.SetAttribute("name", e.GetAttribute("name"))
                out.DocumentElement.AppendChild(x)
            Next
            Return out.OuterXml
        End Function
    End Class

    ''' <summary>The class a caller creates for a repAgent variable.</summary>
    Public Class repAgentClass
        Inherits repAgent
    End Class

    ''' <summary>The report manager: takes a completed work item back (undo) or reopens it (redo).</summary>
    Partial Public Class repMgr
        Inherits StoreClient
    End Class

End Namespace

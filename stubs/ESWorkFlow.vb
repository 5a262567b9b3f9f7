' Stands in for the report server's ESWorkFlow component (work items of a template's workflow).
' It is not the real component: it reads and writes the XML store of ESSa.Store, where each
' /db/workitems/wi has a state: 0 waiting, 1 open (checked out), 2 completed.
Imports ESSa

Namespace ESWorkFlow

    Public Class workItem
        Inherits StoreClient
        Public Id As String
        Public no As String
        Public rcId As String
        Public rtId As String
        Public taskName As String
        Public sendBy As String
        Public sendTime As Object
        Public completeTime As Object
        Public description As String

        Friend Sub Fill(ByVal e As XmlElement)
            Id = e.GetAttribute("id")
            no = e.GetAttribute("no")
            rcId = e.GetAttribute("rcId")
            rtId = e.GetAttribute("rtId")
            taskName = e.GetAttribute("taskName")
            sendBy = e.GetAttribute("sendBy")
            sendTime = If(e.GetAttribute("sendTime") = "", DBNull.Value, CObj(CDate(e.GetAttribute("sendTime"))))
            completeTime = If(e.GetAttribute("completeTime") = "", DBNull.Value, CObj(CDate(e.GetAttribute("completeTime"))))
            description = e.GetAttribute("description")
        End Sub

        ''' <summary>Checks an opened work item back in: it waits again in its user's to-do list.</summary>
        Public Function checkIn(ByVal wiId As Object) As Boolean
            Dim doc As XmlDocument = Db()
            If doc Is Nothing Then Return False
            Dim e As XmlElement = doc.SelectSingleNode("/db/workitems/wi[@id='" & Val(wiId) & "']")
            If e Is Nothing Then Return Fail(50, "Work item " & CStr(wiId) & " does not exist.")
            If e.GetAttribute("state") = "2" Then Return Fail(51, "Work item " & CStr(wiId) & " is completed.")
            e.SetAttribute("state", "0")
            Commit(doc)
            Return True
        End Function

        ''' <summary>
        ''' The next steps of the work item's workflow as &lt;tasks&gt;&lt;task name="…"/&gt;&lt;/tasks&gt;,
        ''' none after the last step, or "" with the error set.
        ''' </summary>
        Public Function getNextTask(ByVal wiId As Object) As String
            Dim doc As XmlDocument = Db()
            If doc Is Nothing Then Return ""
            Dim e As XmlElement = doc.SelectSingleNode("/db/workitems/wi[@id='" & Val(wiId) & "']")
            If e Is Nothing Then Fail(50, "Work item " & CStr(wiId) & " does not exist.") : Return ""
            Dim out As New XmlDocument
            out.AppendChild(out.CreateElement("tasks"))
            Dim nx As XmlElement = doc.SelectSingleNode("/db/templates/template[@id='" & e.GetAttribute("rtId") & "']/steps/step[number(@no)>" & Val(e.GetAttribute("no")) & "]")
            If nx IsNot Nothing Then
                For Each s As XmlElement In nx.ParentNode.SelectNodes("step[@no='" & nx.GetAttribute("no") & "']")
                    Dim t As XmlElement = out.CreateElement("task")
                    t.SetAttribute("name", s.GetAttribute("name"))
                    out.DocumentElement.AppendChild(t)
                Next
            End If
            Return out.OuterXml
        End Function
    End Class

    Public Class workItems
        Inherits ItemList(Of workItem)

        ''' <summary>The user's work items in that state (0 waiting, 1 open, 2 completed).</summary>
        Public Function GetAll(ByVal userId As Object, ByVal state As Integer) As Boolean
            Dim doc As XmlDocument = Db()
            If doc Is Nothing Then Return False
            mItems.Clear()
            For Each e As XmlElement In doc.SelectNodes("/db/workitems/wi[@userId='" & Val(userId) & "' and @state='" & state & "']")
                Dim w As New workItem
                w.Fill(e)
                mItems.Add(w)
            Next
            Return True
        End Function
    End Class

End Namespace

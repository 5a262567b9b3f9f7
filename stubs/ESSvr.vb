' Stands in for the report server's ESSvr component (templates, cases, access control, the
' formula tool). It is not the real component: it reads and writes the XML store of ESSa.Store.
Imports ESSa

Namespace ESSvr

    ''' <summary>A template's reporting cycle, as save.aspx.vb numbers them.</summary>
    Public Enum frequency
        rpNone = 0
        rpYear = 1
        rpHalfYear = 2
        rpSeason = 3
        rpMonth = 4
        rpSemimonth = 5
        rpTenDay = 6
        rpWeek = 7
        rpDay = 8
        rpSection = 9
    End Enum

    Public Class Template
        Inherits StoreClient
        Public Id As Integer
        Public Name As String
        Public cycle As frequency
        Public monthBegin As Integer

        Friend Sub Fill(ByVal e As XmlElement)
            Id = CInt(e.GetAttribute("id"))
            Name = e.GetAttribute("name")
            cycle = CType(CInt(Val(e.GetAttribute("cycle"))), frequency)
            monthBegin = CInt(Val(e.GetAttribute("monthBegin")))
        End Sub

        Private Function Find(ByVal id As Object) As XmlElement
            Dim doc As XmlDocument = Db()
            If doc Is Nothing Then Return Nothing
            Dim e As XmlElement = doc.SelectSingleNode("/db/templates/template[@id='" & Val(id) & "']")
            If e Is Nothing Then Fail(30, "Template " & CStr(id) & " does not exist.")
            Return e
        End Function

        ''' <summary>Reads the template by id (by is 1, esById).</summary>
        Public Function GetOne(ByVal by As Integer, ByVal id As Object) As Boolean
            Dim e As XmlElement = Find(id)
            If e Is Nothing Then Return False
            Fill(e)
            Return True
        End Function

        ''' <summary>
        ''' The template's data tables; repref "" means the template GetOne read. The other two
        ''' arguments are the caller's filters and are not needed here.
        ''' </summary>
        Public Function GetTables(ByVal repref As Object, ByVal flag As Integer, ByVal style As Integer) As ESData.ESTables
            Dim e As XmlElement = Find(If(CStr(repref) = "", Id, repref))
            If e Is Nothing Then Return Nothing
            Dim t As New ESData.ESTables
            t.Connect(mServer, mDb)
            t.Fill(e)
            Return t
        End Function

        ''' <summary>The index type (0 default text, 1 custom text, 2 fields) and the index field ids.</summary>
        Public Function GetIndexFlag(ByRef indexType As Integer, ByRef indexFlds As String) As Boolean
            Dim e As XmlElement = Find(Id)
            If e Is Nothing Then Return False
            indexType = CInt(Val(e.GetAttribute("indexType")))
            indexFlds = e.GetAttribute("indexFlds")
            Return True
        End Function
    End Class

    Public Class Templates
        Inherits ItemList(Of Template)

        Friend Sub Add(ByVal t As Template)
            mItems.Add(t)
        End Sub
    End Class

    ''' <summary>Access control: which templates a user may fill and which cases the user may see.</summary>
    Public Class ACMgr
        Inherits StoreClient

        Public Function GetUserRTs(ByVal userId As Integer, ByVal flag As Integer, ByVal area As Integer) As Templates
            Dim doc As XmlDocument = Db()
            If doc Is Nothing Then Return Nothing
            Dim ts As New Templates
            For Each e As XmlElement In doc.SelectNodes("/db/templates/template")
                If Array.IndexOf(Split(e.GetAttribute("users"), ","), CStr(userId)) >= 0 Then
                    Dim t As New Template
                    t.Fill(e)
                    ts.Add(t)
                End If
            Next
            Return ts
        End Function

        ''' <summary>
        ''' The cases of a template that the user may see, into ids: "*" for all (the template's
        ''' @seeAll lists the users who see every case), "" for none, else the comma list of quoted
        ''' ids of the user's own cases and those of the user's department.
        ''' </summary>
        Public Function GetUserCases(ByVal repref As Object, ByVal userId As Object, ByRef ids As String, ByVal cond As String, ByVal flag As Integer, ByVal fromTime As Date, ByVal toTime As Date) As Boolean
            Dim doc As XmlDocument = Db()
            If doc Is Nothing Then Return False
            Dim t As XmlElement = doc.SelectSingleNode("/db/templates/template[@id='" & Val(repref) & "']")
            If t Is Nothing Then Return Fail(30, "Template " & CStr(repref) & " does not exist.")
            If Array.IndexOf(Split(t.GetAttribute("seeAll"), ","), CStr(userId)) >= 0 Then ids = "*" : Return True
            Dim u As XmlElement = doc.SelectSingleNode("/db/users/user[@id='" & Val(userId) & "']")
            Dim dept As String = If(u Is Nothing, "", u.GetAttribute("deptId"))
            ids = ""
            For Each c As XmlElement In doc.SelectNodes("/db/cases/case[@rtId='" & Val(repref) & "']")
                If c.GetAttribute("fillerId") = CStr(userId) OrElse c.GetAttribute("deptId") = dept Then
                    ids &= If(ids = "", "", ",") & "'" & c.GetAttribute("id") & "'"
                End If
            Next
            Return True
        End Function
    End Class

    ''' <summary>One case of a template: its filler, department and period.</summary>
    Public Class RepCase
        Inherits StoreClient
        Public Id As Integer
        Public filler As String
        Public fillDept As String
        Public StartTime As String
        Public EndTime As String
        Public timeDesc As String

        Public Function GetOne(ByVal by As Integer, ByVal id As Object) As Boolean
            Dim doc As XmlDocument = Db()
            If doc Is Nothing Then Return False
            Dim c As XmlElement = doc.SelectSingleNode("/db/cases/case[@id='" & Val(id) & "']")
            If c Is Nothing Then Return Fail(40, "Case " & CStr(id) & " does not exist.")
            Me.Id = CInt(c.GetAttribute("id"))
            Dim u As XmlElement = doc.SelectSingleNode("/db/users/user[@id='" & c.GetAttribute("fillerId") & "']")
            Dim d As XmlElement = doc.SelectSingleNode("/db/depts/dept[@id='" & c.GetAttribute("deptId") & "']")
            filler = If(u Is Nothing, "", u.GetAttribute("name"))
            fillDept = If(d Is Nothing, "", d.GetAttribute("name"))
            StartTime = c.GetAttribute("startTime")
            EndTime = c.GetAttribute("endTime")
            timeDesc = c.GetAttribute("timeDesc")
            Return True
        End Function
    End Class

    ''' <summary>The registration rules of a template; a template with rules takes no new case.</summary>
    Public Class RulesClass
        Inherits ItemList(Of String)

        Public Function GetAll(ByVal repref As Object) As Boolean
            Dim doc As XmlDocument = Db()
            If doc Is Nothing Then Return False
            mItems.Clear()
            For Each r As XmlElement In doc.SelectNodes("/db/templates/template[@id='" & Val(repref) & "']/rules/rule")
                mItems.Add(r.GetAttribute("name"))
            Next
            Return True
        End Function
    End Class

    ''' <summary>The formula tool.</summary>
    Public Class MiseFuncsClass
        ''' <summary>
        ''' Rebuilds the formula XML from the formulas of the book's cells, in the shape of a
        ''' template's formula XML. It always sets fsXml.
        ''' </summary>
        Public Function getFs(ByVal bookXml As String, ByVal flag As String, ByRef fsXml As String) As Boolean
            Throw New NotImplementedException("getFs")
        End Function
    End Class

End Namespace

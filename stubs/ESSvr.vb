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
            Dim book As New XmlDocument, out As New XmlDocument
            Dim root As XmlElement = out.AppendChild(out.CreateElement("formula"))
            fsXml = root.OuterXml
            Try
                book.LoadXml(bookXml)
            Catch ex As XmlException
                Return False
            End Try
            Dim s As Integer = 0
            For Each sh As XmlElement In book.DocumentElement.SelectNodes("sheet")
                For Each c As XmlElement In sh.SelectNodes("table/cell[formula!='']")
                    Dim fe As XmlElement = c.SelectSingleNode("formula")
                    Dim f As XmlElement = root.AppendChild(out.CreateElement("formula"))
                    f.SetAttribute("type", If(fe.GetAttribute("type") = "", "0", fe.GetAttribute("type")))
                    f.SetAttribute("resultSheet", CStr(s))
                    f.SetAttribute("resultCell", c.GetAttribute("id"))
                    f.SetAttribute("action", If(fe.GetAttribute("action") = "", "0", fe.GetAttribute("action")))
                    Dim tx As XmlElement = f.AppendChild(out.CreateElement("text"))
                    Dim paras As XmlElement = f.AppendChild(out.CreateElement("paras"))
                    Dim areas As XmlElement = f.AppendChild(out.CreateElement("areas"))
                    Dim r As Integer = CInt(c.GetAttribute("r1")), k As Integer = CInt(c.GetAttribute("c1"))
                    Dim sheetNo As Integer = s
                    ' R1C1 references: R5C2 absolute, R[-1]C relative, R4C2:R6C2 a range (its cells added up).
                    tx.InnerText = Text.RegularExpressions.Regex.Replace( _
                        Text.RegularExpressions.Regex.Replace(Mid(fe.InnerText, 2), "SUM\(", "(", Text.RegularExpressions.RegexOptions.IgnoreCase), _
                        "R(\[-?\d+\]|\d+)?C(\[-?\d+\]|\d+)?(:R(\[-?\d+\]|\d+)?C(\[-?\d+\]|\d+)?)?", _
                        Function(m As Text.RegularExpressions.Match) Area(sh, sheetNo, r, k, m, paras, areas))
                Next
                s += 1
            Next
            fsXml = root.OuterXml
            Return True
        End Function

        Private Shared Function Pos(ByVal spec As String, ByVal base As Integer) As Integer
            If spec = "" Then Return base
            If spec.StartsWith("[") Then Return base + CInt(spec.Trim("["c, "]"c))
            Return CInt(spec)
        End Function

        ''' <summary>Adds the area of one reference and the paras of its cells; gives the text that stands for it.</summary>
        Private Shared Function Area(ByVal sh As XmlElement, ByVal s As Integer, ByVal r As Integer, ByVal k As Integer, ByVal m As Text.RegularExpressions.Match, ByVal paras As XmlElement, ByVal areas As XmlElement) As String
            Dim g As Text.RegularExpressions.GroupCollection = m.Groups
            Dim range As Boolean = g(3).Success
            Dim r1 As Integer = Pos(g(1).Value, r), c1 As Integer = Pos(g(2).Value, k)
            Dim r2 As Integer = If(range, Pos(g(4).Value, r), r1), c2 As Integer = If(range, Pos(g(5).Value, k), c1)
            Dim a As XmlElement = areas.AppendChild(areas.OwnerDocument.CreateElement("area"))
            a.SetAttribute("sheet", CStr(s))
            a.SetAttribute("r1", CStr(r1)) : a.SetAttribute("r2", CStr(r2))
            a.SetAttribute("c1", CStr(c1)) : a.SetAttribute("c2", CStr(c2))
            a.SetAttribute("rtext1", "R" & g(1).Value) : a.SetAttribute("rtext2", If(range, "R" & g(4).Value, ""))
            a.SetAttribute("ctext1", "C" & g(2).Value) : a.SetAttribute("ctext2", If(range, "C" & g(5).Value, ""))
            ' A range that ends on the last row (column) of an expanding table grows with it.
            a.SetAttribute("rExpand", If(range AndAlso sh.SelectSingleNode("table[@type='1' and @r1<=" & r1 & " and @r1 + @rn - 1 = " & r2 & "]") IsNot Nothing, "1", "0"))
            a.SetAttribute("cExpand", If(range AndAlso sh.SelectSingleNode("table[@type='2' and @c1<=" & c1 & " and @c1 + @cn - 1 = " & c2 & "]") IsNot Nothing, "1", "0"))
            a.InnerText = m.Value
            Dim cells As New List(Of XmlElement)
            For Each c As XmlElement In sh.SelectNodes("table/cell[@r1>=" & r1 & " and @r1<=" & r2 & " and @c1>=" & c1 & " and @c1<=" & c2 & "]")
                cells.Add(c)
            Next
            cells.Sort(Function(x, y) If(CInt(x.GetAttribute("r1")) <> CInt(y.GetAttribute("r1")), CInt(x.GetAttribute("r1")) - CInt(y.GetAttribute("r1")), CInt(x.GetAttribute("c1")) - CInt(y.GetAttribute("c1"))))
            Dim parts As New List(Of String)
            For Each c As XmlElement In cells
                If paras.SelectSingleNode("para[@cell='" & c.GetAttribute("id") & "']") Is Nothing Then
                    Dim p As XmlElement = paras.AppendChild(paras.OwnerDocument.CreateElement("para"))
                    p.SetAttribute("sheet", CStr(s))
                    p.SetAttribute("cell", c.GetAttribute("id"))
                End If
                parts.Add("{" & s & "!" & c.GetAttribute("id") & "}")
            Next
            If parts.Count = 0 Then Return "0"
            Return String.Join("+", parts.ToArray())
        End Function
    End Class

End Namespace

' Stands in for the report server's ESData component (data tables, fields, fill standards). It
' is not the real component: it reads the XML store of ESSa.Store.
Imports ESSa

Namespace ESData

    Public Class ESField
        Public fldId As Integer
        Public FldName As String
        Public BaseType As Integer
        Public isIndex As Integer
    End Class

    Public Class ESFields
        Inherits ItemList(Of ESField)

        Friend Sub Add(ByVal f As ESField)
            mItems.Add(f)
        End Sub
    End Class

    ''' <summary>A data table of a template: style 0 is the main table (one row a case), 1 a detail table.</summary>
    Public Class ESTable
        Inherits StoreClient
        Public Id As Integer
        Public Name As String
        Public Style As Integer
        Public Fields As New ESFields
        Friend mRtId As String

        Friend Sub Fill(ByVal e As XmlElement)
            Id = CInt(e.GetAttribute("id"))
            Name = e.GetAttribute("name")
            Style = CInt(Val(e.GetAttribute("style")))
            mRtId = CType(e.ParentNode.ParentNode, XmlElement).GetAttribute("id")
            For Each f As XmlElement In e.SelectNodes("field")
                Dim fld As New ESField
                fld.fldId = CInt(f.GetAttribute("id"))
                fld.FldName = f.GetAttribute("name")
                fld.BaseType = CInt(Val(f.GetAttribute("baseType")))
                fld.isIndex = CInt(Val(f.GetAttribute("isIndex")))
                Fields.Add(fld)
            Next
        End Sub

        ''' <summary>
        ''' The table's rows as a recordset: first field rcId, then one field a table field. A
        ''' main table gives one row a case, a detail table one row a filled row of the case's
        ''' book. conds is dataCond's &lt;conds&gt; XML ("" for none), caseIds the comma list of quoted
        ''' case ids ("" for all).
        ''' </summary>
        Public Function GetData(ByVal flag As Integer, ByVal conds As String, ByVal caseIds As String, ByVal top As Integer, ByVal start As Integer, ByVal order As String, ByVal mode As Integer) As ADODB.Recordset
            ClearErr()
            Dim doc As XmlDocument = Db()
            If doc Is Nothing Then Return Nothing
            Dim cx As New XmlDocument
            Try
                cx.LoadXml(If(conds = "", "<conds/>", conds))
            Catch ex As XmlException
                Fail(70, "Bad conditions: " & ex.Message)
                Return Nothing
            End Try
            Dim rs As New ADODB.Recordset
            rs.AddField("rcId")
            For Each f As ESField In Fields
                rs.AddField(f.FldName)
            Next
            Dim ids() As String = Split(Replace(caseIds, "'", ""), ",")
            For Each c As XmlElement In doc.SelectNodes("/db/cases/case[@rtId='" & mRtId & "']")
                If caseIds <> "" AndAlso Array.IndexOf(ids, c.GetAttribute("id")) < 0 Then Continue For
                ' Conditions on the template's other tables keep the cases that have a row meeting them.
                Dim mine As List(Of Object()) = Nothing, ok As Boolean = True, hasCond As Boolean
                For Each t As XmlElement In doc.SelectNodes("/db/templates/template[@id='" & mRtId & "']/tables/table")
                    Dim rows As List(Of Object()) = Me.Rows(c, t, cx, hasCond)
                    If t.GetAttribute("id") = CStr(Id) Then mine = rows Else ok = ok And (rows.Count > 0 Or Not hasCond)
                Next
                If ok Then
                    For Each r As Object() In mine
                        Dim v(r.Length) As Object
                        v(0) = c.GetAttribute("id")
                        r.CopyTo(v, 1)
                        rs.AddRow(v)
                    Next
                End If
            Next
            Return rs
        End Function

        ''' <summary>
        ''' The rows of table t in case c's book that meet the conditions on t (hasCond tells if any):
        ''' a main table has one row, a detail table one per filled row (@r1) of its cells.
        ''' </summary>
        Private Function Rows(ByVal c As XmlElement, ByVal t As XmlElement, ByVal cx As XmlDocument, ByRef hasCond As Boolean) As List(Of Object())
            Dim flds As XmlNodeList = t.SelectNodes("field"), main As Boolean = t.GetAttribute("style") = "0"
            Dim byRow As New SortedDictionary(Of Integer, Object())
            If main Then byRow(0) = New Object(flds.Count - 1) {}
            For i As Integer = 0 To flds.Count - 1
                For Each cell As XmlElement In c.SelectNodes("book//cell[fld/@id='" & CType(flds(i), XmlElement).GetAttribute("id") & "']")
                    Dim r As Integer = If(main, 0, CInt(Val(cell.GetAttribute("r1"))))
                    If Not byRow.ContainsKey(r) Then byRow(r) = New Object(flds.Count - 1) {}
                    If byRow(r)(i) Is Nothing And cell("text") IsNot Nothing Then byRow(r)(i) = cell("text").InnerText
                Next
            Next
            Dim out As New List(Of Object())
            hasCond = cx.SelectNodes("/conds/cond[@tabName='" & Replace(t.GetAttribute("name"), "'", "") & "']").Count > 0
            For Each row As Object() In byRow.Values
                For i As Integer = 0 To row.Length - 1
                    row(i) = CStr(row(i))
                Next
                If Not main And String.Join("", row) = "" Then Continue For
                Dim ok As Boolean = True
                For Each k As XmlElement In cx.SelectNodes("/conds/cond")
                    For i As Integer = 0 To flds.Count - 1
                        Dim f As XmlElement = flds(i)
                        If k.GetAttribute("tabName") = t.GetAttribute("name") And k.GetAttribute("fldName") = f.GetAttribute("name") Then
                            ok = ok And Match(row(i), Val(f.GetAttribute("baseType")), k.GetAttribute("op"), k.GetAttribute("v1"), k.GetAttribute("v2"))
                        End If
                    Next
                Next
                If ok Then out.Add(row)
            Next
            Return out
        End Function

        ''' <summary>One condition of dataCond's operators; like takes SQL's % and _.</summary>
        Private Shared Function Match(ByVal x As String, ByVal baseType As Integer, ByVal op As String, ByVal v1 As String, ByVal v2 As String) As Boolean
            If op = "like" Then
                Dim p As String = ""
                For Each ch As Char In v1
                    Select Case ch
                        Case "%"c : p &= "*"
                        Case "_"c : p &= "?"
                        Case "["c, "*"c, "?"c, "#"c : p &= "[" & ch & "]"
                        Case Else : p &= ch
                    End Select
                Next
                Return x Like p
            End If
            Dim a As Integer = Cmp(x, v1, baseType)
            If a = 2 Then Return False
            Select Case op
                Case "=" : Return a = 0
                Case "<>" : Return a <> 0
                Case ">" : Return a > 0
                Case ">=" : Return a >= 0
                Case "<" : Return a < 0
                Case "<=" : Return a <= 0
                Case "between"
                    Dim b As Integer = Cmp(x, v2, baseType)
                    Return a >= 0 And b <= 0
            End Select
            Return False
        End Function

        ''' <summary>-1, 0 or 1 comparing a value to a condition's, as numbers (base type 1), dates (3) or text; 2 when they do not compare.</summary>
        Private Shared Function Cmp(ByVal x As String, ByVal v As String, ByVal baseType As Integer) As Integer
            If baseType = 1 Then
                If Not (IsNumeric(x) And IsNumeric(v)) Then Return 2
                Return Math.Sign(CDbl(x) - CDbl(v))
            ElseIf baseType = 3 Then
                If Not (IsDate(x) And IsDate(v)) Then Return 2
                Return Math.Sign(Date.Compare(CDate(x), CDate(v)))
            End If
            Return Math.Sign(String.CompareOrdinal(x, v))
        End Function
    End Class

    Public Class ESTables
        Inherits ItemList(Of ESTable)

        Friend Sub Fill(ByVal template As XmlElement)
            mItems.Clear()
            For Each e As XmlElement In template.SelectNodes("tables/table")
                Dim t As New ESTable
                t.Connect(mServer, mDb)
                t.Fill(e)
                mItems.Add(t)
            Next
        End Sub
    End Class

    ''' <summary>Fill standards: the code trees that tree cells pick their values from.</summary>
    Public Class FillStandard
        Inherits StoreClient

        ''' <summary>
        ''' The tree of that name into treeXml: &lt;tree name&gt;&lt;node key fkey&gt;text&lt;/node&gt;, fkey "" at the
        ''' top, each parent before its children.
        ''' </summary>
        Public Function getTree(ByRef treeXml As String, ByVal treeName As String) As Boolean
            Dim doc As XmlDocument = Db()
            If doc Is Nothing Then Return False
            Dim t As XmlElement = Nothing
            For Each e As XmlElement In doc.SelectNodes("/db/trees/tree")
                If e.GetAttribute("name") = treeName Then t = e
            Next
            If t Is Nothing Then Return Fail(60, "Tree '" & treeName & "' does not exist.")
            Dim out As New XmlDocument
            out.AppendChild(out.CreateElement("tree"))
            out.DocumentElement.SetAttribute("name", treeName)
            AddNodes(t, "0", out.DocumentElement)
            treeXml = out.OuterXml
            Return True
        End Function

        Private Sub AddNodes(ByVal t As XmlElement, ByVal parent As String, ByVal out As XmlElement)
            For Each e As XmlElement In t.SelectNodes("node[@parent='" & parent & "']")
                Dim n As XmlElement = out.AppendChild(out.OwnerDocument.CreateElement("node"))
                n.SetAttribute("key", e.GetAttribute("id"))
                n.SetAttribute("fkey", If(parent = "0", "", parent))
                n.InnerText = e.GetAttribute("text")
                AddNodes(t, e.GetAttribute("id"), out)
            Next
        End Sub
    End Class

End Namespace

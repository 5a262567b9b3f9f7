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
            Throw New NotImplementedException("GetData")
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

        ''' <summary>The tree of that name as XML, into treeXml.</summary>
        Public Function getTree(ByRef treeXml As String, ByVal treeName As String) As Boolean
            Throw New NotImplementedException("getTree")
        End Function
    End Class

End Namespace

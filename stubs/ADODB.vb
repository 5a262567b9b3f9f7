' Stands in for ADO's Recordset as the report server's components hand it out. It is not ADO: it
' holds rows in memory, filled by the stand-in's ESData.
Namespace ADODB

    Public Class Field
        Public Name As String
        Public Value As Object
    End Class

    Public Class Fields
        Friend mNames As New List(Of String)
        Friend mRs As Recordset

        Public ReadOnly Property Count() As Integer
            Get
                Return mNames.Count
            End Get
        End Property

        ''' <summary>A field of the current row, by 0-based index or by name.</summary>
        Default Public ReadOnly Property Item(ByVal index As Object) As Field
            Get
                Dim i As Integer
                If TypeOf index Is String Then i = mNames.FindIndex(Function(n) String.Compare(n, CStr(index), True) = 0) Else i = CInt(index)
                Dim f As New Field
                f.Name = mNames(i)
                f.Value = If(mRs.EOF, Nothing, mRs.mRows(mRs.mPos)(i))
                Return f
            End Get
        End Property
    End Class

    Public Class Recordset
        Public Fields As New Fields
        Friend mRows As New List(Of Object())
        Friend mPos As Integer

        Public Sub New()
            Fields.mRs = Me
        End Sub

        Public Sub AddField(ByVal name As String)
            Fields.mNames.Add(name)
        End Sub

        Public Sub AddRow(ByVal values() As Object)
            mRows.Add(values)
        End Sub

        Public ReadOnly Property EOF() As Boolean
            Get
                Return mPos >= mRows.Count
            End Get
        End Property

        Public ReadOnly Property BOF() As Boolean
            Get
                Return mRows.Count = 0
            End Get
        End Property

        Public ReadOnly Property RecordCount() As Integer
            Get
                Return mRows.Count
            End Get
        End Property

        Public Sub MoveNext()
            mPos += 1
        End Sub

        Public Sub Close()
            mRows.Clear()
            mPos = 0
        End Sub
    End Class

End Namespace

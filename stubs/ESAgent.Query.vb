' Stands in for the report server's ESAgent component: listing and deleting cases.
Imports ESSa

Namespace ESAgent

    Partial Public Class repAgent

        Public Function GetCases(ByVal userId As Object, ByVal repref As Object, ByVal cond As String) As String
            Throw New NotImplementedException("GetCases")
        End Function

        Public Function DeleteCase(ByVal rcId As Object) As Boolean
            Throw New NotImplementedException("DeleteCase")
        End Function
    End Class

End Namespace

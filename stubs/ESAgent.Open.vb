' Stands in for the report server's ESAgent component: opening a new case, a case or a work item.
Imports ESSa

Namespace ESAgent

    Partial Public Class repAgent

        Public Function newCase(ByVal repref As Object, ByVal userId As Object, ByRef bookXml As String, ByRef fsXml As String, ByRef chartsXml As String) As Boolean
            Throw New NotImplementedException("newCase")
        End Function

        Public Function openCase(ByVal rcId As Object, ByVal userId As Object, ByRef ifReadOnly As Object, ByRef bookXml As String, ByRef fsXml As String, ByRef chartsXml As String) As Boolean
            Throw New NotImplementedException("openCase")
        End Function

        Public Function openWorkItem(ByVal wiId As Object, ByVal userId As Object, ByRef ifReadOnly As Object, ByRef bookXml As String, ByRef fsXml As String, ByRef chartsXml As String) As Boolean
            Throw New NotImplementedException("openWorkItem")
        End Function
    End Class

End Namespace

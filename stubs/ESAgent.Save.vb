' Stands in for the report server's ESAgent component: saving a case and taking work items back.
Imports ESSa

Namespace ESAgent

    Partial Public Class repAgent

        Public Function saveCase(ByVal caseXml As String, ByVal bookXml As String, ByVal chartsXml As String) As String
            Throw New NotImplementedException("saveCase")
        End Function
    End Class

    Partial Public Class repMgr

        Public Function reDoWorkItem(ByVal wiId As Object, ByVal undo As Boolean) As Boolean
            Throw New NotImplementedException("reDoWorkItem")
        End Function
    End Class

End Namespace

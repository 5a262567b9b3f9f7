Namespace Appfunc
Partial Public Class log
    Private Sub setDbGrid1()
        Throw New NotImplementedException("setDbGrid1")
    End Sub
End Class
End Namespace

Namespace inc
    Public Class chartCLs
        Public Shared Sub setCharts(ByVal page As System.Web.UI.Page, ByVal chartsXml As String, ByVal bookRoot As System.Xml.XmlElement, ByVal handler As EventHandler)
            Throw New NotImplementedException("setCharts")
        End Sub
    End Class
End Namespace

Imports System.Web.UI.WebControls

Namespace inc
    ''' <summary>
    ''' Draws the charts of a case inside the panels of their sheets: for each sheet that has charts, a
    ''' drop-down cboChartType of the chart types (its change calls the handler) and, for each chart,
    ''' its title, its type and one bar a point, its length after the point's value.
    ''' </summary>
    Public Class chartCLs
        Private Shared ChartTypes() As String = {"Bar", "Line", "Pie", "Area"}

        ''' <summary>
        ''' chartsXml: &lt;charts&gt;&lt;chart sheet title&gt;&lt;chartType/&gt;&lt;point label value/&gt;…, sheet the
        ''' 0-based sheet, label and value the ids of cells of that sheet.
        ''' </summary>
        Public Shared Sub setCharts(ByVal page As System.Web.UI.Page, ByVal chartsXml As String, ByVal bookRoot As System.Xml.XmlElement, ByVal handler As EventHandler)
            If chartsXml = "" Or bookRoot Is Nothing Then Exit Sub
            ' Drawn again once the page's handlers are done, with their values and into sheets that they built anew.
            If page.Items("charts") Is Nothing Then AddHandler page.PreRenderComplete, Sub() setCharts(page, page.Items("charts")(0), page.Items("charts")(1), page.Items("charts")(2))
            page.Items("charts") = New Object() {chartsXml, bookRoot, handler}
            Dim doc As New System.Xml.XmlDocument
            doc.LoadXml(chartsXml)
            Dim i As Integer
            For i = 0 To bookRoot.ChildNodes.Count - 1
                Dim panel As System.Web.UI.Control = page.FindControl("Panel" & i)
                Dim charts As System.Xml.XmlNodeList = doc.DocumentElement.SelectNodes("chart[@sheet='" & i & "']")
                If panel Is Nothing Or charts.Count = 0 Then Continue For
                Dim j As Integer
                For j = panel.Controls.Count - 1 To 0 Step -1
                    If panel.Controls(j).ID = "cboChartType" Or panel.Controls(j).ID = "chartView" Then panel.Controls.RemoveAt(j)
                Next
                Dim cbo As New DropDownList
                cbo.ID = "cboChartType"
                cbo.AutoPostBack = True
                For Each s As String In ChartTypes
                    cbo.Items.Add(s)
                Next
                panel.Controls.Add(cbo)
                Dim sType As String = charts(0).SelectSingleNode("chartType").InnerText
                If Not cbo.Items.FindByValue(sType) Is Nothing Then cbo.SelectedValue = sType
                AddHandler cbo.SelectedIndexChanged, handler
                Dim html As New System.Text.StringBuilder
                For Each chart As System.Xml.XmlElement In charts
                    html.Append(Draw(chart, bookRoot.ChildNodes(i)))
                Next
                Dim view As New System.Web.UI.LiteralControl(html.ToString())
                view.ID = "chartView"
                panel.Controls.Add(view)
            Next
        End Sub

        Private Shared Function Draw(ByVal chart As System.Xml.XmlElement, ByVal sheet As System.Xml.XmlNode) As String
            Dim labels As New ArrayList, values As New ArrayList
            Dim max As Double = 0
            For Each p As System.Xml.XmlElement In chart.SelectNodes("point")
                labels.Add(cellText(sheet, p.GetAttribute("label")))
                Dim v As Double = Val(Replace(cellText(sheet, p.GetAttribute("value")), ",", ""))
                values.Add(v)
                If Math.Abs(v) > max Then max = Math.Abs(v)
            Next
            Dim sb As New System.Text.StringBuilder
            Dim e As Func(Of String, String) = AddressOf HttpUtility.HtmlEncode
            sb.Append("<table class=""chart"" cellspacing=""2""><caption>" & e(chart.GetAttribute("title")) & " (" & e(chart.SelectSingleNode("chartType").InnerText) & ")</caption>")
            Dim i As Integer
            For i = 0 To labels.Count - 1
                sb.Append("<tr><td>" & e(labels(i)) & "</td><td><div style=""background-color:#6A8CCB;height:12px;width:" & _
                    CInt(If(max = 0, 0, Math.Abs(values(i)) * 200 / max)) & "px""></div></td><td>" & values(i) & "</td></tr>")
            Next
            sb.Append("</table>")
            Return sb.ToString()
        End Function

        Private Shared Function cellText(ByVal sheet As System.Xml.XmlNode, ByVal id As String) As String
            Dim n As System.Xml.XmlNode = sheet.SelectSingleNode("table/cell[@id='" & id & "']/text")
            If n Is Nothing Then Return ""
            Return n.InnerText
        End Function
    End Class
End Namespace

' Report condition form. The table tCond holds text boxes and drop-downs for report name, filler,
' filler department, fill time range and keywords. On first load, both drop-downs are filled from
' ESAgent.repAgent, and any conditions saved earlier in Session("RptCond") are put back into the
' controls. The query button serializes the controls into a Cond XML string under that same
' session key and redirects to rptQuery.aspx. newXML and setObjectByXML must agree on element and
' attribute names for this round trip to work.
Namespace Appfunc
Public Class rptCond
    Inherits System.Web.UI.Page
    Public mRm As Resources.ResourceManager


#Region " Web 窗体设计器生成的代码 "

    '该项调用是 Web 窗体设计器所必需的。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents btnQry As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnBack As System.Web.UI.WebControls.LinkButton
    Protected WithEvents tCond As System.Web.UI.WebControls.Table

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求此调用。
        '不要使用代码编辑器修改它。
        InitializeComponent()
        mRm = Application("RM") '检查资源文件
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Return
        End If
    End Sub

#End Region


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        If Not IsPostBack Then
            If Not mRm Is Nothing Then Page.DataBind()
            ' The drop-downs are filled before saved conditions are applied to them. The
            ' department list gets ": " plus a resource string as its blank entry, and the filler
            ' list gets "-1: " plus the same string.
            cboBandList(tCond.FindControl("cbofillDept"), ": " & mRm.GetString("00107"), "", "")
            cboBandList(tCond.FindControl("cbofiller"), "-1: " & mRm.GetString("00107"), "", "")
            If Not Session("RptCond") Is Nothing Then
                ' Both Nothing and an empty string mean there are no saved conditions.
                If Session("RptCond") <> "" Then Me.setObjectByXML(Session("RptCond"))
            End If
        End If
        tCond.Attributes.Add("borderColorDark", "#ffffff")
        tCond.Attributes.Add("borderColorLight", "#5e5e00")
    End Sub

    ''' <summary>
    ''' Chooses the agent call by control ID: cbofillDept uses GetDepts, cbofiller uses GetUsers,
    ''' and any other ID reports error -3000 naming the ID. An empty result is reported with the
    ''' agent's error. The XML is then bound through setCboByXML with its id and name columns, and
    ''' strBlank is passed as the blank entry.
    ''' </summary>
    Sub cboBandList(ByRef cbo As System.Web.UI.WebControls.DropDownList, Optional ByVal strBlank As String = "", Optional ByVal val As String = "", Optional ByVal text As String = "")
        Dim mvarStr As String
        Dim objAgent As New ESAgent.repAgent
        objAgent.Connect(Session("ServerName"), Session("DBName"))
        Select Case cbo.ID
            Case "cbofillDept"
                mvarStr = objAgent.GetDepts()
            Case "cbofiller"
                mvarStr = objAgent.GetUsers()
            Case Else
                errWindow.errDebug(Me, "-3000", publicCls.rmFunc(mRm.GetString("00108"), cbo.ID), True)
        End Select
        If mvarStr = "" Then
            errWindow.errDebug(Me, objAgent.errNumber - vbObjectError, objAgent.ErrDescription, True)
        End If
        inc.pubfunc.setCboByXML(cbo, mvarStr, strBlank, "id,name", val, text)
    End Sub

    ''' <summary>
    ''' Finds each control by a prefix plus the element name. repName and keywords go to txt text
    ''' boxes, filler and fillDept go to cbo drop-downs, and fillTime's start and end attributes go
    ''' to txtfillTime1 and txtfillTime2. Other element names are ignored. Malformed XML is reported
    ''' with the parser's line number.
    ''' </summary>
    Sub setObjectByXML(ByVal strXML As String)
        Dim oXMLDoc As New Xml.XmlDocument
        Dim oEle As Xml.XmlElement
        Dim i, j As Integer
        Dim oNode As Xml.XmlNode
        Dim strTmp As String
        Dim cbo As System.Web.UI.WebControls.DropDownList
        Try
            oXMLDoc.LoadXml(strXML)
            oEle = oXMLDoc.DocumentElement
            j = oEle.ChildNodes.Count
            With oEle
                For i = 0 To j - 1
                    oNode = .ChildNodes(i)
                    With oNode
                        strTmp = .LocalName
                        Select Case strTmp
                            Case "repName"
                                CType(tCond.FindControl("txt" & .Name), System.Web.UI.WebControls.TextBox).Text = .InnerText
                            Case "filler"
                                cbo = CType(tCond.FindControl("cbo" & .Name), System.Web.UI.WebControls.DropDownList)
                                publicCls.SetDropListValue(cbo, .InnerText, "[noText]")
                            Case "fillDept"
                                cbo = CType(tCond.FindControl("cbo" & .Name), System.Web.UI.WebControls.DropDownList)
                                publicCls.SetDropListValue(cbo, .InnerText, "[noText]")
                            Case "fillTime"
                                CType(tCond.FindControl("txt" & .Name & "1"), System.Web.UI.WebControls.TextBox).Text = .Attributes("start").Value
                                CType(tCond.FindControl("txt" & .Name & "2"), System.Web.UI.WebControls.TextBox).Text = .Attributes("end").Value
                            Case "keywords"
                                CType(tCond.FindControl("txt" & .Name), System.Web.UI.WebControls.TextBox).Text = .InnerText
                        End Select
                    End With
                Next
            End With
        Catch ex As Xml.XmlException
            errWindow.errDebug(Me, ex.LineNumber, ex.Message, True)
        End Try
    End Sub

    Private Sub btnQry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnQry.Click
        newXML()
        Response.Redirect("rptQuery.aspx?ifHasCond=1")
    End Sub

    ''' <summary>
    ''' Each HtmlInputHidden in a tCond cell describes one condition as dot-separated parts: name,
    ''' kind and, for kind 3, two attribute names. Kind 1 copies the text of txt plus name, and kind
    ''' 2 copies the selected value of cbo plus name. Kind 3 copies txt plus name plus "1" and "2"
    ''' into the two attributes, so "fillTime.3.start.end" with boxes holding a and b yields a
    ''' fillTime element with start="a" and end="b". Other kinds add nothing.
    ''' </summary>
    Sub newXML()
        Dim oXMLDoc As New Xml.XmlDocument
        Dim oEleOrign As Xml.XmlElement
        Dim oEle As Xml.XmlElement
        Dim attr As Xml.XmlAttribute
        Dim oCtrl As Object
        Dim strTmp, strReturn As String
        Dim oCell As System.Web.UI.WebControls.TableCell
        Dim oRow As System.Web.UI.WebControls.TableRow
        Dim strArr
        Dim kind As Object
        oEleOrign = oXMLDoc.CreateElement("Cond")
        For Each oRow In tCond.Rows
            For Each oCell In oRow.Cells
                For Each oCtrl In oCell.Controls
                    ' The type name match is exact, so only controls whose runtime type is
                    ' HtmlInputHidden are read, and all other controls are skipped.
                    strTmp = oCtrl.GetType.Name.ToLower()
                    Select Case strTmp
                        Case "htmlinputhidden"
                            strReturn = CType(oCtrl, System.Web.UI.HtmlControls.HtmlInputHidden).Value
                            ' A hidden value needs at least a name and a kind, and kind 3 needs
                            ' four parts.
                            strArr = strReturn.Split(".")
                            kind = strArr(1)
                            Select Case kind
                                Case "1"
                                    oEle = oXMLDoc.CreateElement(strArr(0))
                                    oEle.InnerText = CType(tCond.FindControl("txt" & strArr(0)), System.Web.UI.WebControls.TextBox).Text
                                    oEleOrign.AppendChild(oEle)
                                Case "2"
                                    oEle = oXMLDoc.CreateElement(strArr(0))
                                    oEle.InnerText = CType(tCond.FindControl("cbo" & strArr(0)), System.Web.UI.WebControls.DropDownList).SelectedItem.Value
                                    oEleOrign.AppendChild(oEle)
                                Case "3"
                                    oEle = oXMLDoc.CreateElement(strArr(0))
                                    attr = oXMLDoc.CreateAttribute(strArr(2))
                                    attr.Value = CType(tCond.FindControl("txt" & strArr(0) & "1"), System.Web.UI.WebControls.TextBox).Text
                                    oEle.Attributes.Append(attr)
                                    attr = oXMLDoc.CreateAttribute(strArr(3))
                                    attr.Value = CType(tCond.FindControl("txt" & strArr(0) & "2"), System.Web.UI.WebControls.TextBox).Text
                                    oEle.Attributes.Append(attr)
                                    oEleOrign.AppendChild(oEle)
                            End Select
                    End Select
                Next
            Next
        Next
        ' The new set replaces any earlier conditions in the session. Element order follows the
        ' table's row and cell order.
        Session("RptCond") = oEleOrign.OuterXml
    End Sub

    ''' <summary>
    ''' Leaves Session("RptCond") as it was, so rptQuery gets the conditions saved earlier.
    ''' </summary>
    Private Sub btnBack_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBack.Click
        Response.Redirect("rptQuery.aspx?ifHasCond=1")
    End Sub
End Class
End Namespace

' Shows a tree picker popup. On first load it takes the current value and a tree name from the
' query string, fetches that tree as XML through ESData.FillStandard, and emits a client-side
' VBScript block that fills the TreeView1 control node by node. Both text inputs start with the
' incoming value. If the connection or the fetch fails, the error is reported and a script calling
' the client doCancel function is registered instead of the tree.
Imports System.Text

Namespace Appfunc
Public Class popupTree
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' msTreeXML receives the fetched tree, msTreeName chooses which tree, and msValue is the
    ''' incoming value that marks the node to preselect.
    ''' </summary>
    Private msTreeXML As String, msTreeName As String, msValue As String
    Public mRm As Resources.ResourceManager

#Region " Web 窗体设计器生成的代码 "

    '该项调用是 Web 窗体设计器所必需的。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents txtValue As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtOldValue As System.Web.UI.HtmlControls.HtmlInputHidden

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求此调用。
        '不要使用代码编辑器修改它。
        InitializeComponent()
        ' Without Application("RM") the error is reported and initialization returns early.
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
            msValue = Request.QueryString("value")
            txtValue.Value = msValue
            txtOldValue.Value = msValue
            msTreeName = Request.QueryString("treename")
            showTree()
        End If
    End Sub

    Sub showTree()
        Dim ofd As New ESData.FillStandard
        Dim oXMLDoc As Xml.XmlDocument
        Dim oEle As Xml.XmlElement
        Dim oNode As Xml.XmlNode
        Dim strReturn As String
        Dim mStr As Text.StringBuilder
        ' Connection settings come from the session. A failed Connect or getTree reports the ofd
        ' error number relative to vbObjectError and cancels the popup.
        If Not ofd.Connect(Session("ServerName"), Session("DBName")) Then
            errWindow.errDebug(Me, ofd.ErrNumber - vbObjectError, ofd.errDescription, True)
            doCancel()
            Exit Sub
        End If
        If Not ofd.getTree(msTreeXML, msTreeName) Then
            errWindow.errDebug(Me, ofd.ErrNumber - vbObjectError, ofd.errDescription, True)
            doCancel()
            Exit Sub
        End If
        ' An empty tree registers no script, so TreeView1 stays empty.
        If msTreeXML = "" Then
            Exit Sub
        End If
        oXMLDoc = New Xml.XmlDocument
        oXMLDoc.LoadXml(msTreeXML)
        oEle = oXMLDoc.DocumentElement
        mStr = New StringBuilder()
        With mStr
            .Append("<script language=vbscript>" & vbCrLf)
            ' on error resume next lets the generated Err.Number check catch a failed child insert
            ' instead of stopping the whole script.
            .Append("on error resume next" & vbCrLf)
            For Each oNode In oEle.ChildNodes
                If IsDBNull(oNode.Attributes("fkey").Value) Then
                    ' Every key gets an "N" prefix, so key 12 becomes node key "N12". A blank fkey
                    ' adds the node at root level.
                    .Append("document.all(""TreeView1"").Nodes.Add ,," & vbsStr("N" & oNode.Attributes("key").Value.Trim) & "," & vbsStr(oNode.InnerText.Trim) & vbCrLf)
                ElseIf oNode.Attributes("fkey").Value.Trim = "" Then
                    .Append("document.all(""TreeView1"").Nodes.Add ,," & vbsStr("N" & oNode.Attributes("key").Value.Trim) & "," & vbsStr(oNode.InnerText.Trim) & vbCrLf)
                Else
                    ' The parent is referenced by its own "N" key with relationship argument 4. If
                    ' that Add fails, the node is added again at root level and Err is cleared for
                    ' the next node.
                    .Append("document.all(""TreeView1"").Nodes.Add " & vbsStr("N" & oNode.Attributes("fkey").Value.Trim) & ",4," & vbsStr("N" & oNode.Attributes("key").Value.Trim) & "," & vbsStr(oNode.InnerText.Trim) & vbCrLf)
                    .Append("If Err.Number <> 0 Then" & vbCrLf)
                    .Append("document.all(""TreeView1"").Nodes.Add ,," & vbsStr("N" & oNode.Attributes("key").Value.Trim) & "," & vbsStr(oNode.InnerText.Trim) & vbCrLf)
                    .Append("Err.Clear" & vbCrLf)
                    .Append("End If" & vbCrLf)
                End If
                ' A node is selected when its trimmed text equals the incoming value. With several
                ' matches, each one gets the selected call in turn.
                If oNode.InnerText.Trim = msValue Then
                    .Append("document.all(""TreeView1"").Nodes.item(" & vbsStr("N" & oNode.Attributes("key").Value.Trim) & ").selected=true" & vbCrLf)
                End If
            Next
            .Append("</script>" & vbCrLf)
            strReturn = .ToString
        End With
        RegisterStartupScript("Startup", strReturn)
    End Sub

    ''' <summary>
    ''' Turns s into a VBScript string literal. Quotes are doubled, and control characters plus &lt;
    ''' &gt; &amp; are spliced in with ChrW so the text cannot end the surrounding script block. For
    ''' example, a&lt;b becomes "a" &amp; ChrW(60) &amp; "b".
    ''' </summary>
    Private Function vbsStr(ByVal s As String) As String
        Dim sb As New StringBuilder("""")
        Dim c As Char
        For Each c In s
            If c = """"c Then
                sb.Append("""""")
            ElseIf AscW(c) < 32 OrElse c = "<"c OrElse c = ">"c OrElse c = "&"c Then
                sb.Append(""" & ChrW(" & AscW(c).ToString() & ") & """)
            Else
                sb.Append(c)
            End If
        Next
        sb.Append("""")
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Registered under its own key, so it does not collide with the "Startup" tree script.
    ''' </summary>
    Sub doCancel()
        Dim jsString As String = "<script language=javascript>" & vbCrLf
        jsString &= "doCancel();"
        jsString &= "</script>" & vbCrLf
        RegisterStartupScript("doCancel", jsString)
    End Sub
End Class
End Namespace

' Header frame with two tabs that decide what the sibling frame rcmain shows: menu "4" loads
' rptQuery.aspx and any other value loads dataQuery.aspx. The chosen tab lives in
' Session("CurMenu") and is mirrored in the hidden txtCurMenu field. Each tab's server click
' handler copies that field back into the session before redirecting the frame.
Namespace Appfunc
Public Class rcHead
    Inherits System.Web.UI.Page
    Public mRm As Resources.ResourceManager


#Region " Web 窗体设计器生成的代码 "

    '该项调用是 Web 窗体设计器所必需的。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents txtCurMenu As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents Sheet1 As System.Web.UI.WebControls.LinkButton
    Protected WithEvents Sheet2 As System.Web.UI.WebControls.LinkButton

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求此调用。
        '不要使用代码编辑器修改它。
        InitializeComponent()
        mRm = Application("RM") '检查资源文件
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            Return
        End If
        ' Tab captions come from the resource manager, padded with three non-breaking spaces on
        ' each side. This is reached only when mRm was found.
        Sheet1.Text = "&nbsp;&nbsp;&nbsp;" & mRm.GetString("00100") & "&nbsp;&nbsp;&nbsp;"
        Sheet2.Text = "&nbsp;&nbsp;&nbsp;" & mRm.GetString("00101") & "&nbsp;&nbsp;&nbsp;"
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '在此处放置用户代码以初始化页面
        If Not IsPostBack Then
            ' A missing or empty session value defaults to "2", the dataQuery tab.
            If Session("CurMenu") Is Nothing Then
                Session("CurMenu") = "2"
            ElseIf Session("CurMenu") = "" Then
                Session("CurMenu") = "2"
            End If
            txtCurMenu.Value = Session("CurMenu")
            If txtCurMenu.Value = "4" Then
                errWindow.innerScript(Me, "window.parent.rcmain.location.href=""rptQuery.aspx"";" & vbCr, "JavaScript", "showMsgClientScript", True, 0)
            Else
                errWindow.innerScript(Me, "window.parent.rcmain.location.href=""dataQuery.aspx"";" & vbCr, "JavaScript", "showMsgClientScript", True, 0)
            End If
        End If
        ' These attributes are added on every request, postbacks included. clkMenu receives 2 or
        ' 4, the same codes that CurMenu stores.
        Sheet1.Attributes.Add("onclick", "jscript:clkMenu(2);")
        Sheet1.Attributes.Add("class", "cc")
        Sheet2.Attributes.Add("onclick", "jscript:clkMenu(4);")
        Sheet2.Attributes.Add("class", "cc")
    End Sub

    ''' <summary>
    ''' Whatever txtCurMenu holds at postback becomes the current menu, so a later first load of
    ''' this page opens the same frame page.
    ''' </summary>
    Private Sub sheet2_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Sheet2.Click
        Session("CurMenu") = txtCurMenu.Value
        errWindow.innerScript(Me, "window.parent.rcmain.location.href=""rptQuery.aspx"";" & vbCr, "JavaScript", "showMsgClientScript", True, 0)
    End Sub

    Private Sub sheet1_ServerClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Sheet1.Click
        Session("CurMenu") = txtCurMenu.Value
        errWindow.innerScript(Me, "window.parent.rcmain.location.href=""dataQuery.aspx"";" & vbCr, "JavaScript", "showMsgClientScript", True, 0)
    End Sub
End Class
End Namespace

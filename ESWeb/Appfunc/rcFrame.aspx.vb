' On the first request the page copies the repref query value into the session and data-binds
' itself, but only when Page_Init found the application's resource manager under "RM"; when it is
' missing, Page_Init passes an error to errWindow.errDebug instead.
Namespace Appfunc
Public Class rcFrame
    Inherits System.Web.UI.Page
    Public mRm As Resources.ResourceManager


#Region " Web 窗体设计器生成的代码 "

    '该项调用是 Web 窗体设计器所必需的。
    '不要使用代码编辑器修改它。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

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
            Session("repref") = Request.QueryString("repref")
            If Not mRm Is Nothing Then Page.DataBind()
        End If
    End Sub
End Class
End Namespace

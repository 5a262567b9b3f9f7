Namespace inc
    Public Class showError
        Inherits System.Web.UI.Page
        Public mRm As Resources.ResourceManager

        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            InitializeComponent()       'to avoid NO CODE BEHIND 不注释可能出错

            '取得语言资源
            mRm = Application("RM")
            If mRm Is Nothing Then
                errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            End If
        End Sub

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            If Not mRm Is Nothing Then
                'triggers databind
                Page.DataBind()
            End If
            lblNumber.Text = Server.HtmlEncode(Request.QueryString("errNumber"))
            lblError.Text = Server.HtmlEncode(Request.QueryString("errMessage")).Replace(vbCrLf, "<br><br>")
            lblDesc.Text = mRm.GetString("00070")
        End Sub
    End Class
End Namespace

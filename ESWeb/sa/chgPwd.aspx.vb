Imports ESWeb.inc
Imports System.Resources.ResourceManager
Namespace sa
Public Class chgPwd
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents txtOldPwd As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtNewPwd As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtNewPwd1 As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblStatus As System.Web.UI.WebControls.Label
    Protected WithEvents btnOk As System.Web.UI.WebControls.Button

    'NOTE: The following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.  
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
        ' Page_Load binds only when this resource set was found, and btnOk_Click reads messages
        ' from it without checking for Nothing.
        Me.mRm = Application("RM")
        If mRm Is Nothing Then
            errWindow.errDebug(Me, "-32", "Localized resources were not available." & _
                "<p>Please contact the administrator.", True)
            Exit Sub
        End If
    End Sub

#End Region

    Public mRm As Resources.ResourceManager

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not Page.IsPostBack Then
            If Not mRm Is Nothing Then Page.DataBind()
        End If
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOk.Click
        ' The two new entries are compared before any database work, so a mismatch never opens a
        ' connection.
        If txtNewPwd.Text <> txtNewPwd1.Text Then
            lblStatus.Text = mRm.GetString("00059")
            Exit Sub
        End If
        Dim objUser As New ESSa.User
        If Not objUser.Connect(Session("ServerName"), Session("DBName")) Then
            lblStatus.Text = objUser.ErrDescription
            Exit Sub
        End If
        ' The user is looked up by the id held in session. The old password goes to chgPwd
        ' together with the new one.
        If Not objUser.GetOne(esById, Session("UserId")) Then
            lblStatus.Text = mRm.GetString("00023") & objUser.ErrDescription
            Exit Sub
        End If
        ' Every failing step exits with its own status text. Only full success shows message
        ' 00060.
        If Not objUser.chgPwd(txtOldPwd.Text, txtNewPwd.Text) Then
            lblStatus.Text = objUser.ErrDescription
            Exit Sub
        Else
            lblStatus.Text = mRm.GetString("00060")
        End If

    End Sub

End Class
End Namespace

Imports System.Web.UI.WebControls

''' <summary>
''' The sign-in page: checks the name and password through ESSa, opens a session there, keeps what
''' the pages read in Session and opens the frames.
''' </summary>
Public Class login
    Inherits System.Web.UI.Page
    Protected WithEvents txtUser As TextBox
    Protected WithEvents txtPwd As TextBox
    Protected WithEvents btnLogin As Button
    Protected WithEvents lblMsg As Label
    Public mRm As System.Resources.ResourceManager

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Page_Load runs before the click handler, so mRm is set on every request, postbacks
        ' included.
        mRm = Application("RM")
        If Not IsPostBack Then Page.DataBind()
    End Sub

    Private Sub btnLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLogin.Click
        ' An empty name or password shows message 00186 and stops before any server call.
        If txtUser.Text = "" Or txtPwd.Text = "" Then
            lblMsg.Text = mRm.GetString("00186")
            Exit Sub
        End If
        Dim server As String = System.Configuration.ConfigurationSettings.AppSettings("ServerName")
        Dim db As String = System.Configuration.ConfigurationSettings.AppSettings("DBName")
        Dim objSession As New ESSa.Sessions
        Dim connId As String = ""
        ' Open is tried only when Connect succeeds, so connId stays "" on either failure and
        ' ErrDescription gives the message.
        If objSession.Connect(server, "") Then connId = objSession.Open(db, txtUser.Text, txtPwd.Text)
        If connId = "" Then
            lblMsg.Text = objSession.ErrDescription
            Exit Sub
        End If
        Dim objUser As New ESSa.User
        objUser.Connect(server, db)
        ' The user is looked up by name (esByName = 2), and the result is not checked.
        objUser.GetOne(esByName, txtUser.Text)
        Session("connId") = connId
        Session("ServerName") = server
        Session("DBName") = db
        Session("UserId") = objUser.Id
        ' A numeric Id replaces the stored value with an Integer, e.g. "12" becomes 12.
        If IsNumeric(objUser.Id) Then Session("UserId") = CInt(objUser.Id)
        Session("userName") = objUser.Name
        Session("deptName") = objUser.DeptName
        Session("AcctDay") = Application("AcctDay")
        ' Every Session entry is written before the redirect to the frames.
        Response.Redirect("main/Frameset.aspx")
    End Sub
End Class

Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Resources

Namespace main
    Public Class left_begin
        Inherits System.Web.UI.Page

        Private Uid As String
        Private Url As String
        Public mRm As ResourceManager

        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            InitializeComponent()

            '取得语言资源
            mRm = Application("RM")
            If mRm Is Nothing Then
                errWindow.errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
            End If
        End Sub

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            ' oMenu is a column-by-row matrix: index 0 is the group label, 1 the item label and 2
            ' the link, while the second index picks the row.
            Dim oMenu(,) As String
            ' This gives 4 columns and a single row, the size the array keeps if the menu is never
            ' built.
            ReDim oMenu(3, 0)
            Dim iUser As Integer
            Dim w As Integer

            Uid = Session.Item("UserId")

            ' The check ignores case, because UCase is applied first. A "SYSADMIN" user gets the
            ' separate left_sa page, and Response.Redirect ends this request by default.
            If UCase(Uid) = "SYSADMIN" Then
                Response.Redirect("left_sa.aspx")
            End If

            Session.Item("target") = "main"

            Dim objAM As New ESSvr.ACMgr
            Dim o_Template As ESSvr.Template
            Dim objTemplates As ESSvr.Templates

            ' The server and database names come from the session; if the connect call fails, the
            ' error is shown and no menu is built.
            If Not objAM.Connect(CStr(Session.Item("ServerName")), CStr(Session.Item("DBName"))) Then
                ' Error connect to server, show error
                errWindow.errDebug(Me, objAM.ErrNumber, objAM.ErrDescription, True)
            Else
                objTemplates = objAM.GetUserRTs(CInt(Uid), -1, 1) 'Application Area

                If objTemplates Is Nothing Then
                    ' Error connect to server, show error
                    errWindow.errDebug(Me, objAM.ErrNumber, objAM.ErrDescription, True)
                Else
                    w = objTemplates.Count
                    ' An upper bound of w + 1 gives w + 2 rows: the two fixed task entries plus
                    ' one per template. For example, 3 templates give rows 0 to 4.
                    ReDim oMenu(3, w + 1) '加两个"我的任务","我完成的任务"
                    iUser = 0

                    oMenu(0, iUser) = mRm.GetString("00001") '我的任务
                    oMenu(1, iUser) = mRm.GetString("00009") '待办的任务
                    oMenu(2, iUser) = "javascript:window.parent.main.location.href='../main/todolist.aspx';"

                    iUser = iUser + 1
                    oMenu(0, iUser) = mRm.GetString("00001") '我的任务
                    oMenu(1, iUser) = mRm.GetString("00002") ' 已完成的任务
                    oMenu(2, iUser) = "javascript:window.parent.main.location.href='../Appfunc/haveDone.aspx';"
                    iUser = iUser + 1
                    ' Each template adds a row whose label is its Name and whose link passes its
                    ' Id as repref, so iUser ends at w + 2.
                    For Each o_Template In objTemplates
                        oMenu(0, iUser) = mRm.GetString("00003") ' 我的单证" 暂时先用我的任务
                        oMenu(1, iUser) = o_Template.Name
                        oMenu(2, iUser) = "../Appfunc/main.aspx?repref=" & o_Template.Id
                        iUser = iUser + 1
                    Next
                    Dim oMenuDraw As New ESWeb.inc.Menu()
                    ' The menu is drawn from the filled matrix only after every row has been set.
                    oMenuDraw.ShowTree(Me, oMenu, 0)
                    oMenuDraw = Nothing
                End If
            End If

        End Sub

    End Class
End Namespace

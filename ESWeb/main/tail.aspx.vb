Namespace main
Public Class tail
    Inherits System.Web.UI.Page
    Public mRm As System.Resources.ResourceManager

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '****************************************************
        'Import Protected Code
        '****************************************************
        '
        ' CODEGEN: This call is required by the ASP.NET Web Form Designer.
        '
        InitializeComponent()

        '****************************************************
        'Rem Protected Code
        ' WARNING: Please do not modify the following code
        '****************************************************
        mRm = CType(Application("RM"), System.Resources.ResourceManager)
        ' Later pages rely on this resource manager, so report its absence right away.
        If mRm Is Nothing Then
            errDebug(Me, "-32", "Localized resources were not available.<p>Please contact the administrator.", True)
        End If
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Binding applies the localized text and needs the resource manager, so it is skipped when
        ' that is missing.
        If Not mRm Is Nothing Then Page.DataBind()
    End Sub

    'NOTE: The following procedure is required by the Web Form Designer
    'DO NOT MODIFY IT WITH THE CODE EDITOR. 
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

End Class
End Namespace

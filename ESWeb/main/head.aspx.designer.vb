Option Strict On
Option Explicit On


Namespace main
    
    Partial Public Class head

        '''<summary>
        '''btnLeave control.
        '''</summary>
        '''<remarks>
        '''Auto-generated field.
        '''To modify move field declaration from designer file to code-behind file.
        '''</remarks>
        Protected WithEvents btnLeave As Global.System.Web.UI.WebControls.LinkButton
    End Class
End Namespace

Imports System.Resources

''' <summary>Sets the Application values the pages read: the string resources, page size, colours and accounting day.</summary>
Public Class [Global]
    Inherits System.Web.HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        Application("RM") = New ResourceManager("ESWeb.Strings", GetType([Global]).Assembly)
        Application("pageSize") = 2
        Application("thBgColor") = "LightSteelBlue"
        Application("waBgColor") = "Lavender"
        Application("focusColor") = "Navy"
        Application("txtbgcolor") = "LightYellow"
        Application("AcctDay") = 25
    End Sub
End Class

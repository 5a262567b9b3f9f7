' Builds client-side script blocks and registers them on an ASP.NET page. errDebug reports an
' error number and message either as a popup window that opens showError.aspx or as an alert box,
' and innerScript wraps any script text. Alert text passes through jsEncode so it can sit inside a
' double-quoted JavaScript literal, while the popup URL is URL-encoded instead. errDebug reads its
' labels from a ResourceManager that must already be stored in the page's Application under "RM".
Imports System.Text
Imports System.Web.UI
Imports System
Imports System.Resources
Public Class errWindow
    ''' <summary>
    ''' Only the first call per request registers a script, because the key errClientScript is
    ''' checked first; later errors on the same page are dropped. The popup branch gets the message
    ''' after instead has doubled its double quotes, while the alert branch gets the untouched text.
    ''' </summary>
    Public Shared Sub errDebug(ByRef page As System.Web.UI.Page, ByVal errNumber As String, ByVal errmessage As String, Optional ByVal showType As Boolean = True)
        'page:页面
        'errNumber:错误代码
        'errmessage:错误信息
        'showType:是否用window.open的方式显示
        Dim rm As ResourceManager
        rm = page.Application("RM")
        Dim sb As New StringBuilder
        sb.Append("<script language=javascript>" & ControlChars.CrLf)
        Dim alertMessage As String = errmessage
        errmessage = publicCls.instead(errmessage, 2)
        With sb
            If showType Then
                .Append("window.open(" & Chr(34))
                .Append("HTTP://")
                .Append(page.Request.ServerVariables("SERVER_NAME"))
                .Append("/esWeb/inc/showError.aspx?errMessage=")
                .Append(page.Server.UrlEncode(errmessage))
                .Append("&errNumber=")
                .Append(page.Server.UrlEncode(errNumber))
                .Append(Chr(34) & "," & Chr(34) & "errorPage" & Chr(34) & "," + Chr(34) + "width=400,height=300,resizable=yes" & Chr(34) + ");" & ControlChars.CrLf & "<")
            Else
                '使用alert内置方法将错误信息显示给使用者
                .Append("alert(" & Chr(34))
                .Append(rm.GetString("00066"))
                .Append(jsEncode(errNumber))
                .Append("\n")
                .Append(rm.GetString("00067"))
                .Append(jsEncode(alertMessage))
                .Append("\n" & Chr(34) & ")" & ControlChars.CrLf & "<")
            End If

            .Append("/script>" & ControlChars.CrLf)
        End With
        Dim strScriptClient As String
        strScriptClient = sb.ToString
        sb = Nothing
        If Not (page.IsClientScriptBlockRegistered("errClientScript")) Then
            page.RegisterClientScriptBlock("errClientScript", strScriptClient)
        End If
    End Sub
    ''' <summary>
    ''' Escapes a string for a double-quoted JavaScript literal inside a script block. CRLF is first
    ''' collapsed to LF so a Windows line break yields a single \n. Angle brackets become \x3c and
    ''' \x3e so a message holding a closing script tag cannot end the block. U+2028 and U+2029 are
    ''' escaped because JavaScript treats them as line breaks, and other characters below 32, such
    ''' as tab, become \x09-style escapes. Nothing returns an empty string.
    ''' </summary>
    Private Shared Function jsEncode(ByVal s As String) As String
        If s Is Nothing Then Return ""
        s = Replace(s, vbCrLf, vbLf)
        Dim sb As New StringBuilder(s.Length)
        Dim ch As Char
        For Each ch In s
            Select Case ch
                Case "\"c
                    sb.Append("\\")
                Case Chr(34)
                    sb.Append("\""")
                Case "'"c
                    sb.Append("\'")
                Case Chr(10)
                    sb.Append("\n")
                Case Chr(13)
                    sb.Append("\r")
                Case "<"c
                    sb.Append("\x3c")
                Case ">"c
                    sb.Append("\x3e")
                Case ChrW(&H2028)
                    sb.Append("\u2028")
                Case ChrW(&H2029)
                    sb.Append("\u2029")
                Case Else
                    If AscW(ch) < 32 Then
                        sb.Append("\x" & AscW(ch).ToString("x2"))
                    Else
                        sb.Append(ch)
                    End If
            End Select
        Next
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Wraps scriptContent in a script tag with the given language and an optional defer attribute.
    ''' scriptType 0 registers it as a client script block, which the page writes near the top of
    ''' the form; any other value registers it as a startup script, which is written at the end of
    ''' the form after its controls.
    ''' </summary>
    Public Shared Sub innerScript(ByRef page As System.Web.UI.Page, ByVal scriptContent As String, Optional ByVal scriptName As String = "JavaScript", Optional ByVal ScriptId As String = "showMsgClientScript", Optional ByVal isDefer As Boolean = True, Optional ByVal scriptType As Integer = 0)
        Dim sbMsg As New StringBuilder
        With sbMsg
            If isDefer Then
                .Append("<script language=" & scriptName & " defer>" & Chr(13) & Chr(10))
            Else
                .Append("<script language=" & scriptName & ">" & Chr(13) & Chr(10))
            End If

            .Append(scriptContent)
            .Append(Chr(13) & Chr(10) & "<")
            .Append("/script>" & Chr(13) & Chr(10))
        End With
        Dim strScriptMsg As String
        strScriptMsg = sbMsg.ToString
        sbMsg = Nothing
        If scriptType = 0 Then
            page.RegisterClientScriptBlock(ScriptId, strScriptMsg)
        Else
            page.RegisterStartupScript(ScriptId, strScriptMsg)
        End If

    End Sub
End Class

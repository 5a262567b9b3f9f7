Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Collections.Generic

''' <summary>
''' A small browser for the web tests: it signs in, gets pages and posts their forms back the way
''' ASP.NET expects (hidden fields kept, __EVENTTARGET for link buttons and auto-postback), against
''' the site that start-web.sh serves at http://localhost/esWeb/.
''' </summary>
Public Class WebTestHelper
    Public Const Base As String = "http://localhost/esWeb/"
    Public Cookies As New CookieContainer
    Public Html As String = ""
    Public Url As String = ""

    ''' <summary>Lays a fresh copy of the seed database into the folder the site reads (ES_DATA_DIR).</summary>
    Public Shared Sub ResetData()
        Dim dataDir As String = Environment.GetEnvironmentVariable("ES_DATA_DIR")
        If dataDir Is Nothing OrElse dataDir = "" Then dataDir = Path.Combine(RepoRoot(), "run", "data")
        Directory.CreateDirectory(dataDir)
        For Each f As String In Directory.GetFiles(Path.Combine(RepoRoot(), "stubs", "data"), "*.xml")
            File.Copy(f, Path.Combine(dataDir, Path.GetFileName(f)), True)
        Next
    End Sub

    Public Shared Function RepoRoot() As String
        Dim d As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(d, "ES.slnx"))
            d = Path.GetDirectoryName(d.TrimEnd("/"c))
        Loop
        Return d
    End Function

    ''' <summary>The data folder's copy of a database, as the stand-in keeps it.</summary>
    Public Shared Function Store(Optional ByVal db As String = "ES") As XmlDocument
        Dim doc As New XmlDocument
        Dim dataDir As String = Environment.GetEnvironmentVariable("ES_DATA_DIR")
        If dataDir Is Nothing OrElse dataDir = "" Then dataDir = Path.Combine(RepoRoot(), "run", "data")
        doc.Load(Path.Combine(dataDir, db & ".xml"))
        Return doc
    End Function

    ''' <summary>Form values from name, value pairs.</summary>
    Public Shared Function Values(ByVal ParamArray kv() As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        For i As Integer = 0 To kv.Length - 1 Step 2
            d(kv(i)) = kv(i + 1)
        Next
        Return d
    End Function

    ''' <summary>GETs a path under the site (or an absolute URL) and keeps the page.</summary>
    Public Function GetPage(ByVal pathOrUrl As String) As String
        Return Send(Resolve(pathOrUrl), Nothing)
    End Function

    ''' <summary>
    ''' Posts the current page's form back: every input as the page rendered it, then the given
    ''' values (name, value pairs) over them. submitName names the button clicked, if any;
    ''' eventTarget is the control whose __doPostBack fired (link buttons, auto-postback).
    ''' </summary>
    Public Function Post(ByVal values As IDictionary(Of String, String), Optional ByVal submitName As String = "", Optional ByVal eventTarget As String = "", Optional ByVal eventArgument As String = "") As String
        Dim fields As Dictionary(Of String, String) = FormFields()
        If values IsNot Nothing Then
            For Each kv As KeyValuePair(Of String, String) In values
                fields(kv.Key) = kv.Value
            Next
        End If
        If submitName <> "" AndAlso Not fields.ContainsKey(submitName) Then fields(submitName) = submitName
        fields("__EVENTTARGET") = eventTarget
        fields("__EVENTARGUMENT") = eventArgument
        Dim body As New StringBuilder
        For Each kv As KeyValuePair(Of String, String) In fields
            If body.Length > 0 Then body.Append("&")
            body.Append(Uri.EscapeDataString(kv.Key)).Append("=").Append(Uri.EscapeDataString(kv.Value))
        Next
        Dim action As Match = Regex.Match(Html, "<form[^>]*action=""([^""]*)""", RegexOptions.IgnoreCase)
        Dim target As String = Url
        If action.Success Then target = New Uri(New Uri(Url), WebUtility.HtmlDecode(action.Groups(1).Value)).ToString()
        Return Send(target, body.ToString())
    End Function

    ''' <summary>Posts back as a link button or auto-postback control with that client id would.</summary>
    Public Function PostBack(ByVal eventTarget As String, Optional ByVal eventArgument As String = "", Optional ByVal values As IDictionary(Of String, String) = Nothing) As String
        Return Post(values, "", eventTarget, eventArgument)
    End Function

    ''' <summary>The inputs, selects and text areas of the current page, with their current values.</summary>
    Public Function FormFields() As Dictionary(Of String, String)
        Dim fields As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input\b[^>]*>", RegexOptions.IgnoreCase)
            Dim name As String = Attr(m.Value, "name")
            If name = "" Then Continue For
            Dim type As String = Attr(m.Value, "type").ToLower()
            If type = "submit" OrElse type = "button" OrElse type = "image" Then Continue For
            If (type = "checkbox" OrElse type = "radio") AndAlso Not Regex.IsMatch(m.Value, "\bchecked\b", RegexOptions.IgnoreCase) Then Continue For
            fields(name) = If(type = "checkbox" AndAlso Attr(m.Value, "value") = "", "on", Attr(m.Value, "value"))
        Next
        For Each m As Match In Regex.Matches(Html, "<select\b[^>]*>(.*?)</select>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim name As String = Attr(m.Value.Substring(0, m.Value.IndexOf(">") + 1), "name")
            If name = "" Then Continue For
            Dim opts As MatchCollection = Regex.Matches(m.Groups(1).Value, "<option\b[^>]*>", RegexOptions.IgnoreCase)
            Dim chosen As String = Nothing
            For Each o As Match In opts
                If chosen Is Nothing OrElse Regex.IsMatch(o.Value, "\bselected\b", RegexOptions.IgnoreCase) Then chosen = Attr(o.Value, "value")
            Next
            If chosen IsNot Nothing Then fields(name) = chosen
        Next
        For Each m As Match In Regex.Matches(Html, "<textarea\b([^>]*)>(.*?)</textarea>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim name As String = Attr(m.Groups(1).Value, "name")
            If name <> "" Then fields(name) = WebUtility.HtmlDecode(m.Groups(2).Value.TrimStart(ControlChars.Cr, ControlChars.Lf))
        Next
        Return fields
    End Function

    ''' <summary>Signs in through the sign-in page, as a user would, and follows on to the frames.</summary>
    Public Function SignIn(ByVal userName As String, ByVal password As String) As String
        GetPage("login.aspx")
        Dim values As New Dictionary(Of String, String)
        values("txtUser") = userName
        values("txtPwd") = password
        Return Post(values, "btnLogin")
    End Function

    Private Function Resolve(ByVal pathOrUrl As String) As String
        If pathOrUrl.StartsWith("http") Then Return pathOrUrl
        If Url <> "" AndAlso Not pathOrUrl.StartsWith("/") AndAlso (pathOrUrl.StartsWith("..") OrElse pathOrUrl.StartsWith("./")) Then Return New Uri(New Uri(Url), pathOrUrl).ToString()
        Return Base & pathOrUrl.TrimStart("/"c)
    End Function

    Private Function Send(ByVal target As String, ByVal body As String) As String
        Dim req As HttpWebRequest = CType(WebRequest.Create(target), HttpWebRequest)
        req.CookieContainer = Cookies
        req.AllowAutoRedirect = True
        req.Timeout = 60000
        If body IsNot Nothing Then
            req.Method = "POST"
            req.ContentType = "application/x-www-form-urlencoded"
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
            Using s As Stream = req.GetRequestStream()
                s.Write(bytes, 0, bytes.Length)
            End Using
        End If
        Dim resp As HttpWebResponse
        Try
            resp = CType(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            resp = CType(ex.Response, HttpWebResponse)
        End Try
        Using resp
            Using r As New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                Html = r.ReadToEnd()
            End Using
            Url = resp.ResponseUri.ToString()
        End Using
        Return Html
    End Function

    Public Shared Function Attr(ByVal tag As String, ByVal name As String) As String
        Dim m As Match = Regex.Match(tag, "\b" & name & "\s*=\s*(""([^""]*)""|'([^']*)'|([^\s>]+))", RegexOptions.IgnoreCase)
        If Not m.Success Then Return ""
        Return WebUtility.HtmlDecode(m.Groups(2).Value & m.Groups(3).Value & m.Groups(4).Value)
    End Function
End Class

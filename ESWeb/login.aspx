<%@ Page Inherits="ESWeb.login" AutoEventWireup="false" %>
<html>
<head><title><%# mRm.GetString("00182") %></title></head>
<body>
<form id="Form1" method="post" runat="server">
<table align="center" style="margin-top:120px">
<tr><th colspan="2"><%# mRm.GetString("00182") %></th></tr>
<tr><td><%# mRm.GetString("00183") %></td><td><asp:TextBox id="txtUser" runat="server" /></td></tr>
<tr><td><%# mRm.GetString("00184") %></td><td><asp:TextBox id="txtPwd" runat="server" TextMode="Password" /></td></tr>
<tr><td></td><td><asp:Button id="btnLogin" runat="server" Text='<%# mRm.GetString("00185") %>' /></td></tr>
<tr><td colspan="2"><asp:Label id="lblMsg" runat="server" ForeColor="Red" EnableViewState="False" /></td></tr>
</table>
</form>
</body>
</html>

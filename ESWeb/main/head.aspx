<%@ Page Inherits="ESWeb.main.head" AutoEventWireup="false" %>
<html>
<head><title></title></head>
<body bgcolor="LightSteelBlue">
<form id="Form1" method="post" runat="server" target="_top">
<table width="100%"><tr>
<td><b><%# mRm.GetString("00182") %></b></td>
<td align="right"><asp:LinkButton id="btnLeave" runat="server" Text='<%# mRm.GetString("00187") %>' /></td>
</tr></table>
</form>
</body>
</html>

<%@ Page Inherits="ESWeb.sa.chgPwd" AutoEventWireup="false" %>
<html>
<head><title></title></head>
<body>
<form id="Form1" method="post" runat="server">
<table>
<tr><th colspan="2"><%# mRm.GetString("00188") %></th></tr>
<tr><td><%# mRm.GetString("00189") %></td><td><asp:TextBox id="txtOldPwd" runat="server" TextMode="Password" /></td></tr>
<tr><td><%# mRm.GetString("00190") %></td><td><asp:TextBox id="txtNewPwd" runat="server" TextMode="Password" /></td></tr>
<tr><td><%# mRm.GetString("00191") %></td><td><asp:TextBox id="txtNewPwd1" runat="server" TextMode="Password" /></td></tr>
<tr><td></td><td><asp:Button id="btnOk" runat="server" Text='<%# mRm.GetString("00192") %>' /></td></tr>
</table>
<asp:Label id="lblStatus" runat="server" ForeColor="Red" />
</form>
</body>
</html>

<%@ Page Inherits="ESWeb.inc.showError" AutoEventWireup="false" ValidateRequest="false" %>
<html>
<head><title><%# mRm.GetString("00202") %></title></head>
<body>
<asp:Label id="lblTitle" runat="server" Font-Bold="True" Text='<%# mRm.GetString("00202") %>' /><br>
<asp:Label id="lblDesc" runat="server" /><br><br>
<asp:Label id="Label1" runat="server" Text='<%# mRm.GetString("00066") %>' /><asp:Label id="lblNumber" runat="server" /><br>
<asp:Label id="Label2" runat="server" Text='<%# mRm.GetString("00067") %>' /><asp:Label id="lblError" runat="server" />
</body>
</html>

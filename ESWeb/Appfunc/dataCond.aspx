<%@ Page CodeBehind="dataCond.aspx.vb" AutoEventWireup="false" Inherits="ESWeb.Appfunc.dataCond" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.0 Transitional//EN">
<HTML>
	<HEAD>
		<title></title>
		<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
	</HEAD>
	<body>
		<form id="Form1" method="post" runat="server">
			<asp:Table id="tCond" runat="server" BorderWidth="1" CellPadding="2" GridLines="Both"></asp:Table>
			<asp:ValidationSummary id="ValidationSummary1" runat="server"></asp:ValidationSummary>
			<asp:LinkButton id="btnQry" runat="server"></asp:LinkButton>&nbsp;
			<asp:LinkButton id="btnBack" runat="server" CausesValidation="False"></asp:LinkButton>
		</form>
	</body>
</HTML>

<%@ Page CodeBehind="rcHead.aspx.vb" AutoEventWireup="false" Inherits="ESWeb.Appfunc.rcHead" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.0 Transitional//EN">
<HTML>
	<HEAD>
		<title></title>
		<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
	</HEAD>
	<script language="javascript">
	function clkMenu(n) {
		document.getElementById("txtCurMenu").value = n;
	}
	function showMenu() {
		var n = document.getElementById("txtCurMenu").value;
		document.getElementById("Sheet1").style.fontWeight = (n == "4") ? "normal" : "bold";
		document.getElementById("Sheet2").style.fontWeight = (n == "4") ? "bold" : "normal";
	}
	</script>
	<body onload="showMenu();">
		<form id="Form1" method="post" runat="server">
			<asp:LinkButton id="Sheet1" runat="server"></asp:LinkButton>|<asp:LinkButton id="Sheet2" runat="server"></asp:LinkButton>
			<INPUT id="txtCurMenu" type="hidden" runat="server">
		</form>
	</body>
</HTML>

<%@ Page CodeBehind="rptCond.aspx.vb" AutoEventWireup="false" Inherits="ESWeb.Appfunc.rptCond" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.0 Transitional//EN">
<HTML>
	<HEAD>
		<title><%# mRm.GetString("00260") %></title>
		<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
	</HEAD>
	<body>
		<form id="Form1" method="post" runat="server">
			<asp:Table id="tCond" runat="server" BorderWidth="1" CellPadding="2" GridLines="Both">
				<asp:TableRow>
					<asp:TableCell><%# mRm.GetString("00261") %></asp:TableCell>
					<asp:TableCell><asp:TextBox id="txtrepName" runat="server"></asp:TextBox><INPUT id="hidRepName" type="hidden" runat="server" value="repName.1"></asp:TableCell>
				</asp:TableRow>
				<asp:TableRow>
					<asp:TableCell><%# mRm.GetString("00104") %></asp:TableCell>
					<asp:TableCell><asp:DropDownList id="cbofillDept" runat="server"></asp:DropDownList><INPUT id="hidFillDept" type="hidden" runat="server" value="fillDept.2"></asp:TableCell>
				</asp:TableRow>
				<asp:TableRow>
					<asp:TableCell><%# mRm.GetString("00103") %></asp:TableCell>
					<asp:TableCell><asp:DropDownList id="cbofiller" runat="server"></asp:DropDownList><INPUT id="hidFiller" type="hidden" runat="server" value="filler.2"></asp:TableCell>
				</asp:TableRow>
				<asp:TableRow>
					<asp:TableCell><%# mRm.GetString("00105") %></asp:TableCell>
					<asp:TableCell><asp:TextBox id="txtfillTime1" runat="server"></asp:TextBox><%# mRm.GetString("00040") %><asp:TextBox id="txtfillTime2" runat="server"></asp:TextBox><INPUT id="hidFillTime" type="hidden" runat="server" value="fillTime.3.start.end"></asp:TableCell>
				</asp:TableRow>
				<asp:TableRow>
					<asp:TableCell><%# mRm.GetString("00262") %></asp:TableCell>
					<asp:TableCell><asp:TextBox id="txtkeywords" runat="server"></asp:TextBox><INPUT id="hidKeywords" type="hidden" runat="server" value="keywords.1"></asp:TableCell>
				</asp:TableRow>
			</asp:Table>
			<asp:LinkButton id="btnQry" runat="server" Text='<%# mRm.GetString("00071") %>'></asp:LinkButton>&nbsp;
			<asp:LinkButton id="btnBack" runat="server" Text='<%# mRm.GetString("00072") %>'></asp:LinkButton>
		</form>
	</body>
</HTML>

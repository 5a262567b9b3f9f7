<%@ Page CodeBehind="log.aspx.vb" AutoEventWireup="false" Inherits="ESWeb.Appfunc.log" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.0 Transitional//EN">
<HTML>
	<HEAD>
		<title><%# mRm.GetString("00263") %></title>
		<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
	</HEAD>
	<body>
		<form id="Form1" method="post" runat="server">
			<asp:Panel id="panelMain" runat="server">
				<asp:DataGrid id="dbGrid1" runat="server" AutoGenerateColumns="False" AllowSorting="True" Width="100%" CellPadding="2">
					<Columns>
						<asp:BoundColumn DataField="time" SortExpression="time" DataFormatString="{0:yyyy-MM-dd HH:mm:ss}"></asp:BoundColumn>
						<asp:BoundColumn DataField="operator" SortExpression="operator"></asp:BoundColumn>
						<asp:BoundColumn DataField="desc" SortExpression="desc"></asp:BoundColumn>
						<asp:BoundColumn DataField="template" SortExpression="template"></asp:BoundColumn>
					</Columns>
				</asp:DataGrid>
			</asp:Panel>
			<P>
				<%# mRm.GetString("00197") %><asp:Label id="lblRecordNum" runat="server"></asp:Label><%# mRm.GetString("00198") %>&nbsp;
				<asp:LinkButton id="btnFirst" runat="server" CommandArgument="first" OnCommand="PageChange" Text='<%# mRm.GetString("00193") %>'></asp:LinkButton><asp:Label id="lblFirst" runat="server" Text='<%# mRm.GetString("00193") %>'></asp:Label>
				<asp:LinkButton id="btnPre" runat="server" CommandArgument="pre" OnCommand="PageChange" Text='<%# mRm.GetString("00194") %>'></asp:LinkButton><asp:Label id="lblPre" runat="server" Text='<%# mRm.GetString("00194") %>'></asp:Label>
				<asp:LinkButton id="btnNext" runat="server" CommandArgument="next" OnCommand="PageChange" Text='<%# mRm.GetString("00195") %>'></asp:LinkButton><asp:Label id="lblNext" runat="server" Text='<%# mRm.GetString("00195") %>'></asp:Label>
				<asp:LinkButton id="btnLast" runat="server" CommandArgument="last" OnCommand="PageChange" Text='<%# mRm.GetString("00196") %>'></asp:LinkButton><asp:Label id="lblLast" runat="server" Text='<%# mRm.GetString("00196") %>'></asp:Label>
				&nbsp;<%# mRm.GetString("00199") %><asp:Label id="lblCurPage" runat="server"></asp:Label>/<asp:Label id="lblPageNum" runat="server"></asp:Label><%# mRm.GetString("00200") %>
				&nbsp;<%# mRm.GetString("00201") %><asp:TextBox id="txtCurPage" runat="server" Columns="3"></asp:TextBox><%# mRm.GetString("00200") %>
				<asp:Button id="btnGo" runat="server" Text='<%# mRm.GetString("00192") %>'></asp:Button>
			</P>
			<INPUT id="txtSortField" type="hidden" runat="server">
		</form>
	</body>
</HTML>

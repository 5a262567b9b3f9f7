<%@ Page CodeBehind="haveDone.aspx.vb" AutoEventWireup="false" Inherits="ESWeb.Appfunc.haveDone" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.0 Transitional//EN">
<HTML>
	<HEAD>
		<title><%# mRm.GetString("00002") %></title>
		<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
	</HEAD>
	<body>
		<form id="Form1" method="post" runat="server">
			<asp:Label id="lblTitle" runat="server" Font-Bold="True" Text='<%# mRm.GetString("00002") %>'></asp:Label>
			<asp:DataGrid id="dbGrid" runat="server" AutoGenerateColumns="False" AllowSorting="True" Width="100%" CellPadding="2">
				<Columns>
					<asp:TemplateColumn Visible="False">
						<ItemTemplate><asp:Label id="lblWiId" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "id") %>'></asp:Label></ItemTemplate>
					</asp:TemplateColumn>
					<asp:TemplateColumn Visible="False">
						<ItemTemplate><asp:Label id="lblRcId" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "rcId") %>'></asp:Label></ItemTemplate>
					</asp:TemplateColumn>
					<asp:TemplateColumn Visible="False">
						<ItemTemplate><asp:Label id="lblRepref" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "repref") %>'></asp:Label></ItemTemplate>
					</asp:TemplateColumn>
					<asp:ButtonColumn CommandName="open"></asp:ButtonColumn>
					<asp:ButtonColumn CommandName="undo"></asp:ButtonColumn>
					<asp:ButtonColumn CommandName="redo"></asp:ButtonColumn>
					<asp:BoundColumn DataField="taskName" SortExpression="taskName"></asp:BoundColumn>
					<asp:BoundColumn DataField="sendBy" SortExpression="sendBy"></asp:BoundColumn>
					<asp:BoundColumn DataField="sendTime" SortExpression="sendTime"></asp:BoundColumn>
					<asp:BoundColumn DataField="completeTime" SortExpression="completeTime"></asp:BoundColumn>
					<asp:BoundColumn DataField="description" SortExpression="description"></asp:BoundColumn>
				</Columns>
			</asp:DataGrid>
			<%# mRm.GetString("00197") %> <asp:Label id="lblRecordNum" runat="server" /> <%# mRm.GetString("00198") %>
			<asp:LinkButton id="btnFirst" runat="server" CommandArgument="first" OnCommand="PageChange" Text='<%# mRm.GetString("00193") %>' /><asp:Label id="lblFirst" runat="server" Text='<%# mRm.GetString("00193") %>' />
			<asp:LinkButton id="btnPre" runat="server" CommandArgument="pre" OnCommand="PageChange" Text='<%# mRm.GetString("00194") %>' /><asp:Label id="lblPre" runat="server" Text='<%# mRm.GetString("00194") %>' />
			<asp:LinkButton id="btnNext" runat="server" CommandArgument="next" OnCommand="PageChange" Text='<%# mRm.GetString("00195") %>' /><asp:Label id="lblNext" runat="server" Text='<%# mRm.GetString("00195") %>' />
			<asp:LinkButton id="btnLast" runat="server" CommandArgument="last" OnCommand="PageChange" Text='<%# mRm.GetString("00196") %>' /><asp:Label id="lblLast" runat="server" Text='<%# mRm.GetString("00196") %>' />
			<%# mRm.GetString("00199") %> <asp:Label id="lblCurPage" runat="server" />/<asp:Label id="lblPageNum" runat="server" /> <%# mRm.GetString("00200") %>
			<asp:TextBox id="txtCurPage" runat="server" Columns="3" /><asp:Button id="btnGo" runat="server" Text='<%# mRm.GetString("00201") %>' />
			<INPUT id="txtSortField" type="hidden" runat="server">
		</form>
	</body>
</HTML>

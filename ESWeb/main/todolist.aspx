<%@ Page Inherits="ESWeb.main.todolist" AutoEventWireup="false" %>
<html>
<head><title></title></head>
<body>
<form id="Form1" method="post" runat="server">
<asp:Label id="lblTitle" runat="server" Font-Bold="True" Text='<%# mRm.GetString("00009") %>' />
<input type="hidden" id="txtSortField" runat="server" />
<asp:DataGrid id="dbGrid" runat="server" AutoGenerateColumns="False" AllowSorting="True" Width="100%">
<Columns>
<asp:HyperLinkColumn DataNavigateUrlField="para" DataNavigateUrlFormatString="../Appfunc/main.aspx?{0}" />
<asp:BoundColumn DataField="taskName" SortExpression="taskName" />
<asp:BoundColumn DataField="description" SortExpression="description" />
<asp:BoundColumn DataField="sendBy" SortExpression="sendBy" />
<asp:BoundColumn DataField="sendTime" SortExpression="sendTime" />
<asp:BoundColumn DataField="deadline" SortExpression="deadline" />
</Columns>
</asp:DataGrid>
<%# mRm.GetString("00197") %> <asp:Label id="lblRecordNum" runat="server" /> <%# mRm.GetString("00198") %>
<asp:LinkButton id="btnFirst" runat="server" CommandArgument="first" OnCommand="PageChange" Text='<%# mRm.GetString("00193") %>' /><asp:Label id="lblFirst" runat="server" Text='<%# mRm.GetString("00193") %>' />
<asp:LinkButton id="btnPre" runat="server" CommandArgument="pre" OnCommand="PageChange" Text='<%# mRm.GetString("00194") %>' /><asp:Label id="lblPre" runat="server" Text='<%# mRm.GetString("00194") %>' />
<asp:LinkButton id="btnNext" runat="server" CommandArgument="next" OnCommand="PageChange" Text='<%# mRm.GetString("00195") %>' /><asp:Label id="lblNext" runat="server" Text='<%# mRm.GetString("00195") %>' />
<asp:LinkButton id="btnLast" runat="server" CommandArgument="last" OnCommand="PageChange" Text='<%# mRm.GetString("00196") %>' /><asp:Label id="lblLast" runat="server" Text='<%# mRm.GetString("00196") %>' />
<%# mRm.GetString("00199") %> <asp:Label id="lblCurPage" runat="server" />/<asp:Label id="lblPageNum" runat="server" /> <%# mRm.GetString("00200") %>
<asp:TextBox id="txtCurPage" runat="server" Columns="3" /><asp:Button id="btnGo" runat="server" Text='<%# mRm.GetString("00201") %>' />
</form>
</body>
</html>

<%@ Page Inherits="ESWeb.Appfunc.main" AutoEventWireup="false" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.0 Transitional//EN">
<html>
<head>
<title>报表</title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<style type="text/css">
body, td, input, select, textarea { font-size: 9pt; }
.LeftNavSel { background-color: #6A8CCB; color: #FFFFFF; font-weight: bold; cursor: hand; }
.LeftNavOff { background-color: #E6ECF8; cursor: hand; }
.LeftNavUp { background-color: #B0C4EC; cursor: hand; }
.btnOff { padding: 2px 6px; }
.btnUp { padding: 2px 6px; background-color: #B0C4EC; }
.td0000 { border: 1px solid #C0C0C0; }
.td1111 { border-bottom: 1px dashed #808080; }
.chart caption { font-weight: bold; text-align: left; }
</style>
<script language="javascript">
// Shows the sheet of that number and marks its tab.
function clkSheet(no) {
	var i, p, cells = document.getElementById("trSheets").cells;
	for (i = 0; (p = document.getElementById("Panel" + i)) != null; i++) {
		p.style.display = (i == no) ? "block" : "none";
		if (cells.length > 2 * i) cells[2 * i].className = (i == no) ? "LeftNavSel" : "LeftNavOff";
	}
	document.getElementById("txtCurSheet").value = no;
}
// The mouse leaves a tab: it goes back to selected or not.
function mouseOut(no) {
	var c = document.getElementById("trSheets").cells[2 * no];
	if (c) c.className = (no == document.getElementById("txtCurSheet").value) ? "LeftNavSel" : "LeftNavOff";
}
// Picks a value from the named tree; gives the old value back when the popup is cancelled.
function popUp(treeName, value) {
	var a = window.showModalDialog("popupTree.aspx?treename=" + encodeURIComponent(treeName) + "&value=" + encodeURIComponent(value),
		value, "dialogWidth:320px;dialogHeight:440px;status:no;help:no");
	return (a == null) ? value : a;
}
function msover() { window.event.srcElement.style.cursor = "hand"; }
function msout() { window.event.srcElement.style.cursor = "default"; }
// The query frame of this template.
function qryFrame(a) {
	var m = /[?&]repref=([^&]*)/i.exec(location.search);
	a.href = "rcFrame.aspx?repref=" + (m ? m[1] : "");
}
</script>
<script language="vbscript">
' A cell's value as the calculator takes it: no separators, 0 when blank, a negative in brackets.
function isNeg(v)
	dim s
	s = replace(trim(v), ",", "")
	if s = "" then s = "0"
	if left(s, 1) = "-" then s = "(" & s & ")"
	isNeg = s
end function
' The calculator's result without the double quotes of a string.
function clearDblMarks(v)
	dim s
	s = cstr(v)
	if len(s) >= 2 and left(s, 1) = """" and right(s, 1) = """" then s = mid(s, 2, len(s) - 2)
	clearDblMarks = s
end function
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<input type="hidden" id="txtCurSheet" runat="server">
<input type="hidden" id="txtQryType" runat="server" value="0">
<input type="hidden" id="hidNotOut" runat="server" value="0">
<asp:Panel id="divFew" runat="server">
<table cellspacing="2" cellpadding="0"><tr>
<td id="tdSave" runat="server" class="btnOff" onmouseover="this.className='btnUp'" onmouseout="this.className='btnOff'"><asp:LinkButton id="btnSave" runat="server" /></td>
<td class="btnOff"><asp:LinkButton id="btnAppFormula" runat="server">计算</asp:LinkButton></td>
<td class="btnOff"><asp:LinkButton id="btnPrint" runat="server" OnClientClick="window.print();return false;">打印</asp:LinkButton></td>
<td class="btnOff"><asp:LinkButton id="btnLeave" runat="server">离开</asp:LinkButton></td>
<td class="btnOff"><a id="aSelect" runat="server" href="rcFrame.aspx" onclick="qryFrame(this)">查询</a></td>
</tr></table>
</asp:Panel>
<asp:Panel id="divMany" runat="server">
<asp:Panel id="PanelFomu" runat="server">
<asp:DataGrid id="GridFomu" runat="server" />
<asp:TextBox id="txtBook" runat="server" Visible="false" />
<asp:TextBox id="txtFs" runat="server" Visible="false" />
<asp:TextBox id="txtCharts" runat="server" Visible="false" />
</asp:Panel>
</asp:Panel>
<asp:Label id="lblErrDesc" runat="server" ForeColor="Red" Visible="false" />
<table cellspacing="0" cellpadding="2"><tr id="trSheets" runat="server"></tr></table>
<asp:Panel id="PanelMain" runat="server" />
</form>
</body>
</html>

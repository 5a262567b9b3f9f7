<%@ Page Inherits="ESWeb.Appfunc.popupTree" AutoEventWireup="false" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.0 Transitional//EN">
<html>
<head>
<title><%# System.Web.HttpUtility.HtmlEncode(Request.QueryString.Get("treename")) %></title>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<script language="javascript">
// Hands the picked value back to the page that opened the popup.
function doOK() {
	window.returnValue = document.getElementById("txtValue").value;
	window.close();
}
// Closes the popup with the value it was opened with.
function doCancel() {
	window.returnValue = document.getElementById("txtOldValue").value;
	window.close();
}
</script>
<script language="vbscript">
sub TreeView1_NodeClick(ByVal node)
	document.all("txtValue").value = node.Text
end sub
sub TreeView1_DblClick()
	call doOK()
end sub
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<object id="TreeView1" classid="clsid:C74190B6-8589-11D1-B16A-00C0F0283628" style="width:100%;height:340px">
<param name="Style" value="7">
<param name="LineStyle" value="1">
</object>
<br>
<input type="text" id="txtValue" runat="server" readonly="readonly" style="width:100%">
<input type="hidden" id="txtOldValue" runat="server">
<br>
<input type="button" value='<%# mRm.GetString("00192") %>' onclick="doOK()">
<input type="button" value='<%# mRm.GetString("00072") %>' onclick="doCancel()">
</form>
</body>
</html>

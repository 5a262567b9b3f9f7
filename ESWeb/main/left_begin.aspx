<%@ Page Inherits="ESWeb.main.left_begin" AutoEventWireup="false" %>
<html>
<head><title></title>
<script language="javascript">
function turnit(n) {
  var c = document.getElementById("Content" + n);
  c.style.display = c.style.display == "none" ? "" : "none";
}
</script>
</head>
<body><form id="Form1" method="post" runat="server"></form></body>
</html>

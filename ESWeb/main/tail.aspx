<%@ Page Inherits="ESWeb.main.tail" AutoEventWireup="false" %>
<html>
<head><title></title></head>
<body bgcolor="LightSteelBlue" style="margin:2px"><center><%# mRm.GetString("00182") %></center></body>
</html>

<%@ Page %>
<html>
<head><title></title></head>
<body>
<table border="0">
<tr><td>系统管理</td></tr>
<tr><td><a href="../sa/chgPwd.aspx" target="main">修改密码</a></td></tr>
<tr><td><a href="../Appfunc/log.aspx?type=1" target="main">今天的日志</a></td></tr>
<tr><td><a href="../Appfunc/log.aspx?type=2" target="main">昨天的日志</a></td></tr>
<tr><td><a href="../Appfunc/log.aspx?type=3" target="main">本周的日志</a></td></tr>
<tr><td><a href="../Appfunc/log.aspx?type=4" target="main">本月的日志</a></td></tr>
</table>
</body>
</html>

<%@ Page Inherits="ESWeb.main.Frameset" AutoEventWireup="false" %>
<html>
<head><title><%# mRm.GetString("00182") %></title></head>
<frameset rows="40,*,24" border="0">
  <frame name="head" src="head.aspx" scrolling="no" noresize>
  <frameset cols="180,*">
    <frame name="left" src="left_begin.aspx">
    <frame name="main" src="todolist.aspx">
  </frameset>
  <frame name="tail" src="tail.aspx" scrolling="no" noresize>
</frameset>
</html>

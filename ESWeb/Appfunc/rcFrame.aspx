<%@ Page CodeBehind="rcFrame.aspx.vb" AutoEventWireup="false" Inherits="ESWeb.Appfunc.rcFrame" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.0 Transitional//EN">
<HTML>
	<HEAD>
		<title><%# mRm.GetString("00071") %></title>
		<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
	</HEAD>
	<frameset rows="30,*" frameborder="0" border="0">
		<frame name="rcHead" src="rcHead.aspx" scrolling="no" noresize>
		<frame name="rcmain" src="about:blank">
	</frameset>
</HTML>

<%@ Page Language="vb" AutoEventWireup="false" Inherits="ObvoTor.Forum.Web.Admin_Index" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Frameset//EN">
<html>
<head>
<title>BBS论坛-管理页面</title>
</head>
<frameset cols="180,*" frameborder="1" border="1">
	<frame name="left" src="Admin_Left.aspx" scrolling="auto">
	<frame name="main" src="Admin_ServerInfo.aspx" scrolling="auto">
	<noframes>
	<body>
	<a href="Admin_Left.aspx">管理菜单</a>
	</body>
	</noframes>
</frameset>
</html>

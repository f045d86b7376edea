<%@ Page Language="vb" AutoEventWireup="false" Inherits="ObvoTor.Forum.Web.Admin_Left" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.0 Transitional//EN">
<html>
<head>
<title>管理菜单</title>
<link href="Images/style.css" rel="stylesheet" type="text/css">
</head>
<body>
<table width="100%" border="0" cellspacing="1" cellpadding="3" class="tableBorder">
	<tr><th align="left">系统设置</th></tr>
	<tr><td class="Forumrow"><a href="Admin_ServerInfo.aspx" target="main">服务器信息</a></td></tr>
	<tr><td class="Forumrow"><a href="Admin_SysConfig.aspx" target="main">论坛基本设置</a></td></tr>
	<tr><td class="Forumrow"><a href="Admin_SystemLog.aspx?LogType=2" target="main">后台管理日志</a></td></tr>
	<tr><td class="Forumrow"><a href="Admin_SystemLog.aspx?LogType=1" target="main">论坛操作日志</a></td></tr>
</table>
<br>
<table width="100%" border="0" cellspacing="1" cellpadding="3" class="tableBorder">
	<tr><th align="left">论坛管理</th></tr>
	<tr><td class="Forumrow"><a href="Admin_Board.aspx" target="main">论坛版块管理</a></td></tr>
	<tr><td class="Forumrow"><a href="Admin_BoardAdd.aspx" target="main">添加论坛版块</a></td></tr>
	<tr><td class="Forumrow"><a href="Admin_BoardClassSetting.aspx" target="main">版块用户权限</a></td></tr>
	<tr><td class="Forumrow"><a href="Admin_Link.aspx" target="main">友情链接管理</a></td></tr>
	<tr><td class="Forumrow"><a href="Admin_Link.aspx?Action=Add" target="main">添加友情链接</a></td></tr>
</table>
<br>
<table width="100%" border="0" cellspacing="1" cellpadding="3" class="tableBorder">
	<tr><th align="left">用户管理</th></tr>
	<tr><td class="Forumrow"><a href="Admin_UserClass.aspx" target="main">用户组管理</a></td></tr>
	<tr><td class="Forumrow"><a href="Admin_UserGrade.aspx" target="main">用户等级管理</a></td></tr>
	<tr><td class="Forumrow"><a href="Admin_UserGrade.aspx?Action=Add" target="main">添加用户等级</a></td></tr>
	<tr><td class="Forumrow">
		<form method="get" action="Admin_UserEdit.aspx" target="main" style="margin:0">
		编辑用户，用户ID：<input type="text" name="UserID" size="6"> <input type="submit" value="编辑">
		</form>
	</td></tr>
	<tr><td class="Forumrow"><a href="Admin_SendMessage.aspx" target="main">短信管理</a></td></tr>
</table>
<br>
<table width="100%" border="0" cellspacing="1" cellpadding="3" class="tableBorder">
	<tr><th align="left">数据与模板</th></tr>
	<tr><td class="Forumrow"><a href="Admin_Database.aspx?Action=CompressData" target="main">压缩数据库</a></td></tr>
	<tr><td class="Forumrow"><a href="Admin_Database.aspx?Action=BackupData" target="main">备份数据库</a></td></tr>
	<tr><td class="Forumrow"><a href="Admin_Template.aspx" target="main">模板管理</a></td></tr>
</table>
</body>
</html>

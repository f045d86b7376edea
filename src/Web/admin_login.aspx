<%@ Page Language="vb" AutoEventWireup="false" Inherits="ObvoTor.Forum.Web.admin_login" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.0 Transitional//EN">
<html>
<head>
<title>BBS论坛-管理员登录</title>
<link href="Images/style.css" rel="stylesheet" type="text/css">
</head>
<body>
<br><br>
<form id="Form1" method="post" runat="server">
<table width="360" border="0" cellspacing="1" cellpadding="3" align="center" class="tableBorder">
	<tr><th colspan="2">管理员登录</th></tr>
	<tr>
		<td width="30%" class="Forumrow" align="right">用户名：</td>
		<td width="70%" class="Forumrow"><input type="text" id="AdminName" runat="server" size="20" maxlength="50"></td>
	</tr>
	<tr>
		<td class="Forumrow" align="right">密　码：</td>
		<td class="Forumrow"><input type="password" id="Password" runat="server" size="20"></td>
	</tr>
	<tr>
		<td class="forumRowHighlight" colspan="2" align="center">
			<input type="submit" id="Submit1" runat="server" value="登录">
			<br><asp:Label id="ErrMsg" runat="server" ForeColor="Red"></asp:Label>
		</td>
	</tr>
</table>
</form>
</body>
</html>

<%@ Page Language="vb" AutoEventWireup="false" Inherits="ObvoTor.Forum.Web.Admin_Link" %>
<body>
<%= LinkInfoHTML %>
<form id="Form1" method="post" runat="server">
<table width="95%" border="0" cellspacing="1" cellpadding="3" align="center" class="tableBorder">
	<tr><th colspan="2" align="left">&nbsp;添加友情链接</th></tr>
	<tr>
		<td width="30%" class="Forumrow"><b>名称</b></td>
		<td width="70%" class="Forumrow"><input type="text" id="LinkName" runat="server" size="40"></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>URL</b></td>
		<td class="Forumrow"><input type="text" id="LinkURL" runat="server" size="40" value="http://"></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>LOGO地址</b></td>
		<td class="Forumrow"><input type="text" id="Logo" runat="server" size="40"></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>简介</b></td>
		<td class="Forumrow"><input type="text" id="Introduce" runat="server" size="60"></td>
	</tr>
	<tr>
		<td class="forumRowHighlight" colspan="2" align="center"><input type="submit" id="Submit1" runat="server" value="添加"></td>
	</tr>
</table>
</form>
</body>
</html>

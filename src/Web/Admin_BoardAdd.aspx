<%@ Page Language="vb" AutoEventWireup="false" Inherits="ObvoTor.Forum.Web.Admin_BoardAdd" %>
<body>
<form id="Form1" method="post" runat="server">
<table width="95%" border="0" cellspacing="1" cellpadding="3" align="center" class="tableBorder">
	<tr><th colspan="2" align="left">&nbsp;添加论坛</th></tr>
	<tr>
		<td width="30%" class="Forumrow"><b>所属分类</b></td>
		<td width="70%" class="Forumrow"><asp:DropDownList id="ParentID" runat="server"></asp:DropDownList></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>论坛名称</b></td>
		<td class="Forumrow">
			<input type="text" id="BoardName" runat="server" size="40">
			<asp:RequiredFieldValidator id="Requiredfieldvalidator1" runat="server" ControlToValidate="BoardName" Display="Dynamic" ErrorMessage="请输入论坛名称"></asp:RequiredFieldValidator>
		</td>
	</tr>
	<tr>
		<td class="Forumrow"><b>论坛说明</b></td>
		<td class="Forumrow">
			<textarea id="Introduce" runat="server" cols="50" rows="4"></textarea>
			<asp:RequiredFieldValidator id="Requiredfieldvalidator2" runat="server" ControlToValidate="Introduce" Display="Dynamic" ErrorMessage="请输入论坛说明"></asp:RequiredFieldValidator>
		</td>
	</tr>
	<tr>
		<td class="Forumrow"><b>版主</b><br>多个版主用英文逗号分开</td>
		<td class="Forumrow"><input type="text" id="Manager" runat="server" size="40"></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>论坛图片</b></td>
		<td class="Forumrow"><input type="text" id="BoardImg" runat="server" size="40"></td>
	</tr>
	<tr>
		<td class="forumRowHighlight" colspan="2" align="center"><input type="submit" id="Button1" runat="server" value="添加论坛"></td>
	</tr>
</table>
</form>
</body>
</html>

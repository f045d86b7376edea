<%@ Page Language="vb" AutoEventWireup="false" Inherits="ObvoTor.Forum.Web.Admin_SysConfig" %>
<body>
<form id="Form1" method="post" runat="server">
<table width="95%" border="0" cellspacing="1" cellpadding="3" align="center" class="tableBorder">
	<tr><th colspan="2" align="left">&nbsp;论坛基本设置</th></tr>
	<tr>
		<td width="30%" class="Forumrow"><b>论坛名称</b></td>
		<td width="70%" class="Forumrow">
			<input type="text" id="BBSName" runat="server" size="40">
			<asp:RequiredFieldValidator id="Requiredfieldvalidator1" runat="server" ControlToValidate="BBSName" Display="Dynamic" ErrorMessage="请输入论坛名称"></asp:RequiredFieldValidator>
		</td>
	</tr>
	<tr>
		<td class="Forumrow"><b>论坛LOGO地址</b></td>
		<td class="Forumrow"><input type="text" id="BBSLogo" runat="server" size="40"></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>版权信息</b></td>
		<td class="Forumrow"><input type="text" id="Copyright" runat="server" size="40"></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>论坛状态</b></td>
		<td class="Forumrow">
			<input type="radio" id="Radio2" name="IsOpen" runat="server">开放
			<input type="radio" id="Radio1" name="IsOpen" runat="server">关闭
		</td>
	</tr>
	<tr>
		<td class="Forumrow"><b>过滤字词</b><br>多个字词用 | 分开</td>
		<td class="Forumrow"><input type="text" id="BadWords" runat="server" size="60"></td>
	</tr>
	<tr>
		<td class="forumRowHighlight" colspan="2" align="center"><input type="submit" id="Submit1" runat="server" value="保存设置"></td>
	</tr>
</table>
</form>
</body>
</html>

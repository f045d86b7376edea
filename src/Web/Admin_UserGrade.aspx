<%@ Page Language="vb" AutoEventWireup="false" Inherits="ObvoTor.Forum.Web.Admin_UserGrade" %>
<body>
<% If Request("Action") = "Add" Then %>
<form id="Form1" method="post" runat="server">
<table width="95%" border="0" cellspacing="1" cellpadding="3" align="center" class="tableBorder">
	<tr><th colspan="2" align="left">&nbsp;添加用户等级</th></tr>
	<tr>
		<td width="30%" class="Forumrow"><b>等级名称</b></td>
		<td width="70%" class="Forumrow">
			<input type="text" id="GradeName" runat="server" size="30">
			<asp:RequiredFieldValidator id="Requiredfieldvalidator1" runat="server" ControlToValidate="GradeName" Display="Dynamic" ErrorMessage="请输入等级名称"></asp:RequiredFieldValidator>
		</td>
	</tr>
	<tr>
		<td class="Forumrow"><b>等级序号</b></td>
		<td class="Forumrow">
			<input type="text" id="GradeNum" runat="server" size="6">
			<asp:RequiredFieldValidator id="Requiredfieldvalidator2" runat="server" ControlToValidate="GradeNum" Display="Dynamic" ErrorMessage="请输入等级序号"></asp:RequiredFieldValidator>
		</td>
	</tr>
	<tr>
		<td class="Forumrow"><b>等级图片</b></td>
		<td class="Forumrow">
			<input type="text" id="GradePic" runat="server" size="30">
			<asp:RequiredFieldValidator id="Requiredfieldvalidator3" runat="server" ControlToValidate="GradePic" Display="Dynamic" ErrorMessage="请输入等级图片"></asp:RequiredFieldValidator>
		</td>
	</tr>
	<tr>
		<td class="Forumrow"><b>最少发贴数</b></td>
		<td class="Forumrow">
			<input type="text" id="UserMinPostNum" runat="server" size="8">
			<asp:RequiredFieldValidator id="Requiredfieldvalidator4" runat="server" ControlToValidate="UserMinPostNum" Display="Dynamic" ErrorMessage="请输入最少发贴数"></asp:RequiredFieldValidator>
		</td>
	</tr>
	<tr>
		<td class="Forumrow"><b>所属用户组</b></td>
		<td class="Forumrow"><asp:DropDownList id="ClassID" runat="server"></asp:DropDownList></td>
	</tr>
	<tr>
		<td class="forumRowHighlight" colspan="2" align="center"><input type="submit" id="Submit1" runat="server" value="添加等级"></td>
	</tr>
</table>
</form>
<% Else %>
<%= UserGradeInfo() %>
<div align="center"><a href="Admin_UserGrade.aspx?Action=Add">添加用户等级</a></div>
<% End If %>
</body>
</html>

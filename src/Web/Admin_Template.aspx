<%@ Page Language="vb" AutoEventWireup="false" Inherits="ObvoTor.Forum.Admin.Admin_Template" %>
<body>
<form id="Form1" method="post" runat="server">
<asp:Repeater id="TemplateInfo" runat="server">
	<HeaderTemplate>
<table width="95%" border="0" cellspacing="1" cellpadding="3" align="center" class="tableBorder">
	<tr>
		<th width="10%">ID</th>
		<th align="left">&nbsp;模板名称</th>
		<th width="15%">默认模板</th>
		<th width="25%">操作</th>
	</tr>
	</HeaderTemplate>
	<ItemTemplate>
	<tr>
		<td class="Forumrow" align="center"><%# DataBinder.Eval(Container.DataItem, "ID") %></td>
		<td class="Forumrow">&nbsp;<asp:Label id="TemplateName" runat="server"></asp:Label></td>
		<td class="Forumrow" align="center"><asp:Label id="DefaultUse" runat="server"></asp:Label></td>
		<td class="Forumrow" align="center">
			<asp:HyperLink id="EditLink" runat="server">编辑</asp:HyperLink> |
			<asp:HyperLink id="DelLink" runat="server">删除</asp:HyperLink>
		</td>
	</tr>
	</ItemTemplate>
	<FooterTemplate>
</table>
	</FooterTemplate>
</asp:Repeater>
<br>
<table width="95%" border="0" cellspacing="1" cellpadding="3" align="center" class="tableBorder">
	<tr><th colspan="2" align="left">&nbsp;模板操作</th></tr>
	<tr>
		<td width="25%" class="Forumrow"><b>新建模板</b></td>
		<td width="75%" class="Forumrow">
			模板名称：<input type="text" id="New_TemplateName" runat="server" size="20">
			<input type="hidden" id="New_DefID" runat="server">
			<input type="submit" id="Submit1" runat="server" value="新建">
			（复制当前默认模板）
		</td>
	</tr>
	<tr>
		<td class="Forumrow"><b>模板克隆</b></td>
		<td class="Forumrow">
			将 <asp:DropDownList id="OldID" runat="server"></asp:DropDownList>
			的内容复制到 <asp:DropDownList id="NewID" runat="server"></asp:DropDownList>
			<input type="submit" id="Submit2" runat="server" value="克隆" onclick="return confirm('目标模板的内容将被覆盖，确定吗?');">
		</td>
	</tr>
	<tr>
		<td class="Forumrow"><b>修改模板名</b></td>
		<td class="Forumrow">
			<asp:DropDownList id="Edit_ID" runat="server"></asp:DropDownList>
			新名称：<input type="text" id="Edit_TemplateName" runat="server" size="20">
			<input type="submit" id="Submit4" runat="server" value="修改">
		</td>
	</tr>
	<tr>
		<td class="Forumrow"><b>默认模板</b></td>
		<td class="Forumrow">
			<asp:DropDownList id="Default_ID" runat="server"></asp:DropDownList>
			<input type="submit" id="Submit3" runat="server" value="设为默认">
		</td>
	</tr>
</table>
</form>
</body>
</html>

<%@ Page Language="vb" AutoEventWireup="false" Inherits="ObvoTor.Forum.Web.Admin_Board" %>
<body>
<asp:Repeater id="BigRep" runat="server">
	<HeaderTemplate>
<table width="95%" border="0" cellspacing="1" cellpadding="3" align="center" class="tableBorder">
	<tr>
		<th align="left">&nbsp;论坛名称</th>
		<th align="left" width="45%">操作</th>
	</tr>
	</HeaderTemplate>
	<ItemTemplate>
	<tr>
		<td class="forumRowHighlight"><b><asp:Label id="BoardName" runat="server"></asp:Label></b>（下属论坛：<asp:Label id="SmBoardCount" runat="server"></asp:Label>）</td>
		<td class="forumRowHighlight">
			<asp:HyperLink id="AddBoard" runat="server">添加下属论坛</asp:HyperLink> |
			<asp:HyperLink id="EditBoard" runat="server">编辑</asp:HyperLink> |
			<asp:HyperLink id="DelBoard" runat="server">删除</asp:HyperLink>
		</td>
	</tr>
	<asp:Repeater id="SmRep" runat="server" OnItemCreated="SmRep_ItemCreated">
		<ItemTemplate>
	<tr>
		<td class="Forumrow">&nbsp;&nbsp;&nbsp;&nbsp;<asp:Label id="SBoardName" runat="server"></asp:Label></td>
		<td class="Forumrow">
			<asp:HyperLink id="SBoardSetting" runat="server">版块设置</asp:HyperLink> |
			<asp:HyperLink id="SEditBoard" runat="server">编辑</asp:HyperLink> |
			<asp:HyperLink id="SDelBoard" runat="server" onclick="return confirm('确定删除吗?');">删除</asp:HyperLink><asp:Label id="FG" runat="server" Visible="False"> | </asp:Label><asp:HyperLink id="SAddBoardUser" runat="server" Visible="False">认证用户</asp:HyperLink>
		</td>
	</tr>
		</ItemTemplate>
	</asp:Repeater>
	</ItemTemplate>
	<FooterTemplate>
</table>
	</FooterTemplate>
</asp:Repeater>
</body>
</html>

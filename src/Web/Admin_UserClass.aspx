<%@ Page Language="vb" AutoEventWireup="false" Inherits="ObvoTor.Forum.Web.Admin_UserClass" %>
<body>
<asp:Repeater id="UserClassInfo" runat="server">
	<HeaderTemplate>
<table width="95%" border="0" cellspacing="1" cellpadding="3" align="center" class="tableBorder">
	<tr>
		<th align="left">&nbsp;用户组名称</th>
		<th width="15%">用户数</th>
		<th width="30%">操作</th>
	</tr>
	</HeaderTemplate>
	<ItemTemplate>
	<tr>
		<td class="Forumrow">&nbsp;<asp:Label id="ClassNames" runat="server"></asp:Label></td>
		<td class="Forumrow" align="center"><asp:Label id="ClassUserCount" runat="server"></asp:Label></td>
		<td class="Forumrow" align="center">
			<asp:HyperLink id="EditLink" runat="server">编辑</asp:HyperLink> |
			<asp:HyperLink id="UserList" runat="server">用户列表</asp:HyperLink> |
			<asp:HyperLink id="DelLink" runat="server">删除</asp:HyperLink>
		</td>
	</tr>
	</ItemTemplate>
	<FooterTemplate>
</table>
<br>
	</FooterTemplate>
</asp:Repeater>
<form id="Form1" method="post" runat="server">
<table width="95%" border="0" cellspacing="1" cellpadding="3" align="center" class="tableBorder">
	<tr><th colspan="2" align="left">&nbsp;<asp:Label id="ActionStr" runat="server"></asp:Label></th></tr>
	<tr>
		<td width="40%" class="Forumrow"><b>用户组名称</b></td>
		<td width="60%" class="Forumrow">
			<input type="text" id="ClassName" runat="server" size="30">
			<input type="hidden" id="ClassID" runat="server">
			<input type="hidden" id="SavePost" runat="server" value="1">
			<asp:RequiredFieldValidator id="Requiredfieldvalidator1" runat="server" ControlToValidate="ClassName" Display="Dynamic" ErrorMessage="请输入用户组名称"></asp:RequiredFieldValidator>
		</td>
	</tr>
	<tr><td class="bodytitle" colspan="2">基本权限</td></tr>
	<tr>
		<td class="Forumrow">可以查看会员信息</td>
		<td class="Forumrow">
			<asp:RadioButtonList id="CanViewUserInfo" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
				<asp:ListItem Value="1" Selected="True">是</asp:ListItem>
				<asp:ListItem Value="0">否</asp:ListItem>
			</asp:RadioButtonList>
		</td>
	</tr>
	<tr>
		<td class="Forumrow">可以浏览新贴</td>
		<td class="Forumrow">
			<asp:RadioButtonList id="CanViewNewTopic" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
				<asp:ListItem Value="1" Selected="True">是</asp:ListItem>
				<asp:ListItem Value="0">否</asp:ListItem>
			</asp:RadioButtonList>
		</td>
	</tr>
	<tr>
		<td class="Forumrow">可以浏览精华贴</td>
		<td class="Forumrow">
			<asp:RadioButtonList id="CanViewTopicDigest" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
				<asp:ListItem Value="1" Selected="True">是</asp:ListItem>
				<asp:ListItem Value="0">否</asp:ListItem>
			</asp:RadioButtonList>
		</td>
	</tr>
	<tr>
		<td class="Forumrow">可以发表新主题</td>
		<td class="Forumrow">
			<asp:RadioButtonList id="CanNewTopic" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
				<asp:ListItem Value="1" Selected="True">是</asp:ListItem>
				<asp:ListItem Value="0">否</asp:ListItem>
			</asp:RadioButtonList>
		</td>
	</tr>
	<tr>
		<td class="Forumrow">可以回复自己的主题</td>
		<td class="Forumrow">
			<asp:RadioButtonList id="CanPostMyTopic" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
				<asp:ListItem Value="1" Selected="True">是</asp:ListItem>
				<asp:ListItem Value="0">否</asp:ListItem>
			</asp:RadioButtonList>
		</td>
	</tr>
	<tr>
		<td class="Forumrow">可以回复他人的主题</td>
		<td class="Forumrow">
			<asp:RadioButtonList id="CanPostOrtherTopic" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
				<asp:ListItem Value="1" Selected="True">是</asp:ListItem>
				<asp:ListItem Value="0">否</asp:ListItem>
			</asp:RadioButtonList>
		</td>
	</tr>
	<tr>
		<td class="Forumrow">可以上传文件</td>
		<td class="Forumrow">
			<asp:RadioButtonList id="CanUpfile" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
				<asp:ListItem Value="1" Selected="True">是</asp:ListItem>
				<asp:ListItem Value="0">否</asp:ListItem>
			</asp:RadioButtonList>
		</td>
	</tr>
	<tr>
		<td class="Forumrow">可以发起投票</td>
		<td class="Forumrow">
			<asp:RadioButtonList id="CanNewTopicVote" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
				<asp:ListItem Value="1" Selected="True">是</asp:ListItem>
				<asp:ListItem Value="0">否</asp:ListItem>
			</asp:RadioButtonList>
		</td>
	</tr>
	<tr>
		<td class="Forumrow">可以参与投票</td>
		<td class="Forumrow">
			<asp:RadioButtonList id="CanPostTopicVote" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
				<asp:ListItem Value="1" Selected="True">是</asp:ListItem>
				<asp:ListItem Value="0">否</asp:ListItem>
			</asp:RadioButtonList>
		</td>
	</tr>
	<tr>
		<td class="Forumrow">可以编辑自己的贴子</td>
		<td class="Forumrow">
			<asp:RadioButtonList id="CanEditMyTopic" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
				<asp:ListItem Value="1" Selected="True">是</asp:ListItem>
				<asp:ListItem Value="0">否</asp:ListItem>
			</asp:RadioButtonList>
		</td>
	</tr>
	<tr>
		<td class="Forumrow">可以发送短信</td>
		<td class="Forumrow">
			<asp:RadioButtonList id="CanSendMessage" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
				<asp:ListItem Value="1" Selected="True">是</asp:ListItem>
				<asp:ListItem Value="0">否</asp:ListItem>
			</asp:RadioButtonList>
		</td>
	</tr>
	<tr>
		<td class="Forumrow">短信最多可同时发送的用户数</td>
		<td class="Forumrow"><input type="text" id="SendMaxCount" runat="server" size="6" value="5"></td>
	</tr>
	<tr>
		<td class="Forumrow">发送短信内容的最大字节数</td>
		<td class="Forumrow"><input type="text" id="SendMessageMaxSize" runat="server" size="6" value="1024"></td>
	</tr>
	<tr>
		<td class="Forumrow">短信箱最多可保存的短信数</td>
		<td class="Forumrow"><input type="text" id="MessageMaxSize" runat="server" size="6" value="50"></td>
	</tr>
	<tr><td class="bodytitle" colspan="2">管理权限</td></tr>
	<tr>
		<td class="Forumrow">可以删除贴子</td>
		<td class="Forumrow">
			<asp:RadioButtonList id="CanDelTopic" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
				<asp:ListItem Value="1" Selected="True">是</asp:ListItem>
				<asp:ListItem Value="0">否</asp:ListItem>
			</asp:RadioButtonList>
		</td>
	</tr>
	<tr>
		<td class="Forumrow">可以移动贴子</td>
		<td class="Forumrow">
			<asp:RadioButtonList id="CanMoveTopic" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
				<asp:ListItem Value="1" Selected="True">是</asp:ListItem>
				<asp:ListItem Value="0">否</asp:ListItem>
			</asp:RadioButtonList>
		</td>
	</tr>
	<tr>
		<td class="Forumrow">可以固顶贴子</td>
		<td class="Forumrow">
			<asp:RadioButtonList id="CanTopTopic" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
				<asp:ListItem Value="1" Selected="True">是</asp:ListItem>
				<asp:ListItem Value="0">否</asp:ListItem>
			</asp:RadioButtonList>
		</td>
	</tr>
	<tr>
		<td class="Forumrow">可以总固顶贴子</td>
		<td class="Forumrow">
			<asp:RadioButtonList id="CanAllTopTopic" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
				<asp:ListItem Value="1" Selected="True">是</asp:ListItem>
				<asp:ListItem Value="0">否</asp:ListItem>
			</asp:RadioButtonList>
		</td>
	</tr>
	<tr>
		<td class="Forumrow">可以编辑他人的贴子</td>
		<td class="Forumrow">
			<asp:RadioButtonList id="CanEditTopic" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
				<asp:ListItem Value="1" Selected="True">是</asp:ListItem>
				<asp:ListItem Value="0">否</asp:ListItem>
			</asp:RadioButtonList>
		</td>
	</tr>
	<tr>
		<td class="Forumrow">可以设置精华贴</td>
		<td class="Forumrow">
			<asp:RadioButtonList id="CanDigestTopic" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
				<asp:ListItem Value="1" Selected="True">是</asp:ListItem>
				<asp:ListItem Value="0">否</asp:ListItem>
			</asp:RadioButtonList>
		</td>
	</tr>
	<tr>
		<td class="Forumrow">可以锁定贴子</td>
		<td class="Forumrow">
			<asp:RadioButtonList id="CanLockTopic" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
				<asp:ListItem Value="1" Selected="True">是</asp:ListItem>
				<asp:ListItem Value="0">否</asp:ListItem>
			</asp:RadioButtonList>
		</td>
	</tr>
	<tr>
		<td class="forumRowHighlight" colspan="2" align="center">
			<input type="submit" id="AddUserClass" runat="server" value="添加用户组">
			<input type="submit" id="EditUserClass" runat="server" value="保存修改">
		</td>
	</tr>
</table>
</form>
</body>
</html>

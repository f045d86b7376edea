<%@ Page Language="vb" AutoEventWireup="false" Inherits="ObvoTor.Forum.Web.Admin_UserEdit" %>
<body>
<form id="Form1" method="post" runat="server">
<table width="95%" border="0" cellspacing="1" cellpadding="3" align="center" class="tableBorder">
	<tr><th colspan="2" align="left">&nbsp;编辑用户资料</th></tr>
	<tr>
		<td width="30%" class="Forumrow"><b>用户名</b></td>
		<td class="Forumrow"><input type="text" id="UserName" runat="server" size="30">
			<input type="hidden" id="UserID" runat="server">
			<asp:RequiredFieldValidator id="Requiredfieldvalidator1" runat="server" ControlToValidate="UserName" Display="Dynamic" ErrorMessage="请输入用户名"></asp:RequiredFieldValidator></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>新密码</b></td>
		<td class="Forumrow"><input type="text" id="Password" runat="server" size="30"> 不修改请留空</td>
	</tr>
	<tr>
		<td class="Forumrow"><b>用户组</b></td>
		<td class="Forumrow"><asp:DropDownList id="ClassID" runat="server"></asp:DropDownList></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>等级名称</b></td>
		<td class="Forumrow"><input type="text" id="GradeName" runat="server" size="30"></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>密码问题</b></td>
		<td class="Forumrow"><input type="text" id="Question" runat="server" size="30"></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>新密码答案</b></td>
		<td class="Forumrow"><input type="text" id="Answer" runat="server" size="30"> 不修改请留空</td>
	</tr>
	<tr>
		<td class="Forumrow"><b>性别</b></td>
		<td class="Forumrow">
			<asp:RadioButtonList id="Sex" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
				<asp:ListItem Value="男">男</asp:ListItem>
				<asp:ListItem Value="女">女</asp:ListItem>
			</asp:RadioButtonList>
		</td>
	</tr>
	<tr>
		<td class="Forumrow"><b>Email</b></td>
		<td class="Forumrow"><input type="text" id="Email" runat="server" size="30"></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>主页</b></td>
		<td class="Forumrow"><input type="text" id="HomePage" runat="server" size="40"></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>OICQ</b></td>
		<td class="Forumrow"><input type="text" id="OICQ" runat="server" size="30"></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>ICQ</b></td>
		<td class="Forumrow"><input type="text" id="ICQ" runat="server" size="30"></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>MSN</b></td>
		<td class="Forumrow"><input type="text" id="MSN" runat="server" size="30"></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>头像文件</b></td>
		<td class="Forumrow"><input type="text" id="HeadFile" runat="server" size="40"></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>头像宽度</b></td>
		<td class="Forumrow"><input type="text" id="HeadWidth" runat="server" size="6"></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>头像高度</b></td>
		<td class="Forumrow"><input type="text" id="HeadHeight" runat="server" size="6"></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>来自</b></td>
		<td class="Forumrow"><input type="text" id="City" runat="server" size="30"></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>签名</b></td>
		<td class="Forumrow"><textarea id="Sign" runat="server" cols="50" rows="4"></textarea></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>生日</b></td>
		<td class="Forumrow"><input type="text" id="Birthday" runat="server" size="30"></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>注册时间</b></td>
		<td class="Forumrow"><input type="text" id="RegistTime" runat="server" size="30">
			<asp:RequiredFieldValidator id="Requiredfieldvalidator2" runat="server" ControlToValidate="RegistTime" Display="Dynamic" ErrorMessage="请输入注册时间"></asp:RequiredFieldValidator></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>最后登录时间</b></td>
		<td class="Forumrow"><input type="text" id="LastLoginTime" runat="server" size="30"></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>头衔</b></td>
		<td class="Forumrow"><input type="text" id="Remark" runat="server" size="30"></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>金钱</b></td>
		<td class="Forumrow"><input type="text" id="Moneys" runat="server" size="10"></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>魅力</b></td>
		<td class="Forumrow"><input type="text" id="Charm" runat="server" size="10"></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>主题数</b></td>
		<td class="Forumrow"><input type="text" id="TopicNum" runat="server" size="10"></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>发贴数</b></td>
		<td class="Forumrow"><input type="text" id="PostNum" runat="server" size="10"></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>精华贴数</b></td>
		<td class="Forumrow"><input type="text" id="DigestNum" runat="server" size="10"></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>被删贴数</b></td>
		<td class="Forumrow"><input type="text" id="DeletedNum" runat="server" size="10"></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>用户状态</b></td>
		<td class="Forumrow">
			<asp:RadioButtonList id="UserAction" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
				<asp:ListItem Value="0">正常</asp:ListItem>
				<asp:ListItem Value="1">锁定</asp:ListItem>
				<asp:ListItem Value="3">屏蔽</asp:ListItem>
			</asp:RadioButtonList>
		</td>
	</tr>
	<tr>
		<td class="forumRowHighlight" colspan="2" align="center"><input type="submit" id="Submit1" runat="server" value="保存修改"></td>
	</tr>
</table>
</form>
</body>
</html>

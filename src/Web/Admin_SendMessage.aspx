<%@ Page Language="vb" AutoEventWireup="false" Inherits="ObvoTor.Forum.Admin.Admin_SendMessage" %>
<script runat="server">
' The code-behind's WithEvents field Title hides Page.Title, and Mono's page compiler stops on
' a control with id "Title" (ambiguous match). The title box has another id and is handed over here.
Protected Overrides Sub OnInit(ByVal e As System.EventArgs)
    Title = MessageTitle
    MyBase.OnInit(e)
End Sub
</script>
<body>
<form id="Form1" method="post" runat="server">
<table width="95%" border="0" cellspacing="1" cellpadding="3" align="center" class="tableBorder">
	<tr><th colspan="2" align="left">&nbsp;群发短信</th></tr>
	<tr>
		<td width="25%" class="Forumrow"><b>接收用户</b></td>
		<td width="75%" class="Forumrow">
			<asp:DropDownList id="SType" runat="server">
				<asp:ListItem Value="0">所有在线用户</asp:ListItem>
				<asp:ListItem Value="1">管理员</asp:ListItem>
				<asp:ListItem Value="2">超级版主</asp:ListItem>
				<asp:ListItem Value="3">版主</asp:ListItem>
				<asp:ListItem Value="4">所有注册用户</asp:ListItem>
			</asp:DropDownList>
		</td>
	</tr>
	<tr>
		<td class="Forumrow"><b>短信标题</b></td>
		<td class="Forumrow"><input type="text" id="MessageTitle" runat="server" size="50"></td>
	</tr>
	<tr>
		<td class="Forumrow"><b>短信内容</b></td>
		<td class="Forumrow"><textarea id="Message" runat="server" cols="60" rows="6"></textarea></td>
	</tr>
	<tr>
		<td class="forumRowHighlight" colspan="2" align="center"><input type="submit" id="Submit4" runat="server" value="发送"></td>
	</tr>
</table>
<br>
<table width="95%" border="0" cellspacing="1" cellpadding="3" align="center" class="tableBorder">
	<tr><th colspan="2" align="left">&nbsp;删除指定用户的短信</th></tr>
	<tr>
		<td width="25%" class="Forumrow"><b>用户名</b></td>
		<td width="75%" class="Forumrow">
			<input type="text" id="UserName" runat="server" size="30">
			<asp:DropDownList id="SendType" runat="server">
				<asp:ListItem Value="0">该用户发送的短信</asp:ListItem>
				<asp:ListItem Value="1">该用户收到的短信</asp:ListItem>
			</asp:DropDownList>
			<input type="submit" id="Submit1" runat="server" value="删除">
		</td>
	</tr>
</table>
<br>
<table width="95%" border="0" cellspacing="1" cellpadding="3" align="center" class="tableBorder">
	<tr><th colspan="2" align="left">&nbsp;按时间删除短信</th></tr>
	<tr>
		<td width="25%" class="Forumrow"><b>删除范围</b></td>
		<td width="75%" class="Forumrow">
			<asp:DropDownList id="DelDate" runat="server">
				<asp:ListItem Value="7">一星期前的短信</asp:ListItem>
				<asp:ListItem Value="30">一个月前的短信</asp:ListItem>
				<asp:ListItem Value="60">两个月前的短信</asp:ListItem>
				<asp:ListItem Value="180">半年前的短信</asp:ListItem>
				<asp:ListItem Value="all">所有短信</asp:ListItem>
			</asp:DropDownList>
			<asp:CheckBox id="IsRead" runat="server" Text="包括未读短信"></asp:CheckBox>
			<input type="submit" id="Submit2" runat="server" value="删除">
		</td>
	</tr>
</table>
<br>
<table width="95%" border="0" cellspacing="1" cellpadding="3" align="center" class="tableBorder">
	<tr><th colspan="2" align="left">&nbsp;按关键字删除短信</th></tr>
	<tr>
		<td width="25%" class="Forumrow"><b>关键字</b></td>
		<td width="75%" class="Forumrow">
			<input type="text" id="KeyWord" runat="server" size="30">
			<asp:DropDownList id="SelType" runat="server">
				<asp:ListItem Value="1">在标题中</asp:ListItem>
				<asp:ListItem Value="2">在内容中</asp:ListItem>
			</asp:DropDownList>
			<input type="submit" id="Submit3" runat="server" value="删除">
		</td>
	</tr>
</table>
</form>
</body>
</html>

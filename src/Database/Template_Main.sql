UPDATE [Template] SET [Main] = N'[页面顶部]
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<title>{页面标题}</title>
<link href="Images/style.css" rel="stylesheet" type="text/css">
</head>
<body>
[/页面顶部]
[游客菜单]
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td width="200"><a href="Index.aspx"><img src="{论坛Logo}" alt="{论坛名称}" border="0"></a></td>
<td align="right" valign="bottom">欢迎您，游客！ <a href="Login.aspx">登录</a> | <a href="Register.aspx">注册</a> | <a href="GetPass.aspx">忘记密码</a><br>
<a href="Index.aspx">论坛首页</a> | <a href="Search.aspx">搜索</a> | <a href="UserList.aspx">会员列表</a> | <a href="Online.aspx?Action=1">在线用户</a> | <a href="Default.aspx">论坛统计</a> | <a href="FAQ.aspx">论坛帮助</a></td></tr>
</table>
[/游客菜单]
[会员菜单]
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td width="200"><a href="Index.aspx"><img src="{论坛Logo}" alt="{论坛名称}" border="0"></a></td>
<td align="right" valign="bottom">欢迎您，<a href="UserInfo.aspx?UserName={用户名}"><b>{用户名}</b></a>（{用户等级}） <a href="Message.aspx?Action=Inbox">短消息({短信数})</a> | <a href="Config.aspx">控制面板</a> | <a href="Login.aspx?Action=out">退出</a>{管理链接}<br>
<a href="Index.aspx">论坛首页</a> | <a href="Search.aspx">搜索</a> | <a href="UserList.aspx">会员列表</a> | <a href="Online.aspx?Action=1">在线用户</a> | <a href="Default.aspx">论坛统计</a> | <a href="FAQ.aspx">论坛帮助</a></td></tr>
</table>
[/会员菜单]
[管理链接]
 | <a href="admin_login.aspx" target="_blank">管理中心</a>
[/管理链接]
[提示信息]
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td><a href="Index.aspx">{论坛名称}</a> → {页面名称}</td></tr>
</table>
<table width="75%" align="center" cellspacing="1" cellpadding="6" border="1">
<tr><th align="left">{论坛名称} 提示信息</th></tr>
<tr><td>{提示内容}</td></tr>
<tr><td align="center"><a href="Index.aspx">返回论坛首页</a></td></tr>
</table>
[/提示信息]
[控制面版导航]
<a href="Config.aspx">控制面板首页</a> | <a href="UserModify.aspx">编辑个人资料</a> | <a href="Message.aspx?Action=Inbox">收件箱</a> | <a href="Message.aspx?Action=Outbox">发件箱</a> | <a href="Message.aspx?Action=Delbox">垃圾箱</a> | <a href="Message.aspx?Action=Send">发短信</a> | <a href="FavList.aspx">收藏夹</a>
[/控制面版导航]
[页面底部]
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td align="center" class="copyright"><hr size="1">在线纪录：{最高在线} 人（{最高在线时间}）<br>{版权信息}<br>Powered by {论坛名称}</td></tr>
</table>
</body>
</html>
[/页面底部]' WHERE ID = 1

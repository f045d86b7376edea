UPDATE [Template] SET [Config] = N'[控制面版头部]
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td><a href="Index.aspx">{论坛名称}</a> → <a href="Config.aspx">{页面名称}</a> → {动作名称}</td></tr>
</table>
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><td>{控制面版导航}</td></tr>
</table>
[/控制面版头部]
[控制面版内容]
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th colspan="4" align="left">{用户名} 的资料</th></tr>
<tr><td width="20%">用户名</td><td width="30%"><a href="UserInfo.aspx?UserName={用户名}">{用户名}</a></td><td width="20%">论坛等级</td><td>{论坛等级}</td></tr>
<tr><td>积分</td><td>{用户积分}</td><td>金钱</td><td>{金钱}</td></tr>
<tr><td>魅力</td><td>{魅力}</td><td>登陆次数</td><td>{登陆次数}</td></tr>
<tr><td>主题</td><td>{主题}</td><td>贴子</td><td>{贴子}</td></tr>
<tr><td>精华帖</td><td>{精华帖}</td><td>被删帖数</td><td>{被删帖数}</td></tr>
<tr><td>注册日期</td><td colspan="3">{注册日期}</td></tr>
</table>
<br>
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th colspan="3" align="left">最近五条短信　<a href="Message.aspx?Action=Inbox">收件箱</a></th></tr>
<tr><td>标题</td><td width="20%">来自</td><td width="25%">时间</td></tr>
{最近五条短信}
</table>
<br>
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th colspan="4" align="left">最近发表的文章</th></tr>
<tr><td>标题</td><td width="10%">回复</td><td width="15%">最后发表</td><td width="25%">发表时间</td></tr>
{最近发表的文章}
</table>
[/控制面版内容]
[最近五条短信]
<tr><td><a href="Message.aspx?Action=View&ID={短信ID}">{标题}</a></td><td><a href="UserInfo.aspx?UserName={来自}">{来自}</a></td><td>{时间}</td></tr>
[/最近五条短信]
[最近发表的文章]
<tr><td><a href="BBSDisp.aspx?BoardID={版块ID}&ID={贴子ID}">{标题}</a></td><td>{回复}</td><td>{最后发表}</td><td>{发表时间}</td></tr>
[/最近发表的文章]
[控制面版底部]
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td align="center"><a href="UserModify.aspx">编辑用户资料</a> | <a href="Message.aspx?Action=Inbox">短消息</a> | <a href="FavList.aspx">收藏夹</a></td></tr>
</table>
[/控制面版底部]' WHERE ID = 1

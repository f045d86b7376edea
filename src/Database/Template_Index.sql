UPDATE [Template] SET [Index] = N'[论坛主页头部]
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><td>欢迎光临 <b>{论坛名称}</b>　{用户名}（{用户等级}，积分：{用户积分}）　<a href="Message.aspx?Action=Inbox">{短信息}</a><br>
现在时间：{现在时间}　上次访问：{上次访问时间}</td>
<td align="right">主题：{论坛主题}　贴子：{论坛贴子}　会员：{论坛会员}　欢迎新会员：<a href="UserInfo.aspx?UserName={新进会员}">{新进会员}</a><br>
<a href="Default.aspx">论坛统计</a> | <a href="UserList.aspx">会员列表</a> | <a href="Search.aspx">搜索</a> | <a href="Config.aspx">控制面板</a> | <a href="FAQ.aspx">论坛帮助</a></td></tr>
</table>
[/论坛主页头部]
[分区版块]
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th colspan="5" align="left">{分区名称}</th></tr>
<tr><td width="30">&nbsp;</td><td>论坛</td><td width="50" align="center">主题</td><td width="50" align="center">贴子</td><td width="220">最后发表</td></tr>
{循环论坛版块}
</table>
[/分区版块]
[循环论坛版块]
<tr><td align="center"><img src="Images/{状态图片}" alt=""></td>
<td>{版块图片}<a href="BBSList.aspx?BoardID={版块ID}"><b>{版块名称}</b></a><br>{版块说明}<br>版主：{版主名单}</td>
<td align="center">{主题数}</td><td align="center">{贴子数}</td><td>{最后回贴}</td></tr>
[/循环论坛版块]
[最后回贴]
主题：<a href="BBSDisp.aspx?BoardID={版块ID}&ID={最后回复ID}">{最后回复帖子标题}</a><br>
作者：<a href="UserInfo.aspx?UserName={最后回复人名}">{最后回复人名}</a><br>
时间：{最后回复时间}
[/最后回贴]
[友情链接]
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th align="left">友情链接</th></tr>
<tr><td>{链接内容}</td></tr>
</table>
[/友情链接]
[在线用户]
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th align="left">目前论坛共有 {在线总数} 人在线</th></tr>
<tr><td><iframe src="Online.aspx?Action=1" name="OnlineList" width="100%" height="120" frameborder="0" scrolling="auto"></iframe></td></tr>
</table>
[/在线用户]
[论坛主页底部]
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td align="center"><img src="Images/Red_forum.gif" alt=""> 开放的论坛　<img src="Images/Lock_forum.gif" alt=""> 锁定的论坛</td></tr>
</table>
[/论坛主页底部]' WHERE ID = 1

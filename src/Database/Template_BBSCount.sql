UPDATE [Template] SET [BBSCount] = N'[论坛统计]
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td><a href="Index.aspx">{论坛名称}</a> → {页面名称}</td></tr>
</table>
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th colspan="4" align="left">会员统计</th></tr>
<tr><td width="25%">会员总数</td><td width="25%">{会员总数}</td><td width="25%">最新会员</td><td><a href="UserInfo.aspx?UserName={新会员}">{新会员}</a></td></tr>
<tr><td>管理成员</td><td>{管理成员}</td><td>发帖会员</td><td>{发帖会员}</td></tr>
<tr><td>未发帖会员</td><td>{未发帖会员}</td><td>发帖会员占总数</td><td>{发帖会员占总数}%</td></tr>
<tr><td>平均每人发帖数</td><td>{平均每人发帖数}</td><td>&nbsp;</td><td>&nbsp;</td></tr>
<tr><th colspan="4" align="left">论坛统计</th></tr>
<tr><td>论坛数</td><td>{论坛数}</td><td>主题总数</td><td>{主题总数}</td></tr>
<tr><td>贴子总数</td><td>{贴子总数}</td><td>平均回复次数</td><td>{平均回复次数}</td></tr>
<tr><td>最热门的论坛</td><td colspan="3"><a href="BBSList.aspx?BoardID={版块ID}">{版块名称}</a>（主题：{主题数}，贴子：{贴子数}）</td></tr>
<tr><td>回复最多的主题</td><td colspan="3"><a href="BBSDisp.aspx?BoardID={HOT版块ID}&ID={HOT贴子ID}">{回复最多的主题}</a></td></tr>
<tr><td>人气最强的主题</td><td colspan="3"><a href="BBSDisp.aspx?BoardID={VIEW版块ID}&ID={VIEW贴子ID}">{人气最强的主题}</a></td></tr>
</table>
<br>
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th colspan="2" align="left">最近十天的发贴情况</th></tr>
{循环发贴情况}
</table>
<br>
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th colspan="5" align="left">管理员</th></tr>
<tr><td>用户名</td><td>上次登录时间</td><td>离开天数</td><td>积分</td><td>贴子</td></tr>
{循环管理员}
<tr><th colspan="5" align="left">版主</th></tr>
<tr><td>用户名</td><td>上次登录时间</td><td>离开天数</td><td>积分</td><td>贴子</td></tr>
{循环版主}
</table>
[/论坛统计]
[循环管理员]
<tr><td><a href="UserInfo.aspx?UserName={用户名}">{用户名}</a></td><td>{上次登录时间}</td><td>{离开天数}</td><td>{积分}</td><td>{贴子}</td></tr>
[/循环管理员]
[循环版主]
<tr><td><a href="UserInfo.aspx?UserName={用户名}">{用户名}</a></td><td>{上次登录时间}</td><td>{离开天数}</td><td>{积分}</td><td>{贴子}</td></tr>
[/循环版主]
[循环发贴情况]
<tr id="ReplyDay{编号}"><td width="160">{日期}</td>
<td><table cellspacing="0" cellpadding="0" border="0"><tr><td bgcolor="#6595D6" width="{图长}" height="10"></td><td>&nbsp;{发贴数}</td></tr></table></td></tr>
[/循环发贴情况]' WHERE ID = 1

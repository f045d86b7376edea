UPDATE [Template] SET [UserInfo] = N'[用户信息]
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td><a href="Index.aspx">{论坛名称}</a> → {页面名称} → {用户名}</td></tr>
</table>
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th colspan="3" align="left">{用户名} 的个人资料</th></tr>
<tr><td width="20%">用户名</td><td>{用户名}</td><td rowspan="6" width="140" align="center"><img src="{头像}" alt="" border="0"></td></tr>
<tr><td>性别</td><td>{性别}</td></tr>
<tr><td>生日</td><td>{生日}</td></tr>
<tr><td>来自</td><td>{来自}</td></tr>
<tr><td>主页</td><td><a href="{主页}" target="_blank">{主页}</a></td></tr>
<tr><td>Email</td><td><a href="mailto:{Email}">{Email}</a></td></tr>
<tr><td>QQ</td><td colspan="2">{QQ}</td></tr>
<tr><td>ICQ</td><td colspan="2">{ICQ}</td></tr>
<tr><td>MSN</td><td colspan="2">{MSN}</td></tr>
<tr><th colspan="3" align="left">论坛信息</th></tr>
<tr><td>等级</td><td colspan="2">{等级}</td></tr>
<tr><td>积分</td><td colspan="2">{积分}</td></tr>
<tr><td>金钱</td><td colspan="2">{金钱}</td></tr>
<tr><td>主题</td><td colspan="2">{主题}</td></tr>
<tr><td>帖子</td><td colspan="2">{帖子}（平均每日发帖 {平均每日发帖}）</td></tr>
<tr><td>精华帖</td><td colspan="2">{精华帖}</td></tr>
<tr><td>被删帖数</td><td colspan="2">{被删帖数}</td></tr>
<tr><td>注册日期</td><td colspan="2">{注册日期}</td></tr>
<tr><td>上次访问</td><td colspan="2">{上次访问}</td></tr>
<tr><td>登陆次数</td><td colspan="2">{登陆次数}</td></tr>
<tr><td colspan="3" align="center"><a href="Message.aspx?Action=Send&SendTo={用户名}">给 {用户名} 发短信</a> | <a href="javascript:history.go(-1);">返回</a></td></tr>
</table>
[/用户信息]' WHERE ID = 1

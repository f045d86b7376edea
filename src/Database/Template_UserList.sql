UPDATE [Template] SET [UserList] = N'[会员列表]
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td><a href="Index.aspx">{论坛名称}</a> → {页面名称}</td>
<td align="right"><form method="get" action="UserList.aspx" style="margin:0">查找会员：<input type="text" name="Keyword" size="16" maxlength="50"> <input type="submit" value="搜 索"></form></td></tr>
</table>
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th><a href="UserList.aspx?Order=UserName">用户名</a></th><th><a href="UserList.aspx?Order=Sex">性别</a></th><th>主页</th><th>来自</th><th><a href="UserList.aspx?Order=RegistTime">注册日期</a></th><th>上次访问日期</th><th>贴子数</th><th><a href="UserList.aspx?Order=Remark">积分数</a></th></tr>
{循环会员列表}
</table>
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td>{翻页}</td><td align="right">排序：<a href="UserList.aspx">默认</a> | <a href="UserList.aspx?Order=UserName">用户名</a> | <a href="UserList.aspx?Order=RegistTime">注册日期</a> | <a href="UserList.aspx?Order=Remark">积分</a> | <a href="UserList.aspx?Order=GradeID">等级</a></td></tr>
</table>
[/会员列表]
[循环会员列表]
<tr><td><a href="UserInfo.aspx?UserName={用户名}">{用户名}</a></td><td align="center">{性别}</td><td align="center">{主页}</td><td>{来自}</td><td>{注册日期}</td><td>{上次访问日期}</td><td align="center">{贴子数}</td><td align="center">{积分数}</td></tr>
[/循环会员列表]' WHERE ID = 1

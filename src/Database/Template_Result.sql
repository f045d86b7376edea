UPDATE [Template] SET [Result] = N'[搜索信息]
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td><a href="Index.aspx">{论坛名称}</a> → <a href="Search.aspx">{页面名称}</a> → 搜索结果</td></tr>
</table>
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th>状态</th><th>主题</th><th>作者</th><th>回复/查看</th><th>最后回复</th></tr>
{循环标题列表}
</table>
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td>{翻页}</td></tr>
</table>
[/搜索信息]
[循环标题列表]
<tr><td align="center"><img src="Images/{帖子类型图片}" alt=""></td>
<td>{图标} <a href="BBSDisp.aspx?BoardID={版块ID}&ID={贴子ID}">{帖子标题}</a>{投票数}{快速翻页}</td>
<td align="center"><a href="UserInfo.aspx?UserName={主题发表者}">{主题发表者}</a><br>{发表日期}</td>
<td align="center">{回复}/{查看}</td>
<td>{最后回贴时间}<br>by {最后回贴作者}</td></tr>
[/循环标题列表]
[查看贴子跳转]
&nbsp;<a href="BBSDisp.aspx?BoardID={版块ID}&ID={贴子ID}&Page={跳页}">第{跳页}页</a>
[/查看贴子跳转]' WHERE ID = 1

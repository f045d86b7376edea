UPDATE [Template] SET [FavList] = N'[收藏夹列表]
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td><a href="Index.aspx">{论坛名称}</a> → <a href="Config.aspx">{页面名称}</a> → {动作名称}</td></tr>
</table>
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><td>{控制面版导航}</td></tr>
</table>
<form name="FavForm" method="post" action="FavList.aspx?Action=Del">
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th width="6%">选择</th><th>贴子标题</th><th width="25%">收藏时间</th></tr>
{循环收藏夹列表}
</table>
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td>{翻页}</td><td align="right"><input type="submit" value="删除所选"></td></tr>
</table>
</form>
[/收藏夹列表]
[循环收藏夹列表]
<tr><td align="center"><input type="checkbox" name="ID" value="{收藏ID}"></td><td><a href="BBSDisp.aspx?BoardID={版块ID}&ID={贴子ID}">{贴子标题}</a></td><td>{时间}</td></tr>
[/循环收藏夹列表]
[提示信息]
已经把这个贴子加入收藏夹。<a href="FavList.aspx">查看收藏夹</a> | <a href="javascript:history.go(-1);">返回</a>
[/提示信息]' WHERE ID = 1

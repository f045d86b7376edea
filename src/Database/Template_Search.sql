UPDATE [Template] SET [Search] = N'[搜索页面]
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td><a href="Index.aspx">{论坛名称}</a> → {页面名称}</td></tr>
</table>
<form method="get" action="Result.aspx">
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th colspan="2">论坛搜索</th></tr>
<tr><td width="20%">关键字</td><td><input type="text" name="KeyWord" size="40" maxlength="100"></td></tr>
<tr><td>搜索范围</td><td><input type="radio" name="SearchType" value="Title" checked>只搜标题 <input type="radio" name="SearchType" value="Content">标题和内容</td></tr>
<tr><td>贴子类型</td><td><input type="radio" name="TopicType" value="1" checked>只搜主题 <input type="radio" name="TopicType" value="0">主题和回复</td></tr>
<tr><td>时间</td><td><select name="DateType">
<option value="0">全部</option>
<option value="1">一天内</option>
<option value="7">一周内</option>
<option value="30">一月内</option>
<option value="365">一年内</option>
</select></td></tr>
<tr><td>版块</td><td><select name="BoardID">
<option value="all">所有版块</option>
{循环版块}
</select></td></tr>
<tr><td>&nbsp;</td><td><input type="submit" value="搜 索"></td></tr>
</table>
</form>
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td align="center"><a href="Result.aspx?Group=Today">今日新贴</a> | <a href="Result.aspx?Group=Myself">我发表的贴子</a> | <a href="Result.aspx?Group=IsDigest">精华贴子</a></td></tr>
</table>
[/搜索页面]
[循环版块]
<option value="{版块ID}">{版块名称}</option>
[/循环版块]' WHERE ID = 1

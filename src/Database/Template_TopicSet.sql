UPDATE [Template] SET [TopicSet] = N'[贴子操作]
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td><a href="Index.aspx">{论坛名称}</a> → <a href="BBSList.aspx?BoardID={版块ID}">{页面名称}</a> → {动作名称}</td></tr>
</table>
{贴子操作内容}
[/贴子操作]
[固精删贴]
<form method="post" action="TopicSet.aspx?Action={提交动作}&BoardID={版块ID}&ID={贴子ID}&ReplyID={回复ID}">
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th colspan="2">{操作内容}</th></tr>
<tr><td width="20%">操作原因</td><td><select name="Title">
<option value="">自定义原因</option>
<option value="好文章！">好文章！</option>
<option value="重复发贴">重复发贴</option>
<option value="广告贴">广告贴</option>
<option value="内容不当">内容不当</option>
</select> <input type="text" name="Content" size="40" maxlength="100"></td></tr>
<tr><td>用户分值</td><td>金钱 <input type="text" name="Moneys" size="5" value="{金钱}"> 积分 <input type="text" name="Remark" size="5" value="{积分}"> 魅力 <input type="text" name="Charm" size="5" value="{魅力}"></td></tr>
<tr><td>&nbsp;</td><td><input type="checkbox" name="checkbox" value="1">不对用户进行分值操作</td></tr>
<tr><td>&nbsp;</td><td><input type="submit" value="确 定"> <a href="javascript:history.go(-1);">返回</a></td></tr>
</table>
</form>
[/固精删贴]
[移动贴子]
<form method="post" action="TopicSet.aspx?Action={提交动作}&BoardID={版块ID}&ID={贴子ID}">
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th colspan="2">转移贴子</th></tr>
<tr><td width="20%">转移到</td><td><select name="ToBoardID">
{循环版块}
</select></td></tr>
<tr><td>&nbsp;</td><td><input type="submit" value="确 定"> <a href="javascript:history.go(-1);">返回</a></td></tr>
</table>
</form>
[/移动贴子]
[循环版块]
<option value="{版块ID}">{版块名称}</option>
[/循环版块]
[提示信息]
{操作信息}《{贴子标题}》成功！<br>
原因：{原因}<br>
用户操作：{用户操作}<br>
<a href="BBSDisp.aspx?BoardID={版块ID}&ID={贴子ID}">查看贴子</a> |
<a href="BBSList.aspx?BoardID={版块ID}">返回版块</a>
[/提示信息]' WHERE ID = 1

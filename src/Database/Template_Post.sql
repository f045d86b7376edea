UPDATE [Template] SET [Post] = N'[发贴头部]
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td><a href="Index.aspx">{论坛名称}</a> → <a href="BBSList.aspx?BoardID={版块ID}">{页面名称}</a> → {动作名称}</td></tr>
</table>
[/发贴头部]
[发贴部分]
<form name="PostForm" method="post" action="SavePost.aspx?Action={提交动作}&BoardID={版块ID}">
<input type="hidden" name="ID" value="{贴子ID}">
<input type="hidden" name="ReplyID" value="{回复ID}">
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><td width="15%">用户名</td><td>{用户名}</td></tr>
<tr><td>标题</td><td><input type="text" name="Title" size="60" maxlength="100" value="{贴子标题}"></td></tr>
{彩色标题}
{投票部分}
<tr><td>图标</td><td>
<input type="radio" name="iconid" value="" checked>无
<input type="radio" name="iconid" value="face1.gif"><img src="Images/Icon/face1.gif" alt="1">
<input type="radio" name="iconid" value="face2.gif"><img src="Images/Icon/face2.gif" alt="2">
<input type="radio" name="iconid" value="face3.gif"><img src="Images/Icon/face3.gif" alt="3">
<input type="radio" name="iconid" value="face4.gif"><img src="Images/Icon/face4.gif" alt="4">
<input type="radio" name="iconid" value="face5.gif"><img src="Images/Icon/face5.gif" alt="5">
</td></tr>
<tr><td>内容</td><td><textarea name="Content" rows="12" cols="80">{贴子内容}</textarea></td></tr>
<tr><td>选项</td><td><input type="checkbox" name="usesig" value="1" checked>显示签名</td></tr>
<tr><td>&nbsp;</td><td><input type="submit" value="发 表"> <input type="reset" value="重 写"></td></tr>
</table>
</form>
[/发贴部分]
[彩色标题]
<tr><td>标题样式</td><td>颜色 <select name="FontC">
<option value="black">默认</option>
<option value="red">红色</option>
<option value="blue">蓝色</option>
<option value="green">绿色</option>
<option value="orange">橙色</option>
<option value="purple">紫色</option>
</select> <input type="checkbox" name="bold" value="1">粗体</td></tr>
[/彩色标题]
[投票部分]
<tr><td>投票项目<br>每行一项，最多12项</td><td><textarea name="vote" rows="6" cols="60"></textarea></td></tr>
<tr><td>投票类型</td><td><input type="radio" name="VoteType" value="0" checked>单选 <input type="radio" name="VoteType" value="1">多选</td></tr>
[/投票部分]
[发贴底部]
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td align="center"><a href="javascript:history.go(-1);">返回上一页</a></td></tr>
</table>
[/发贴底部]
[存贴信息]
{操作信息}成功！<br>
<a href="BBSDisp.aspx?BoardID={版块ID}&ID={贴子ID}">查看贴子</a> |
<a href="BBSList.aspx?BoardID={版块ID}">返回版块</a>
[/存贴信息]' WHERE ID = 1

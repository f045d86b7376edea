UPDATE [Template] SET [BBSList] = N'[标题头部]
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td><a href="Index.aspx">{论坛名称}</a> → <a href="BBSList.aspx?BoardID={版块ID}">{版块名称}</a> → {动作名称}</td>
<td align="right">版主：{版主名单}</td></tr>
<tr><td>论坛在线 {在线总数} 人，本版在线 <a href="Online.aspx?BoardID={版块ID}">{版块人数}</a> 人</td>
<td align="right"><a href="Post.aspx?Action=New&BoardID={版块ID}">发表新贴</a> | <a href="Post.aspx?Action=Vote&BoardID={版块ID}">发起投票</a> | <a href="BBSList.aspx?BoardID={版块ID}&Type=Digest">本版精华</a> | <a href="BBSList.aspx?BoardID={版块ID}">全部贴子</a> | <a href="Search.aspx">搜索</a></td></tr>
</table>
[/标题头部]
[标题列表]
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th>状态</th><th>主题</th><th>作者</th><th>回复/查看</th><th>最后回复</th></tr>
{循环标题列表}
</table>
[/标题列表]
[循环标题列表]
<tr><td align="center"><img src="Images/{帖子类型图片}" alt=""></td>
<td>{图标} <a href="BBSDisp.aspx?BoardID={版块ID}&ID={贴子ID}">{帖子标题}</a>{投票数}{快速翻页}</td>
<td align="center"><a href="UserInfo.aspx?UserName={主题发表者}">{主题发表者}</a><br>{发表日期}</td>
<td align="center">{回复}/{查看}</td>
<td>{最后回贴时间}<br>by {最后回贴作者}</td></tr>
[/循环标题列表]
[查看贴子跳转]
&nbsp;<a href="BBSDisp.aspx?BoardID={版块ID}&ID={贴子ID}&Page={跳页}">第{跳页}页</a>
[/查看贴子跳转]
[快速发贴]
<form method="post" action="SavePost.aspx?Action=New&BoardID={版块ID}">
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th colspan="2">快速发贴</th></tr>
<tr><td width="15%">标题</td><td><input type="text" name="Title" size="60" maxlength="100"></td></tr>
<tr><td>内容</td><td><textarea name="Content" rows="6" cols="70"></textarea></td></tr>
<tr><td>&nbsp;</td><td><input type="checkbox" name="usesig" value="1" checked>显示签名 <input type="submit" value="发 表"> <input type="reset" value="重 写"></td></tr>
</table>
</form>
[/快速发贴]
[标题底部]
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td>{翻页}</td></tr>
<tr><td>图例：<img src="Images/Folder.gif" alt=""> 普通 <img src="Images/Hot_Folder.gif" alt=""> 热门 <img src="Images/Top_Folder.gif" alt=""> 固顶 <img src="Images/AllTop_Folder.gif" alt=""> 总固顶 <img src="Images/BEST_Folder.gif" alt=""> 精华 <img src="Images/Lock_Folder.gif" alt=""> 锁定 <img src="Images/VOTE_Folder.gif" alt=""> 投票</td></tr>
</table>
{快速发贴}
[/标题底部]' WHERE ID = 1

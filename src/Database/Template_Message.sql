UPDATE [Template] SET [Message] = N'[短信部分]
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td><a href="Index.aspx">{论坛名称}</a> → <a href="Config.aspx">用户控制面版</a> → {页面名称} → {动作名称}</td></tr>
</table>
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><td>{控制面版导航}</td></tr>
</table>
{中间内容}
[/短信部分]
[短信例表]
<form name="MessageForm" method="post" action="Message.aspx?Action={删除动作}">
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th width="6%">选择</th><th>短信标题（粗体为未读）</th><th width="18%">发信人/收信人</th><th width="25%">时间</th></tr>
{循环短信例表}
</table>
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td>{翻页}</td><td align="right"><input type="submit" name="submit" value="删除"> <input type="submit" name="submit" value="清空" onclick="return confirm(''确定要清空这个信箱的全部短信吗？'');"></td></tr>
<tr><td colspan="2">收件箱、发件箱中删除的短信移到垃圾箱；在垃圾箱中删除即彻底删除。</td></tr>
</table>
</form>
[/短信例表]
[循环短信例表]
<tr><td align="center"><input type="checkbox" name="DelID" value="{短信ID}"></td><td><a href="Message.aspx?Action=View&ID={短信ID}">{短信标题}</a></td><td><a href="UserInfo.aspx?UserName={发送者}">{发送者}</a></td><td>{发送时间}</td></tr>
[/循环短信例表]
[发送短信]
<form name="SendForm" method="post" action="Message.aspx?Action=SendMessage">
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th colspan="2" align="left">发送短信</th></tr>
<tr><td width="20%">收信人</td><td><input type="text" name="SendTo" value="{接收者}" size="40" maxlength="255"> 多个收信人用英文逗号“,”隔开</td></tr>
<tr><td>标题</td><td><input type="text" name="Title" value="{短信标题}" size="40" maxlength="25"> 不超过 25 个字节</td></tr>
<tr><td>内容</td><td><textarea name="Content" rows="6" cols="60"></textarea><br>不超过 150 个字节</td></tr>
<tr><td>&nbsp;</td><td><input type="submit" value="发 送"> <input type="reset" value="重 写"></td></tr>
</table>
</form>
[/发送短信]
[短信内容]
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th colspan="2" align="left">{短信标题}</th></tr>
<tr><td width="20%">发信人</td><td><a href="UserInfo.aspx?UserName={发送者}">{发送者}</a></td></tr>
<tr><td>收信人</td><td><a href="UserInfo.aspx?UserName={接收者}">{接收者}</a></td></tr>
<tr><td>时间</td><td>{发送时间}</td></tr>
<tr><td valign="top">内容</td><td>{内容}</td></tr>
<tr><td>&nbsp;</td><td><a href="Message.aspx?Action=Send&SendTo={发送者}&ReTitle={短信标题}">回复</a> | <a href="Message.aspx?Action=Inbox">返回收件箱</a></td></tr>
</table>
[/短信内容]
[成功发送短信]
短信已经发送成功。<a href="Message.aspx?Action=Outbox">查看发件箱</a> | <a href="Message.aspx?Action=Inbox">返回收件箱</a>
[/成功发送短信]' WHERE ID = 1

UPDATE [Template] SET [BBSDisp] = N'[参与投票会员]
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th colspan="2" align="left">参与投票的会员</th></tr>
<tr><td width="50%">用户名</td><td>所投选项</td></tr>
{循环参与投票会员}
<tr><td colspan="2" align="center"><a href="javascript:window.close();">关闭窗口</a> | <a href="javascript:history.go(-1);">返回</a></td></tr>
</table>
</body>
</html>
[/参与投票会员]
[循环参与投票会员]
<tr><td><a href="UserInfo.aspx?UserName={用户名}" target="_blank">{用户名}</a></td><td>第 {投票选项} 项</td></tr>
[/循环参与投票会员]' WHERE ID = 1

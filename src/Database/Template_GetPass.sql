UPDATE [Template] SET [GetPass] = N'[忘记密码]
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td><a href="Index.aspx">{论坛名称}</a> → {页面名称}</td></tr>
</table>
{显视内容}
[/忘记密码]
[输入用户名]
<form method="post" action="GetPass.aspx?action=ChkUserName">
<table width="60%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th colspan="2">取回密码 第一步：输入用户名</th></tr>
<tr><td width="30%">用户名</td><td><input type="text" name="UserName" size="20" maxlength="50"></td></tr>
<tr><td>&nbsp;</td><td><input type="submit" value="下一步"></td></tr>
</table>
</form>
[/输入用户名]
[输入答案]
<form method="post" action="GetPass.aspx?action=ChkAnswer">
<input type="hidden" name="UserName" value="{用户名}">
<input type="hidden" name="Question" value="{密码问题}">
<table width="60%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th colspan="2">取回密码 第二步：回答密码问题</th></tr>
<tr><td width="30%">用户名</td><td>{用户名}</td></tr>
<tr><td>密码问题</td><td>{密码问题}</td></tr>
<tr><td>密码答案</td><td><input type="text" name="Answer" size="20" maxlength="50"></td></tr>
<tr><td>&nbsp;</td><td><input type="submit" value="下一步"></td></tr>
</table>
</form>
[/输入答案]
[更改密码]
<form method="post" action="GetPass.aspx?action=ChangePass">
<input type="hidden" name="UserName" value="{用户名}">
<input type="hidden" name="Question" value="{密码问题}">
<input type="hidden" name="Answer" value="{密码答案}">
<table width="60%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th colspan="2">取回密码 第三步：设置新密码</th></tr>
<tr><td width="30%">用户名</td><td>{用户名}</td></tr>
<tr><td>新密码</td><td><input type="password" name="Password" size="20" maxlength="50"></td></tr>
<tr><td>确认新密码</td><td><input type="password" name="ChkPassword" size="20" maxlength="50"></td></tr>
<tr><td>&nbsp;</td><td><input type="submit" value="更改密码"></td></tr>
</table>
</form>
[/更改密码]
[提示信息]
您的密码已经更改成功，请使用新密码<a href="Login.aspx">登录</a>论坛。
[/提示信息]' WHERE ID = 1

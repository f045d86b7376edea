UPDATE [Template] SET [Login] = N'[登录页面]
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td><a href="Index.aspx">{论坛名称}</a> → {页面名称}</td></tr>
</table>
<form name="LoginForm" method="post" action="Login.aspx?Action=Chk">
<table width="60%" align="center" cellspacing="1" cellpadding="5" border="1">
<tr><th colspan="2" align="left">用户登录</th></tr>
<tr><td width="30%">用户名</td><td><input type="text" name="UserName" size="20" maxlength="20"> <a href="Register.aspx">没有注册？</a></td></tr>
<tr><td>密　码</td><td><input type="password" name="Password" size="20" maxlength="50"> <a href="GetPass.aspx">忘记密码？</a></td></tr>
<tr><td>验证码</td><td><input type="text" name="ValidateCode" size="6" maxlength="4"> <img src="Image.aspx" alt="验证码" align="absmiddle" onclick="this.src=''Image.aspx?''+Math.random();" style="cursor:pointer" title="看不清，点击换一张"></td></tr>
<tr><td>Cookie 保存</td><td><select name="CookieDate">
<option value="0" selected>不保存</option>
<option value="1">保存一天</option>
<option value="30">保存一月</option>
<option value="365">保存一年</option>
</select></td></tr>
<tr><td>登录方式</td><td><input type="radio" name="IsHidden" value="0" checked>正常登录 <input type="radio" name="IsHidden" value="1">隐身登录</td></tr>
<tr><td colspan="2" align="center"><input type="submit" value="登 录"> <input type="reset" value="重 填"></td></tr>
</table>
</form>
[/登录页面]
[登录成功]
<b>{用户名}</b>，登录成功！欢迎您回到论坛。<br><br>
<a href="Index.aspx">进入论坛首页</a> | <a href="Config.aspx">进入控制面板</a>
[/登录成功]
[登录失败]
登录失败：您的用户名并不存在，或者您的密码错误，或者您的帐号已被管理员锁定。<br><br>
<a href="Login.aspx">重新登录</a> | <a href="GetPass.aspx">取回密码</a>
[/登录失败]
[退出信息]
您已经退出论坛，欢迎下次再来！<br><br>
<a href="Index.aspx">返回论坛首页</a> | <a href="Login.aspx">重新登录</a>
[/退出信息]' WHERE ID = 1

UPDATE [Template] SET [Register] = N'[用户注册]
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td><a href="Index.aspx">{论坛名称}</a> → {页面名称}</td></tr>
</table>
<form name="RegForm" method="post" action="Register.aspx?Action=Save">
<table width="80%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th colspan="2" align="left">新用户注册（带 * 的必须填写）</th></tr>
<tr><td width="25%">用户名 *</td><td><input type="text" name="UserName" size="20" maxlength="12"> 不超过 12 个字节（一个汉字算 2 个），可用中文、英文字母、数字与下划线</td></tr>
<tr><td>密码 *</td><td><input type="password" name="Password" size="20" maxlength="50"></td></tr>
<tr><td>确认密码 *</td><td><input type="password" name="ChkPassword" size="20" maxlength="50"></td></tr>
<tr><td>Email *</td><td><input type="text" name="Email" size="30" maxlength="100"></td></tr>
<tr><td>密码问题 *</td><td><input type="text" name="Question" size="30" maxlength="100"> 忘记密码时用来取回密码</td></tr>
<tr><td>问题答案 *</td><td><input type="text" name="Answer" size="30" maxlength="50"></td></tr>
<tr><th colspan="2" align="left">个人资料（可以不填）</th></tr>
<tr><td>性别</td><td><input type="radio" name="Sex" value="男" checked>男 <input type="radio" name="Sex" value="女">女</td></tr>
<tr><td>生日</td><td><input type="text" name="Year" size="4" maxlength="4" value="1980">年 <input type="text" name="Month" size="2" maxlength="2" value="1">月 <input type="text" name="Day" size="2" maxlength="2" value="1">日</td></tr>
<tr><td>来自</td><td><input type="text" name="From" size="30" maxlength="100"></td></tr>
<tr><td>主页</td><td><input type="text" name="Homepage" size="40" maxlength="255" value=""></td></tr>
<tr><td>OICQ</td><td><input type="text" name="OICQ" size="20" maxlength="20"></td></tr>
<tr><td>ICQ</td><td><input type="text" name="ICQ" size="20" maxlength="20"></td></tr>
<tr><td>MSN</td><td><input type="text" name="MSN" size="30" maxlength="100"></td></tr>
<tr><td>头像</td><td><select name="face">
<option value="Images/Face/1.gif" selected>头像 1</option>
<option value="Images/Face/2.gif">头像 2</option>
<option value="Images/Face/3.gif">头像 3</option>
<option value="Images/Face/4.gif">头像 4</option>
<option value="Images/Face/5.gif">头像 5</option>
</select></td></tr>
<tr><td>自定义头像</td><td>地址 <input type="text" name="UserFace" size="40" maxlength="255"> 以 http:// 开头的图片地址，不用请留空<br>
宽度 <input type="text" name="width" size="3" maxlength="3" value="32"> 高度 <input type="text" name="height" size="3" maxlength="3" value="32"> （1 到 120）</td></tr>
<tr><td>签名</td><td><textarea name="Sign" rows="4" cols="60"></textarea></td></tr>
<tr><td colspan="2" align="center"><input type="submit" value="注 册"> <input type="reset" value="重 填"></td></tr>
</table>
</form>
[/用户注册]
[注册成功信息]
<b>{用户名}</b>，恭喜您注册成功！您已经以新用户的身份登录论坛。<br><br>
<a href="Index.aspx">进入论坛首页</a> | <a href="Config.aspx">进入控制面板</a> | <a href="UserModify.aspx">完善个人资料</a>
[/注册成功信息]' WHERE ID = 1

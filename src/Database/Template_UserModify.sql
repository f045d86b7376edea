UPDATE [Template] SET [UserModify] = N'[个人资料]
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td><a href="Index.aspx">{论坛名称}</a> → <a href="Config.aspx">{页面名称}</a> → {动作名称}</td></tr>
</table>
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><td>{控制面版导航}</td></tr>
</table>
<form name="ModifyForm" method="post" action="UserModify.aspx?action=save">
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th colspan="2" align="left">基本资料（带 * 的必须填写）</th></tr>
<tr><td width="25%">原密码 *</td><td><input type="password" name="OldPassword" size="20" maxlength="50"> 修改资料必须输入原密码</td></tr>
<tr><td>新密码</td><td><input type="password" name="Newpassword" size="20" maxlength="50"> 不修改请留空</td></tr>
<tr><td>确认新密码</td><td><input type="password" name="ChkNewPassword" size="20" maxlength="50"></td></tr>
<tr><td>密码问题 *</td><td><input type="text" name="Question" value="{密码问题}" size="30" maxlength="100"></td></tr>
<tr><td>密码答案</td><td><input type="text" name="Answer" size="30" maxlength="50"> 不修改请留空</td></tr>
<tr><td>Email *</td><td><input type="text" name="Email" value="{Email}" size="30" maxlength="100"></td></tr>
<tr><td>性别</td><td><input type="radio" name="Sex" value="男" {男}>男 <input type="radio" name="Sex" value="女" {女}>女</td></tr>
<tr><td>生日</td><td><input type="text" name="Year" value="{年}" size="4" maxlength="4">年 <input type="text" name="Month" value="{月}" size="2" maxlength="2">月 <input type="text" name="Day" value="{日}" size="2" maxlength="2">日</td></tr>
<tr><th colspan="2" align="left">头像</th></tr>
<tr><td>选择头像</td><td><select name="face" onchange="document.images.FaceImg.src=this.value;">
<option value="{头像}" selected>当前头像</option>
<option value="Images/Face/1.gif">头像1</option>
<option value="Images/Face/2.gif">头像2</option>
<option value="Images/Face/3.gif">头像3</option>
<option value="Images/Face/4.gif">头像4</option>
<option value="Images/Face/5.gif">头像5</option>
</select> <img name="FaceImg" src="{头像}" alt="" border="0"></td></tr>
<tr><td>自定义头像</td><td><input type="text" name="UserFace" size="40" maxlength="255"> 以 http:// 开头的图片地址，不用请留空</td></tr>
<tr><td>头像宽度</td><td><input type="text" name="Width" value="{宽度}" size="4" maxlength="3"> 高度 <input type="text" name="Height" value="{高度}" size="4" maxlength="3"> （1-120）</td></tr>
<tr><th colspan="2" align="left">联系方式</th></tr>
<tr><td>主页</td><td><input type="text" name="Homepage" value="{主页}" size="40" maxlength="255"></td></tr>
<tr><td>来自</td><td><input type="text" name="From" value="{来自}" size="30" maxlength="100"></td></tr>
<tr><td>OICQ</td><td><input type="text" name="OICQ" value="{OICQ}" size="20" maxlength="20"></td></tr>
<tr><td>ICQ</td><td><input type="text" name="ICQ" value="{ICQ}" size="20" maxlength="20"></td></tr>
<tr><td>MSN</td><td><input type="text" name="MSN" value="{MSN}" size="30" maxlength="100"></td></tr>
<tr><td>个人签名</td><td><textarea name="Sign" rows="5" cols="60">{个人签名}</textarea></td></tr>
<tr><td>&nbsp;</td><td><input type="submit" value="保存资料"> <input type="reset" value="重 写"></td></tr>
</table>
</form>
[/个人资料]
[提示信息]
您的个人资料已经修改成功。<a href="Config.aspx">返回控制面板</a>
[/提示信息]' WHERE ID = 1

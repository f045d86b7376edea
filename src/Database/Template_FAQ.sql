UPDATE [Template] SET [FAQ] = N'[论坛帮助]
<table width="98%" align="center" cellspacing="0" cellpadding="4" border="0">
<tr><td><a href="Index.aspx">{论坛名称}</a> → {页面名称}</td></tr>
</table>
<table width="98%" align="center" cellspacing="1" cellpadding="4" border="1">
<tr><th align="left">论坛帮助</th></tr>
<tr><td><b>怎样注册？</b><br>点击页面上方的“<a href="Register.aspx">注册</a>”，填写用户名、密码、密码问题与答案、Email 等资料即可。用户名不超过 12 个字节（一个汉字算 2 个），可以使用中文、英文字母、数字与下划线，不能有空格和 - . / 等符号。</td></tr>
<tr><td><b>怎样登录与退出？</b><br>点击“<a href="Login.aspx">登录</a>”，输入用户名与密码。退出时点击“退出”。</td></tr>
<tr><td><b>忘记了密码怎么办？</b><br>使用“<a href="GetPass.aspx">忘记密码</a>”：输入用户名，回答注册时设置的密码问题，答对后即可设置新密码。</td></tr>
<tr><td><b>怎样修改个人资料？</b><br>登录后进入“<a href="Config.aspx">控制面板</a>”，点击“<a href="UserModify.aspx">编辑用户资料</a>”。修改资料需要输入原密码。</td></tr>
<tr><td><b>怎样发贴与回贴？</b><br>进入版块后点击“发表新贴”，或在贴子页面点击“回复”。发贴需要相应的用户权限。</td></tr>
<tr><td><b>什么是短信息？</b><br>短信息是会员之间的站内信件，在“<a href="Message.aspx?Action=Inbox">短消息</a>”中收发。</td></tr>
<tr><td><b>积分、金钱与魅力是什么？</b><br>发贴、回贴、被加为精华都会增加积分与金钱；贴子被删除会扣除相应的积分。</td></tr>
<tr><td><b>在哪里查看论坛的统计与会员？</b><br>见“<a href="Default.aspx">论坛统计</a>”、“<a href="UserList.aspx">会员列表</a>”与“<a href="Online.aspx?Action=1">在线用户</a>”。</td></tr>
</table>
[/论坛帮助]' WHERE ID = 1

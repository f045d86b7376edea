<%@ Page Language="vb" AutoEventWireup="false" Inherits="ObvoTor.Forum.Admin.Admin_Database" %>
<body>
<form id="Form1" method="post" runat="server">
<% If Request("Action") = "CompressData" Then %>
<table width="95%" border="0" cellspacing="1" cellpadding="3" align="center" class="tableBorder">
	<tr><th align="left">&nbsp;压缩数据库</th></tr>
	<tr>
		<td class="Forumrow">压缩数据库可以释放数据库中未使用的空间。压缩前请先备份数据库。</td>
	</tr>
	<tr>
		<td class="forumRowHighlight" align="center"><input type="submit" id="Submit1" runat="server" value="压缩数据库"></td>
	</tr>
</table>
<% Else %>
<table width="95%" border="0" cellspacing="1" cellpadding="3" align="center" class="tableBorder">
	<tr><th colspan="2" align="left">&nbsp;备份数据库</th></tr>
	<tr>
		<td width="25%" class="Forumrow"><b>备份文件路径</b></td>
		<td width="75%" class="Forumrow"><asp:TextBox id="txtpath" runat="server" Columns="60"></asp:TextBox></td>
	</tr>
	<tr>
		<td class="forumRowHighlight" colspan="2" align="center"><input type="submit" id="Submit3" runat="server" value="备份数据库"></td>
	</tr>
</table>
<% End If %>
<div align="center"><asp:Label id="Label1" runat="server"></asp:Label></div>
</form>
</body>
</html>

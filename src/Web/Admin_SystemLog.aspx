<%@ Page Language="vb" AutoEventWireup="false" Inherits="ObvoTor.Forum.Web.Admin_SystemLog" %>
<body>
<form id="Form1" method="post" runat="server">
<table width="95%" border="0" cellspacing="1" cellpadding="3" align="center" class="tableBorder">
	<tr>
		<th colspan="5" align="left">&nbsp;系统日志
			&nbsp;&nbsp;<select id="Board" runat="server" onchange="if(this.value!='')location.href='Admin_SystemLog.aspx?LogType='+this.value;">
				<option value="" selected="selected">选择日志类型</option>
				<option value="2">后台管理日志</option>
				<option value="1">论坛操作日志</option>
			</select>
		</th>
	</tr>
	<tr>
		<td class="bodytitle" align="center">事件内容</td>
		<td class="bodytitle" align="center" width="18%">时间</td>
		<td class="bodytitle" align="center" width="14%">IP</td>
		<td class="bodytitle" align="center" width="12%">操作人</td>
		<td class="bodytitle" align="center" width="6%">选择</td>
	</tr>
	<%= MakeSearch() %>
	<tr>
		<td class="forumRowHighlight" colspan="5" align="center">
			<input type="submit" name="Submit" value="删除" onclick="return confirm('确定删除选中的日志吗?');">
			&nbsp;<input type="submit" name="Submit" value="清空事件" onclick="return confirm('确定清空日志吗?两天内的日志会被保留。');">
		</td>
	</tr>
</table>
</form>
</body>
</html>

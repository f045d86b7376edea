<%@ Page Language="vb" AutoEventWireup="false" Inherits="ObvoTor.Forum.Web.Admin_ServerInfo" %>
<body>
<form id="Form1" method="post" runat="server">
<table width="95%" border="0" cellspacing="1" cellpadding="3" align="center" class="tableBorder">
	<tr><th colspan="4" align="left">&nbsp;服务器信息</th></tr>
	<tr>
		<td width="20%" class="Forumrow">服务器名称</td>
		<td width="30%" class="Forumrow"><asp:Label id="MachineName" runat="server"></asp:Label></td>
		<td width="20%" class="Forumrow">服务器域名</td>
		<td width="30%" class="Forumrow"><asp:Label id="Serv_Name" runat="server"></asp:Label></td>
	</tr>
	<tr>
		<td class="Forumrow">服务器IP地址</td>
		<td class="Forumrow"><asp:Label id="IP" runat="server"></asp:Label></td>
		<td class="Forumrow">服务器端口</td>
		<td class="Forumrow"><asp:Label id="Port" runat="server"></asp:Label></td>
	</tr>
	<tr>
		<td class="Forumrow">系统语言</td>
		<td class="Forumrow"><asp:Label id="EnglishName" runat="server"></asp:Label></td>
		<td class="Forumrow">.NET 版本</td>
		<td class="Forumrow"><asp:Label id="Net_Version" runat="server"></asp:Label></td>
	</tr>
	<tr>
		<td class="Forumrow">服务器时间</td>
		<td class="Forumrow"><asp:Label id="Ser_Time" runat="server"></asp:Label></td>
		<td class="Forumrow">服务器时区</td>
		<td class="Forumrow">GMT <asp:Label id="Ser_area" runat="server"></asp:Label></td>
	</tr>
	<tr>
		<td class="Forumrow">操作系统</td>
		<td class="Forumrow"><asp:Label id="OS" runat="server"></asp:Label></td>
		<td class="Forumrow">IE 版本</td>
		<td class="Forumrow"><asp:Label id="IE" runat="server"></asp:Label></td>
	</tr>
	<tr>
		<td class="Forumrow">Web 服务器</td>
		<td class="Forumrow"><asp:Label id="IIS" runat="server"></asp:Label></td>
		<td class="Forumrow">开机运行时间（小时）</td>
		<td class="Forumrow"><asp:Label id="TickCount" runat="server"></asp:Label></td>
	</tr>
	<tr>
		<td class="Forumrow">脚本超时时间（秒）</td>
		<td class="Forumrow"><asp:Label id="Ser_TimeOut" runat="server"></asp:Label></td>
		<td class="Forumrow">分区信息</td>
		<td class="Forumrow"><asp:Label id="Lj_Dir" runat="server"></asp:Label></td>
	</tr>
	<tr>
		<td class="Forumrow">程序所在位置</td>
		<td class="Forumrow"><asp:Label id="Su_PATH" runat="server"></asp:Label></td>
		<td class="Forumrow">本文件位置</td>
		<td class="Forumrow"><asp:Label id="Exec_PATH" runat="server"></asp:Label></td>
	</tr>
	<tr>
		<td class="Forumrow">系统目录</td>
		<td class="Forumrow"><asp:Label id="SystemRoot" runat="server"></asp:Label></td>
		<td class="Forumrow">程序文件目录</td>
		<td class="Forumrow"><asp:Label id="ProgramFiles" runat="server"></asp:Label></td>
	</tr>
	<tr><th colspan="4" align="left">&nbsp;处理器与内存</th></tr>
	<tr>
		<td class="Forumrow">CPU 个数</td>
		<td class="Forumrow"><asp:Label id="Cpu_Count" runat="server"></asp:Label></td>
		<td class="Forumrow">CPU 类型</td>
		<td class="Forumrow"><asp:Label id="Cpu_Type" runat="server"></asp:Label></td>
	</tr>
	<tr>
		<td class="Forumrow">CPU 级别</td>
		<td class="Forumrow"><asp:Label id="Cpu_Level" runat="server"></asp:Label></td>
		<td class="Forumrow">处理器体系结构</td>
		<td class="Forumrow"><asp:Label id="Cpu_OEMID" runat="server"></asp:Label></td>
	</tr>
	<tr>
		<td class="Forumrow">页面大小</td>
		<td class="Forumrow"><asp:Label id="Cpu_Pagesize" runat="server"></asp:Label></td>
		<td class="Forumrow">已使用内存</td>
		<td class="Forumrow"><asp:Label id="Memory_OnUse" runat="server"></asp:Label></td>
	</tr>
	<tr>
		<td class="Forumrow">物理内存（MB）</td>
		<td class="Forumrow"><asp:Label id="Memory_Count" runat="server"></asp:Label></td>
		<td class="Forumrow">可用物理内存（MB）</td>
		<td class="Forumrow"><asp:Label id="Memory_CanUse" runat="server"></asp:Label></td>
	</tr>
	<tr>
		<td class="Forumrow">交换文件（MB）</td>
		<td class="Forumrow"><asp:Label id="Memory_J_Count" runat="server"></asp:Label></td>
		<td class="Forumrow">可用交换文件（MB）</td>
		<td class="Forumrow"><asp:Label id="Memory_J_Can" runat="server"></asp:Label></td>
	</tr>
	<tr>
		<td class="Forumrow">虚拟内存（MB）</td>
		<td class="Forumrow"><asp:Label id="Memory_Su" runat="server"></asp:Label></td>
		<td class="Forumrow">可用虚拟内存（MB）</td>
		<td class="Forumrow"><asp:Label id="Memory_Su_CanUse" runat="server"></asp:Label></td>
	</tr>
	<tr>
		<td class="Forumrow">CPU 详细信息</td>
		<td class="Forumrow" colspan="3"><asp:Button id="Button1" runat="server" Text="查看CPU信息"></asp:Button></td>
	</tr>
</table>
<asp:Repeater id="Repeater1" runat="server">
	<HeaderTemplate>
<br>
<table width="95%" border="0" cellspacing="1" cellpadding="3" align="center" class="tableBorder">
	<tr>
		<th>序号</th>
		<th>处理器ID</th>
		<th>描述</th>
		<th>当前频率</th>
		<th>最大频率</th>
		<th>二级缓存大小</th>
		<th>二级缓存速度</th>
	</tr>
	</HeaderTemplate>
	<ItemTemplate>
	<tr>
		<td class="Forumrow" align="center"><%# DataBinder.Eval(Container.DataItem, "CpuNum") %></td>
		<td class="Forumrow"><%# DataBinder.Eval(Container.DataItem, "ProcessorID") %></td>
		<td class="Forumrow"><%# DataBinder.Eval(Container.DataItem, "Description") %></td>
		<td class="Forumrow"><%# DataBinder.Eval(Container.DataItem, "CurrentClockSpeed") %></td>
		<td class="Forumrow"><%# DataBinder.Eval(Container.DataItem, "MaxClockSpeed") %></td>
		<td class="Forumrow"><%# DataBinder.Eval(Container.DataItem, "L2CacheSize") %></td>
		<td class="Forumrow"><%# DataBinder.Eval(Container.DataItem, "L2CacheSpeed") %></td>
	</tr>
	</ItemTemplate>
	<FooterTemplate>
</table>
	</FooterTemplate>
</asp:Repeater>
<br>
<table width="95%" border="0" cellspacing="1" cellpadding="3" align="center" class="tableBorder">
	<tr><th colspan="4" align="left">&nbsp;组件支持情况</th></tr>
	<tr>
		<td width="20%" class="Forumrow">AdoDB.RecordSet</td>
		<td width="30%" class="Forumrow"><asp:Label id="Access" runat="server"></asp:Label></td>
		<td width="20%" class="Forumrow">Scripting.FileSystemObject</td>
		<td width="30%" class="Forumrow"><asp:Label id="FSO" runat="server"></asp:Label></td>
	</tr>
	<tr>
		<td class="Forumrow">JMail.SMTPMail</td>
		<td class="Forumrow"><asp:Label id="Jmail" runat="server"></asp:Label></td>
		<td class="Forumrow">CDONTS.NewMail</td>
		<td class="Forumrow"><asp:Label id="CDONTS" runat="server"></asp:Label></td>
	</tr>
	<tr>
		<td class="Forumrow">Persits.MailSender</td>
		<td class="Forumrow"><asp:Label id="AspEmail" runat="server"></asp:Label></td>
		<td class="Forumrow">SmtpMail.SmtpMail.1</td>
		<td class="Forumrow"><asp:Label id="SmtpMail" runat="server"></asp:Label></td>
	</tr>
	<tr>
		<td class="Forumrow">LyfUpload.UploadFile</td>
		<td class="Forumrow"><asp:Label id="LyfUpload" runat="server"></asp:Label></td>
		<td class="Forumrow">Persits.Upload</td>
		<td class="Forumrow"><asp:Label id="AspUpload" runat="server"></asp:Label></td>
	</tr>
	<tr>
		<td class="Forumrow">aspcn.Upload</td>
		<td class="Forumrow" colspan="3"><asp:Label id="AspCN" runat="server"></asp:Label></td>
	</tr>
	<tr>
		<td class="Forumrow">其他组件检测</td>
		<td class="Forumrow" colspan="3">
			<input type="text" id="ObjID" runat="server" size="30">
			<input type="submit" id="Submit1" runat="server" value="检测">
			<asp:Label id="CkObj" runat="server"></asp:Label>
		</td>
	</tr>
	<tr>
		<td class="forumRowHighlight" colspan="4" align="center">
			本页占用内存：<asp:Label id="UseMonery" runat="server"></asp:Label> KB
			&nbsp;&nbsp;页面执行时间：<asp:Label id="UseTime" runat="server"></asp:Label> 毫秒
		</td>
	</tr>
</table>
</form>
</body>
</html>

<%@ Page Language="vb" AutoEventWireup="false" Inherits="ObvoTor.UploadFiles" %><html>
<head>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<title>上传文件</title>
<link rel="stylesheet" type="text/css" href="Images/style.css">
</head>
<body style="margin:2px">
<form id="UploadForm" method="post" enctype="multipart/form-data" runat="server">
<asp:DropDownList id="DropDownList1" runat="server">
<asp:ListItem Value="0">图片(.jpg/.gif/.bmp)</asp:ListItem>
<asp:ListItem Value="1">RealPlayer(.rm/.rmvb)</asp:ListItem>
<asp:ListItem Value="2">视频(.avi)</asp:ListItem>
<asp:ListItem Value="3">Flash(.swf)</asp:ListItem>
<asp:ListItem Value="4">Flash视频(.flv)</asp:ListItem>
<asp:ListItem Value="5">压缩包(.zip)</asp:ListItem>
<asp:ListItem Value="6">压缩包(.rar)</asp:ListItem>
<asp:ListItem Value="7">其他文件</asp:ListItem>
</asp:DropDownList>
<input type="file" id="File1" runat="server" size="30">
<asp:Button id="bntimgFtp" runat="server" Text="上 传"></asp:Button>
</form>
</body>
</html>

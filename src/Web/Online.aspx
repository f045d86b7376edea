<%@ Page Language="vb" AutoEventWireup="false" Inherits="ObvoTor.Forum.Web.Online" %><html>
<head>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<title>在线用户</title>
<link rel="stylesheet" type="text/css" href="Images/style.css">
</head>
<body style="margin:2px">
<%=HTML%>
</body>
</html>

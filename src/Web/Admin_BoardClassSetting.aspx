<%@ Page Language="vb" AutoEventWireup="false" Inherits="ObvoTor.Forum.Web.Admin_BoardClassSetting" %>
<body>
<%= BoardSetting() %>
</body>
</html>

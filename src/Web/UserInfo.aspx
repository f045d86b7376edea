<%@ Page Language="vb" AutoEventWireup="false" Inherits="ObvoTor.Forum.Web.UserInfo" %><%=HTML%>

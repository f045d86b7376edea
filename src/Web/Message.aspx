<%@ Page Language="vb" AutoEventWireup="false" Inherits="ObvoTor.Forum.Web.Message" %><%=HTML%>

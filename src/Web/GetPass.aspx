<%@ Page Language="vb" AutoEventWireup="false" Inherits="ObvoTor.Forum.Web.GetPass" %><%=HTML%>

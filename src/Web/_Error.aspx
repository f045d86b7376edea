<%@ Page Language="vb" AutoEventWireup="false" Inherits="ObvoTor.Forum.Web._Error" %><%=HTML%>

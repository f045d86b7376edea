<%@ Page Language="vb" AutoEventWireup="false" Inherits="ObvoTor.Forum.Web.JumpBoard" ContentType="text/javascript" %><%=HTML%>

<%@ Page Language="vb" AutoEventWireup="false" Inherits="ObvoTor.Forum.Web.JumpBoard" ContentType="text/javascript; charset=utf-8" %><%=HTML%>

<%@ Page Language="vb" AutoEventWireup="false" Inherits="ObvoTor.Forum.Web.FavList" %><%=HTML%>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.FileViewFrameset" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Frameset//EN">
<html>
<head>
  <title>File</title>
</head>
<frameset rows="40,*" border="0" frameborder="0" framespacing="0">
  <frame name="header" src="FileViewHeader.aspx?idpath=<%= HttpUtility.UrlEncode(idpath) %>&path=<%= encodedPath %>&style=<%= HttpUtility.UrlEncode(Request.QueryString["style"] + "") %>&ftbName=<%= HttpUtility.UrlEncode(Request.QueryString["ftbName"] + "") %>" scrolling="no" frameborder="0" noresize>
  <frame name="viewer" src="<%= path %>" frameborder="0">
</frameset>
</html>

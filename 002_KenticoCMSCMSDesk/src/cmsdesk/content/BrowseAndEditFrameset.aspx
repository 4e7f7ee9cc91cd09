<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.BrowseAndEditFrameset" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Frameset//EN">
<html>
<head>
  <title>Browse and edit</title>
</head>
<frameset rows="<%= headerSize %>,*" border="0" frameborder="0" framespacing="0">
  <frame name="header" src="empty.aspx?idpath=<%= HttpUtility.UrlEncode(idpath + "") %>&culture=<%= HttpUtility.UrlEncode(cultureCode) %>&mode=<%= HttpUtility.UrlEncode(Request.QueryString["mode"] + "") %>&classname=<%= HttpUtility.UrlEncode(Request.QueryString["classname"] + "") %>&closeandupdate=<%= HttpUtility.UrlEncode(Request.QueryString["closeandupdate"] + "") %>" scrolling="no" frameborder="0" noresize>
  <frame name="details" src="<%= targetUrl %>" frameborder="0">
</frameset>
</html>

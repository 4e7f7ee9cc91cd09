<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ContentFrameset" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Frameset//EN">
<html>
<head>
  <title>Content</title>
</head>
<frameset rows="84,*" border="0" frameborder="0" framespacing="0">
  <frame name="header" src="menu.aspx?style=<%= HttpUtility.UrlEncode(style) %>&idpath=<%= HttpUtility.UrlEncode(listingIDPath) %>&ExpandMode=<%= HttpUtility.UrlEncode(Request.QueryString["expandmode"] + "") %>&ExpandIDPath=<%= HttpUtility.UrlEncode(Request.QueryString["expandidpath"] + "") %>" scrolling="no" frameborder="0" noresize>
  <frameset cols="240,*,0" border="0" frameborder="0" framespacing="0">
    <frame name="tree" src="tree.aspx?ExpandIDPath=<%= HttpUtility.UrlEncode(Request.QueryString["expandidpath"] + "") %>" frameborder="0">
    <frame name="details" src="<%= detailsUrl %>" frameborder="0">
    <frame name="treedata" src="blank.htm" frameborder="0" noresize>
  </frameset>
</frameset>
</html>

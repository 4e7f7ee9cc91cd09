<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.SelectNodeFrameset" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Frameset//EN">
<html>
<head>
  <title><%= mtitle %></title>
</head>
<frameset rows="64,*,60,0" border="0" frameborder="0" framespacing="0">
  <frame name="header" src="SelectNodeMenu.aspx?<%= Request.QueryString %>" scrolling="no" frameborder="0" noresize>
<%= frame %>
  <frame name="details" src="blank.htm" frameborder="0">
  <frame name="treedata" src="blank.htm" frameborder="0" noresize>
</frameset>
</html>

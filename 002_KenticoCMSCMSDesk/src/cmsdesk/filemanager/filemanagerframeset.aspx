<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.FileManagerFrameset" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Frameset//EN">
<html>
<head>
  <title>File manager</title>
</head>
<frameset rows="84,*" border="0" frameborder="0" framespacing="0">
  <frame name="header" src="FileManagerMenu.aspx?<%= Request.QueryString %>" scrolling="no" frameborder="0" noresize>
  <frameset cols="240,*,0" border="0" frameborder="0" framespacing="0">
    <frame name="tree" src="FileManagerTree.aspx?<%= Request.QueryString %>" frameborder="0">
    <frame name="details" src="blank.htm" frameborder="0">
    <frame name="treedata" src="blank.htm" frameborder="0" noresize>
  </frameset>
</frameset>
</html>

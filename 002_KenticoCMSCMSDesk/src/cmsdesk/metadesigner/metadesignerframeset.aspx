<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.MetaDesignerFrameset" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Frameset//EN">
<html>
<head>
  <title>Meta designer</title>
</head>
<frameset rows="84,*" border="0" frameborder="0" framespacing="0">
  <frame name="header" src="DesignerMenu.aspx" scrolling="no" frameborder="0" noresize>
  <frameset cols="240,*,0" border="0" frameborder="0" framespacing="0">
    <frame name="tree" src="DesignerTree.aspx" frameborder="0">
    <frame name="details" src="blank.htm" frameborder="0">
    <frame name="treedata" src="blank.htm" frameborder="0" noresize>
  </frameset>
</frameset>
</html>

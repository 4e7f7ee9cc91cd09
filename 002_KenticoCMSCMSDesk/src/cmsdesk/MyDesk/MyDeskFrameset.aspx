<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.MyDeskFrameset" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Frameset//EN">
<html>
<head>
  <title>My desk</title>
</head>
<frameset rows="64,*" border="0" frameborder="0" framespacing="0">
  <frame name="header" src="MyDeskMenu.aspx" scrolling="no" frameborder="0" noresize>
  <frameset cols="220,*" border="0" frameborder="0" framespacing="0">
    <frame name="left" src="MyDeskLeft.aspx" frameborder="0">
    <frame name="details" src="ListMyDocuments.aspx" frameborder="0">
  </frameset>
</frameset>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ForumFrameset" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Frameset//EN">
<html>
<head>
  <title>Forums</title>
</head>
<frameset rows="64,*" border="0" frameborder="0" framespacing="0">
  <frame name="menu" src="ForumsMenu.aspx" scrolling="no" frameborder="0" noresize>
  <frame name="details" src="ForumGroupList.aspx" frameborder="0">
</frameset>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.StagingFrameset" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Frameset//EN">
<html>
<head>
  <title>Content staging</title>
</head>
<frameset rows="64,*" border="0" frameborder="0" framespacing="0">
  <frame name="menu" src="StagingMenu.aspx" scrolling="no" frameborder="0" noresize>
  <frame name="working" src="ManageServers.aspx" frameborder="0">
</frameset>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.PermissionsFrameset" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Frameset//EN">
<html>
<head>
  <title>Permissions</title>
</head>
<frameset rows="64,*" border="0" frameborder="0" framespacing="0">
  <frame name="menu" src="permissionsmenu.aspx?<%= Request.QueryString %>" scrolling="no" frameborder="0" noresize>
  <frame name="details" src="blank.htm" frameborder="0">
</frameset>
</html>

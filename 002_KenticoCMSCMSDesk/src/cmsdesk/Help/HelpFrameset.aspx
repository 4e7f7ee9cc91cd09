<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.HelpFrameset" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Frameset//EN">
<html>
<head>
  <title>Help</title>
</head>
<frameset rows="40,*" border="0" frameborder="0" framespacing="0">
  <frame name="header" src="HelpHeader.aspx?<%= Request.QueryString %>" scrolling="no" frameborder="0" noresize>
  <frame name="help" src="blank.htm" frameborder="0">
</frameset>
</html>

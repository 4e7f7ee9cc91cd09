<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.defaultMain" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Frameset//EN">
<html>
<head>
  <title>CMS Desk</title>
</head>
<frameset rows="64,*,<%= trialHeight %>" border="0" frameborder="0" framespacing="0">
  <frame name="header" src="Header.aspx?<%= Request.QueryString %>" scrolling="no" frameborder="0" noresize>
  <frame name="desktop" src="blank.htm" frameborder="0">
  <frame name="trial" src="trial.aspx" scrolling="no" frameborder="0" noresize>
</frameset>
</html>

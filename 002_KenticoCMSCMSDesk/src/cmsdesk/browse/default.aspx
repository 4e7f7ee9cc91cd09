<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.defaultBrowse" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Frameset//EN">
<html>
<head>
  <title>Browse</title>
</head>
<frameset rows="64,*" border="0" frameborder="0" framespacing="0">
  <frame name="menu" src="browsemenu.aspx?<%= Request.QueryString %>" scrolling="no" frameborder="0" noresize>
  <frame name="browse" src="redirBrowse.aspx?target=<%= HttpUtility.UrlEncode(ResolveUrl("~/")) %>" frameborder="0">
</frameset>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ConfigurationFrameset" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Frameset//EN">
<html>
<head>
  <title>Configuration</title>
</head>
<frameset rows="40,*" border="0" frameborder="0" framespacing="0">
  <frame name="menu" src="ConfigurationMenu.aspx" scrolling="no" frameborder="0" noresize>
  <frame name="details" src="CountryList.aspx" frameborder="0">
</frameset>
</html>

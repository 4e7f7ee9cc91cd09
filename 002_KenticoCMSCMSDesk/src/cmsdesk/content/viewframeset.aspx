<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ViewFrameset" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Frameset//EN">
<html>
<head>
  <title>View</title>
</head>
<frameset rows="40,*" border="0" frameborder="0" framespacing="0">
  <frame name="viewheader" src="ViewHeader.aspx?<%= headerParams %>" scrolling="no" frameborder="0" noresize>
  <frame name="viewer" src="blank.htm" frameborder="0">
</frameset>
</html>

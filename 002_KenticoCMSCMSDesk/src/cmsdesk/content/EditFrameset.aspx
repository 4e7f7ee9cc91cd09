<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.EditFrameset" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Frameset//EN">
<html>
<head>
  <title>Edit</title>
</head>
<frameset rows="40,*" border="0" frameborder="0" framespacing="0">
  <frame name="editheader" src="EditHeader.aspx?<%= headerParams %>" scrolling="no" frameborder="0" noresize>
  <frame name="edit" src="<%= url %>" frameborder="0">
</frameset>
</html>

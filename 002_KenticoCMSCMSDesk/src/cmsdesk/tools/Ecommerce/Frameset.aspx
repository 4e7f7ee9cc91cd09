<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.CommerceFrameset" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Frameset//EN">
<html>
<head>
  <title>E-commerce</title>
</head>
<frameset rows="64,*" border="0" frameborder="0" framespacing="0">
  <frame name="menu" src="Menu.aspx" scrolling="no" frameborder="0" noresize>
  <frame name="details" src="Orders/OrderList.aspx" frameborder="0">
</frameset>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ConfigurationMenu" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>ConfigurationMenu</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <cms:BasicTabControl ID="TabControl1" runat="server" />
  </form>
</body>
</html>

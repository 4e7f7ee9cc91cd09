<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.View" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>View</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblRedirect" runat="server" />
    <cms:CMSViewer ID="CMSViewer1" runat="server" />
  </form>
</body>
</html>

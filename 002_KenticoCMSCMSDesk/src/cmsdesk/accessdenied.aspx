<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.AccessDenied" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>AccessDenied</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Label ID="lblResource" runat="server" />
    <asp:Label ID="lblResourceValue" runat="server" />
    <asp:Label ID="lblPermission" runat="server" />
    <asp:Label ID="lblPermissionValue" runat="server" />
  </form>
</body>
</html>

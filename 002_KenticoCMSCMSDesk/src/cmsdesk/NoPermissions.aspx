<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.NoPermissions" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>NoPermissions</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="Label1" runat="server" />
  </form>
</body>
</html>

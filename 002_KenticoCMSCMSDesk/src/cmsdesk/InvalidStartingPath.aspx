<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.InvalidStartingPath" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>InvalidStartingPath</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblErrorInvalidStartingPath" runat="server" />
  </form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.HelpHeader" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>HelpHeader</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:TextBox ID="txtTopic" runat="server" />
    <asp:Label ID="lblHeader" runat="server" />
  </form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.Restore" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>Restore</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Literal ID="ltlLink" runat="server" />
  </form>
</body>
</html>

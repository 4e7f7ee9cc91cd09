<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.CSSStylesEdit" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>CSSStylesEdit</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:TextBox ID="txtStyles" runat="server" TextMode="MultiLine" />
    <asp:Literal ID="ltlScript" runat="server" />
  </form>
</body>
</html>

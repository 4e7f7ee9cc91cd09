<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.EditXMLSchema" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>EditXMLSchema</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Label ID="lblSchema" runat="server" />
    <asp:Label ID="lblGenerate" runat="server" />
    <asp:Button ID="btnGenerate" runat="server" />
    <asp:TextBox ID="txtTableName" runat="server" />
    <asp:TextBox ID="txtSchema" runat="server" TextMode="MultiLine" />
    <asp:Literal ID="ltlScript" runat="server" />
  </form>
</body>
</html>

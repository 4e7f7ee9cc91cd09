<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.EditRelationship" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>EditRelationship</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Panel ID="pnlLeftNode" runat="server">
      <asp:Label ID="lblLeftNode" runat="server" />
    </asp:Panel>
    <asp:Panel ID="pnlRightNode" runat="server">
      <asp:Label ID="lblRightNode" runat="server" />
    </asp:Panel>
    <asp:Button ID="btnOK" runat="server" />
    <asp:DropDownList ID="drpRelationshipName" runat="server" />
    <asp:Label ID="lblRelationshipName" runat="server" />
    <asp:Button ID="btnCancel" runat="server" />
    <asp:Button ID="btnSwitch" runat="server" />
  </form>
</body>
</html>

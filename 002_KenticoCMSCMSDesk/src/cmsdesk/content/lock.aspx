<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.Lock" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>Lock</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Button ID="btnCancel" runat="server" Visible="false" />
    <asp:Literal ID="ltlSetModeScript" runat="server" />
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Panel ID="pnlVersionInfo" runat="server">
      <asp:Label ID="lblVersionNumber" runat="server" />
      <asp:TextBox ID="txtVersionNumber" runat="server" />
      <asp:Label ID="lblVersionComment" runat="server" />
      <asp:TextBox ID="txtVersionComment" runat="server" />
      <asp:Button ID="btnCheckOut" runat="server" />
      <asp:Button ID="btnCheckIn" runat="server" />
      <asp:Button ID="btnUndoCheckOut" runat="server" />
    </asp:Panel>
  </form>
</body>
</html>

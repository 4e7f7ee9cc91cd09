<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.MyDeskLeft" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>MyDeskLeft</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblPanelHeader" runat="server" />
    <asp:Label ID="lblMyDocuments" runat="server" />
    <asp:Label ID="lblMyRecycleBin" runat="server" />
    <asp:Panel ID="pnlWaitingForApproval" runat="server">
      <asp:Label ID="lblWaitingForApproval" runat="server" />
    </asp:Panel>
    <asp:Panel ID="pnlCheckedOutByMe" runat="server">
      <asp:Label ID="lblCheckedOutByMe" runat="server" />
    </asp:Panel>
  </form>
</body>
</html>

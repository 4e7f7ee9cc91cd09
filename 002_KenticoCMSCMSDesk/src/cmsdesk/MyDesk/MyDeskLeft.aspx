<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.MyDeskLeft" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>MyDeskLeft</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblPanelHeader" runat="server" />
    <a href="ListMyDocuments.aspx" target="details"><asp:Label ID="lblMyDocuments" runat="server" /></a>
    <a href="ListMyRecycleBin.aspx" target="details"><asp:Label ID="lblMyRecycleBin" runat="server" /></a>
    <asp:Panel ID="pnlWaitingForApproval" runat="server">
      <a href="ListWaitingForMyApproval.aspx" target="details"><asp:Label ID="lblWaitingForApproval" runat="server" /></a>
    </asp:Panel>
    <asp:Panel ID="pnlCheckedOutByMe" runat="server">
      <a href="ListCheckedOutByMe.aspx" target="details"><asp:Label ID="lblCheckedOutByMe" runat="server" /></a>
    </asp:Panel>
  </form>
</body>
</html>

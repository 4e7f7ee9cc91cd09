<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.StagingMenu" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>StagingMenu</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:HyperLink ID="lnkApproveChanges" runat="server" />
    <asp:HyperLink ID="lnkManageServers" runat="server" />
    <asp:Label ID="lblHeader" runat="server" />
    <cms:BasicTabControl ID="TabControl1" runat="server" />
  </form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.BrowseAndEditEmptyPage" %>
<%@ Register TagPrefix="skm" Namespace="Kentico.CMS.skmMenuControl" Assembly="Kentico.CMS.skmMenuControl" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>BrowseAndEditEmptyPage</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Panel ID="pnlRefreshScript" runat="server"></asp:Panel>
    <asp:Panel ID="pnlEmptyScript" runat="server"></asp:Panel>
    <skm:Menu ID="Menu2" runat="server" />
    <asp:Label ID="lblCulture" runat="server" />
    <asp:DropDownList ID="lstCultures" runat="server" />
    <asp:Literal ID="ltlDeleteScript" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
    <asp:Literal ID="ltlConfirmWindowClose" runat="server" />
  </form>
</body>
</html>

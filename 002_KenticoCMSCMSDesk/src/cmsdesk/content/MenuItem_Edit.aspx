<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.MenuItem_Edit" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>MenuItem_Edit</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Label ID="lblMenuItemID" runat="server" />
    <asp:Label ID="lblMenuItemCaption" runat="server" />
    <asp:Label ID="lblMenuItemOrder" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Label ID="lblMenuItemIDValue" runat="server" />
    <asp:TextBox ID="txtMenuItemCaption" runat="server" />
    <asp:TextBox ID="txtMenuItemOrder" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
    <asp:Label ID="lblMenuItemType" runat="server" />
    <asp:Panel ID="pnlPageTemplate" runat="server">
      <asp:Label ID="lblPageTemplate" runat="server" />
      <asp:TextBox ID="txtPageTemplate" runat="server" />
      <asp:Literal ID="ltlSelectTemplate" runat="server" />
      <asp:Label ID="lblPageTitle" runat="server" />
      <asp:TextBox ID="txtPageTitle" runat="server" />
      <asp:Label ID="lblPageKeywords" runat="server" />
      <asp:TextBox ID="txtPageKeywords" runat="server" />
      <asp:Label ID="lblPageDescription" runat="server" />
      <asp:TextBox ID="txtPageDescription" runat="server" />
    </asp:Panel>
    <asp:Panel ID="pnlPageURL" runat="server">
      <asp:Label ID="lblMenuItemURL" runat="server" />
      <asp:TextBox ID="txtMenuItemURL" runat="server" />
    </asp:Panel>
    <asp:Panel ID="pnlJavaScript" runat="server">
      <asp:Label ID="lblMenuItemJavaScript" runat="server" />
      <asp:TextBox ID="txtMenuItemJavaScript" runat="server" />
    </asp:Panel>
    <asp:DropDownList ID="drpMenuItemType" runat="server" AutoPostBack="True" />
    <asp:Label ID="lblShowInSiteMap" runat="server" />
    <asp:CheckBox ID="chkShowInSiteMap" runat="server" />
  </form>
</body>
</html>

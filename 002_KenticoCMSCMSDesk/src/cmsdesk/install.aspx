<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.install" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>install</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Button ID="btnInstallDB" runat="server" />
    <asp:Label ID="lblExistingDatabaseName" runat="server" />
    <asp:TextBox ID="txtExistingDatabaseName" runat="server" />
    <asp:CheckBox ID="chkCreateDatabaseObjects" runat="server" />
    <asp:Panel ID="pnlStepDatabase" runat="server"></asp:Panel>
    <asp:Label ID="lblUsername" runat="server" />
    <asp:TextBox ID="txtUsername" runat="server" />
    <asp:Label ID="lblPassword" runat="server" />
    <asp:TextBox ID="txtPassword" runat="server" />
    <asp:Label ID="lblServerName" runat="server" />
    <asp:TextBox ID="txtServerName" runat="server" />
    <asp:Label ID="lblCreateDatabaseObjects" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Label ID="lblCompleted" runat="server" />
    <asp:HyperLink ID="lnkCMSDesk" runat="server" />
    <asp:HyperLink ID="lnkWebSite" runat="server" />
    <asp:Panel ID="pnlFinished" runat="server"></asp:Panel>
    <asp:Panel ID="pnlLog" runat="server">
      <asp:Label ID="lblLog" runat="server" />
      <asp:TextBox ID="txtLog" runat="server" />
    </asp:Panel>
    <asp:RadioButton ID="radCreateNew" runat="server" />
    <asp:Label ID="lblCreateNew" runat="server" />
    <asp:TextBox ID="txtNewDatabaseName" runat="server" />
    <asp:RadioButton ID="radUseExisting" runat="server" />
    <asp:Label ID="lblNewDatabaseName" runat="server" />
    <asp:RadioButton ID="radWindowsAuthentication" runat="server" />
    <asp:RadioButton ID="radSQLAuthentication" runat="server" />
    <asp:PlaceHolder ID="plcSQLAuthentication" runat="server"></asp:PlaceHolder>
    <asp:Label ID="lblSQLServer" runat="server" />
    <asp:Label ID="lblDatabase" runat="server" />
    <asp:Label ID="lblServerInfo" runat="server" />
    <asp:Label ID="lblSystemError" runat="server" />
  </form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.install" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>install</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <h2><asp:Label ID="lblHeader" runat="server" /></h2>
    <asp:Label ID="lblSystemError" runat="server" />
    <asp:Label ID="lblError" runat="server" ForeColor="Red" />
    <asp:Panel ID="pnlStepDatabase" runat="server">
      <table>
        <tr><td><asp:Label ID="lblSQLServer" runat="server" /></td><td></td></tr>
        <tr><td><asp:Label ID="lblServerName" runat="server" /></td><td><asp:TextBox ID="txtServerName" runat="server" /> <asp:Label ID="lblServerInfo" runat="server" /></td></tr>
        <tr><td colspan="2"><asp:RadioButton ID="radWindowsAuthentication" runat="server" GroupName="Authentication" /></td></tr>
        <tr><td colspan="2"><asp:RadioButton ID="radSQLAuthentication" runat="server" GroupName="Authentication" Checked="true" /></td></tr>
        <asp:PlaceHolder ID="plcSQLAuthentication" runat="server">
          <tr><td><asp:Label ID="lblUsername" runat="server" /></td><td><asp:TextBox ID="txtUsername" runat="server" /></td></tr>
          <tr><td><asp:Label ID="lblPassword" runat="server" /></td><td><asp:TextBox ID="txtPassword" runat="server" TextMode="Password" /></td></tr>
        </asp:PlaceHolder>
        <tr><td><asp:Label ID="lblDatabase" runat="server" /></td><td></td></tr>
        <tr><td colspan="2"><asp:RadioButton ID="radCreateNew" runat="server" GroupName="Database" Checked="true" /> <asp:Label ID="lblCreateNew" runat="server" /></td></tr>
        <tr><td><asp:Label ID="lblNewDatabaseName" runat="server" /></td><td><asp:TextBox ID="txtNewDatabaseName" runat="server" /></td></tr>
        <tr><td colspan="2"><asp:RadioButton ID="radUseExisting" runat="server" GroupName="Database" /></td></tr>
        <tr><td><asp:Label ID="lblExistingDatabaseName" runat="server" /></td><td><asp:TextBox ID="txtExistingDatabaseName" runat="server" /></td></tr>
        <tr><td colspan="2"><asp:CheckBox ID="chkCreateDatabaseObjects" runat="server" Checked="true" /> <asp:Label ID="lblCreateDatabaseObjects" runat="server" /></td></tr>
        <tr><td colspan="2"><asp:Label ID="lblInfo" runat="server" /></td></tr>
      </table>
      <asp:Button ID="btnInstallDB" runat="server" />
    </asp:Panel>
    <asp:Panel ID="pnlFinished" runat="server" Visible="false">
      <asp:Label ID="lblCompleted" runat="server" /><br />
      <asp:HyperLink ID="lnkCMSDesk" runat="server" NavigateUrl="~/cmsdesk/default.aspx" /><br />
      <asp:HyperLink ID="lnkWebSite" runat="server" NavigateUrl="~/" />
    </asp:Panel>
    <asp:Panel ID="pnlLog" runat="server">
      <asp:Label ID="lblLog" runat="server" /><br />
      <asp:TextBox ID="txtLog" runat="server" TextMode="MultiLine" Rows="10" Columns="80" />
    </asp:Panel>
  </form>
</body>
</html>

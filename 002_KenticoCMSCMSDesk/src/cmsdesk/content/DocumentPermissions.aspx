<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.DocumentPermissions" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>DocumentPermissions</title>
  <script type="text/javascript">
    function AddOperator(idPath) { window.open('DocumentPermissionsAddOperator.aspx?idpath=' + idPath, 'AddOperator', 'width=400,height=400'); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Button ID="btnRemoveOperator" runat="server" />
    <asp:Button ID="btnAddOperator" runat="server" />
    <asp:TextBox ID="txtUpdate" runat="server" />
    <asp:Button ID="btnUpdate" runat="server" />
    <asp:Button ID="btnCancel" runat="server" />
    <asp:LinkButton ID="lnkRestoreInheritance" runat="server" />
    <asp:LinkButton ID="lnkBreakWithCopy" runat="server" />
    <asp:LinkButton ID="lnkBreakWithClear" runat="server" />
    <asp:Panel ID="pnlPermissions" runat="server">
      <asp:Label ID="lblPermissions" runat="server" />
    </asp:Panel>
    <asp:Panel ID="pnlInheritance" runat="server">
      <asp:LinkButton ID="lnkInheritance" runat="server" />
      <asp:Label ID="lblInheritanceInfo" runat="server" />
    </asp:Panel>
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Label ID="lblUsersRoles" runat="server" />
    <asp:ListBox ID="lstOperators" runat="server" AutoPostBack="True" />
    <asp:Label ID="lblFullControl" runat="server" />
    <asp:Label ID="lblAllow" runat="server" />
    <asp:Label ID="lblDeny" runat="server" />
    <asp:CheckBox ID="chkFullControlAllow" runat="server" AutoPostBack="True" />
    <asp:CheckBox ID="chkFullControlDeny" runat="server" AutoPostBack="True" />
    <asp:Label ID="lblRead" runat="server" />
    <asp:Label ID="lblModify" runat="server" />
    <asp:Label ID="lblCreate" runat="server" />
    <asp:Label ID="lblDelete" runat="server" />
    <asp:Label ID="lblDestroy" runat="server" />
    <asp:Label ID="lblExploreTree" runat="server" />
    <asp:Label ID="lblManagePermissions" runat="server" />
    <asp:CheckBox ID="chkReadAllow" runat="server" AutoPostBack="True" />
    <asp:CheckBox ID="chkReadDeny" runat="server" AutoPostBack="True" />
    <asp:CheckBox ID="chkModifyAllow" runat="server" AutoPostBack="True" />
    <asp:CheckBox ID="chkModifyDeny" runat="server" AutoPostBack="True" />
    <asp:CheckBox ID="chkCreateAllow" runat="server" AutoPostBack="True" />
    <asp:CheckBox ID="chkCreateDeny" runat="server" AutoPostBack="True" />
    <asp:CheckBox ID="chkDeleteAllow" runat="server" AutoPostBack="True" />
    <asp:CheckBox ID="chkDeleteDeny" runat="server" AutoPostBack="True" />
    <asp:CheckBox ID="chkDestroyAllow" runat="server" AutoPostBack="True" />
    <asp:CheckBox ID="chkDestroyDeny" runat="server" AutoPostBack="True" />
    <asp:CheckBox ID="chkExploreTreeAllow" runat="server" AutoPostBack="True" />
    <asp:CheckBox ID="chkExploreTreeDeny" runat="server" AutoPostBack="True" />
    <asp:CheckBox ID="chkManagePermissionsAllow" runat="server" AutoPostBack="True" />
    <asp:CheckBox ID="chkManagePermissionsDeny" runat="server" AutoPostBack="True" />
    <asp:Button ID="btnOK" runat="server" />
  </form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.EditRole" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>EditRole</title>
  <script type="text/javascript">
    function GoBack() { location.href = 'RoleList.aspx'; }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Label ID="lblRoleID" runat="server" />
    <asp:Label ID="lblRoleIDValue" runat="server" />
    <asp:Label ID="lblRoleDisplayName" runat="server" />
    <asp:TextBox ID="txtRoleDisplayName" runat="server" />
    <asp:Label ID="lblRoleName" runat="server" />
    <asp:TextBox ID="txtRoleName" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Button ID="btnCancel" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
  </form>
</body>
</html>

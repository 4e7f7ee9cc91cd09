<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.PermissionMatrix" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>PermissionMatrix</title>
  <script type="text/javascript">
    function setPerm(roleId, permissionId, action) { location.href = document.getElementById('pageURL').value + '&action=' + action + '&RoleID=' + roleId + '&PermissionID=' + permissionId; }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Literal ID="ltlMatrix" runat="server" />
    <asp:Literal ID="ltlPageURL" runat="server" />
  </form>
</body>
</html>

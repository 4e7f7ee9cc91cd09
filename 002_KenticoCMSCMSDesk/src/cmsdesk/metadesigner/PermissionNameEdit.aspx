<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.PermissionNameEdit" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>PermissionNameEdit</title>
  <script type="text/javascript">
    function Cancel(classId, resourceId) { location.href = 'PermissionNameList.aspx?classid=' + classId + '&resourceid=' + resourceId; }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblError" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Button ID="btnCancel" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
    <asp:Label ID="lblPermissionID" runat="server" />
    <asp:Label ID="lblPermissionIDValue" runat="server" />
    <asp:Label ID="lblPermissionDisplayName" runat="server" />
    <asp:Label ID="lblPermissionName" runat="server" />
    <asp:TextBox ID="txtPermissionDisplayName" runat="server" />
    <asp:TextBox ID="txtPermissionName" runat="server" />
  </form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.PermissionsMenu" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>PermissionsMenu</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblChooseResource" runat="server" />
    <asp:DropDownList ID="drpResource" runat="server" />
    <asp:Button ID="btnShow" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
  </form>
</body>
</html>

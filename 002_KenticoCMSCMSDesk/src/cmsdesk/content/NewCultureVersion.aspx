<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.NewCultureVersion" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>NewCultureVersion</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Button ID="btnCreateNew" runat="server" />
    <asp:Label ID="lblCreateParentNode" runat="server" />
    <asp:CheckBox ID="chkUseDefault" runat="server" />
  </form>
</body>
</html>

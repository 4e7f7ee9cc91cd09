<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.EditServer" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>EditServer</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Label ID="lblServerID" runat="server" />
    <asp:Label ID="lblServerIDValue" runat="server" />
    <asp:Label ID="lblServerName" runat="server" />
    <asp:TextBox ID="txtServerName" runat="server" />
    <asp:Label ID="lblServerURL" runat="server" />
    <asp:TextBox ID="txtServerURL" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Button ID="btnCancel" runat="server" />
  </form>
</body>
</html>

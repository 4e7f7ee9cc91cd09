<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk._New" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>_New</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Panel ID="Panel1" runat="server">
      <asp:Label ID="lblChooseType" runat="server" />
      <asp:ListBox ID="lstClasses" runat="server" />
      <asp:Button ID="btnOK" runat="server" />
    </asp:Panel>
    <asp:Panel ID="Panel2" runat="server">
      <asp:Label ID="lblNoAllowedChild" runat="server" />
    </asp:Panel>
    <asp:Label ID="lblError" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
  </form>
</body>
</html>

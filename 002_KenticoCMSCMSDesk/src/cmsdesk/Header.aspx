<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.Header" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>Header</title>
  <script type="text/javascript">
    function selTabControlItem(index) { BasicTabControl_SelectTab('TabControl1_tabs', document.getElementById('TabControl1_tabs').getElementsByTagName('td')[index]); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <cms:SignOutButton ID="SignOutButton1" runat="server" />
    <asp:Label ID="lblCurrentUser" runat="server" />
    <asp:Label ID="lblVersion" runat="server" />
    <cms:BasicTabControl ID="TabControl1" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
    <asp:Label ID="lblDBName" runat="server" />
    <asp:Label ID="lblEdition" runat="server" />
  </form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.Menu" %>
<%@ Register TagPrefix="skm" Namespace="Kentico.CMS.skmMenuControl" Assembly="Kentico.CMS.skmMenuControl" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>Menu</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <skm:Menu ID="Menu1" runat="server" />
    <skm:Menu ID="Menu2" runat="server" />
    <skm:Menu ID="Menu3" runat="server" />
    <asp:Literal ID="ltlDeleteScript" runat="server" />
    <asp:DropDownList ID="lstCultures" runat="server" />
    <asp:Label ID="lblCulture" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
    <asp:Literal ID="ltlStyle" runat="server" />
  </form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.AdministrationMenu" %>
<%@ Register TagPrefix="skm" Namespace="Kentico.CMS.skmMenuControl" Assembly="Kentico.CMS.skmMenuControl" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>AdministrationMenu</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <skm:Menu ID="Menu1" runat="server" />
    <asp:Literal ID="ltlDeleteScript" runat="server" />
  </form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.FileManagerMenu" %>
<%@ Register TagPrefix="skm" Namespace="Kentico.CMS.skmMenuControl" Assembly="Kentico.CMS.skmMenuControl" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>FileManagerMenu</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <skm:Menu ID="Menu1" runat="server" />
    <skm:Menu ID="Menu2" runat="server" />
    <asp:Label ID="lblAddress" runat="server" />
    <asp:Literal ID="ltlButton" runat="server" />
    <asp:Literal ID="ltlDeleteScript" runat="server" />
    <asp:TextBox ID="txtStyle" runat="server" />
    <asp:TextBox ID="txtFtbName" runat="server" />
  </form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ShoppingCart" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>ShoppingCart</title>
</head>
<body>
  <form name="loginform" method="post" action="<%= adminurl %>">
    <input type="hidden" name="username" value="<%= adminuser %>" />
    <input type="hidden" name="password" value="<%= adminpass %>" />
  </form>
  <form id="form1" method="post" runat="server">
    <asp:Literal ID="ltlscript" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
  </form>
</body>
</html>

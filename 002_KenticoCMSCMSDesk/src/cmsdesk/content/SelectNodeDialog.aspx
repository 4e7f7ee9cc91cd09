<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.SelectNodeDialog" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>SelectNodeDialog</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblNodeName" runat="server" />
    <asp:Label ID="lblNodeNameValue" runat="server" />
    <asp:Literal ID="ltlButton" runat="server" />
  </form>
</body>
</html>

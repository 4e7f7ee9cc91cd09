<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.AdministrationTreeData" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>AdministrationTreeData</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Literal ID="ltlRender" runat="server" />
  </form>
</body>
</html>

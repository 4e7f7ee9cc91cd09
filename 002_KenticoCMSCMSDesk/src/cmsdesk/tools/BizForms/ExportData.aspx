<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ExportData" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>ExportData</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:DataGrid ID="gridData" runat="server" AutoGenerateColumns="false" />
  </form>
</body>
</html>

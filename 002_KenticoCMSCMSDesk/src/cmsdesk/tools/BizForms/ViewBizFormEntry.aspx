<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ViewBizFormEntry" %>
<%@ Register TagPrefix="form" Namespace="Kentico.CMS.Form" Assembly="Kentico.CMS.Form" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>ViewBizFormEntry</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <form:BizForm ID="Bizform1" runat="server" />
    <asp:Label ID="lblHeader" runat="server" />
  </form>
</body>
</html>

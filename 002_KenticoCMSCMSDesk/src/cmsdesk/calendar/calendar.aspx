<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.CalendarDialog" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>Calendar</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Calendar ID="calDate" runat="server" />
    <asp:TextBox ID="txtTime" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Button ID="btnEmpty" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
  </form>
</body>
</html>

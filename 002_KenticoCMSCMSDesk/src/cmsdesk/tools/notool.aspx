<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.notool" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>notool</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <%= choose %>
  </form>
</body>
</html>

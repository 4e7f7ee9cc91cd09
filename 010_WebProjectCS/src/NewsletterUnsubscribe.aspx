<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebProjectCS.NewsletterUnsubscribe" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>Newsletter</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label id="lblResult" runat="server" />
  </form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.StatusBar" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>StatusBar</title>
</head>
<body>
  <form id="form1" method="post" runat="server">

  </form>
</body>
</html>

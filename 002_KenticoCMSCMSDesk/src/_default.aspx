<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk._default1" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>_default1</title>
</head>
<body>
  <form id="form1" method="post" runat="server">

  </form>
</body>
</html>

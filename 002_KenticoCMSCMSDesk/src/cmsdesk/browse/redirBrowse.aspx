<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.RedirBrowse" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>RedirBrowse</title>
</head>
<body>
  <form id="form1" method="post" runat="server">

  </form>
</body>
</html>

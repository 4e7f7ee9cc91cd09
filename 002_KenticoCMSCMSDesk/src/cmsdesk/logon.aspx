<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.Logon" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>Logon</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <cms:LogonForm ID="LogonForm1" runat="server" />
    <asp:Literal ID="ltlFrameNameScript" runat="server" />
    <asp:Label ID="lblError" runat="server" />
  </form>
</body>
</html>

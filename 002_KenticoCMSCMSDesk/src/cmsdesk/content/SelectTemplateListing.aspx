<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.SelectTemplateListing" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>SelectTemplateListing</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:ListBox ID="lstTemplates" runat="server" AutoPostBack="True" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Button ID="btnCancel" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
    <asp:Label ID="lblSelectTemplate" runat="server" />
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblTemplateName" runat="server" />
    <asp:Literal ID="ltlTemplateDescription" runat="server" />
  </form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.EditTemplateFields" %>
<%@ Register TagPrefix="uc" TagName="TemplateDesigner" Src="~/cmsdesk/metadesigner/templatedesigner.ascx" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>EditTemplateFields</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <uc:TemplateDesigner ID="TemplateDesigner1" runat="server" />
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblError" runat="server" />
  </form>
</body>
</html>

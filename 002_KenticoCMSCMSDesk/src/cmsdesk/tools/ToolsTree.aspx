<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ToolsTree" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>ToolsTree</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Literal ID="ltlRootNode" runat="server" />
    <cms:Tree ID="Tree1" runat="server" RenderPage="ToolsTreeData.aspx" RenderFrame="treedata" />
    <asp:Literal ID="ltlLoadingText" runat="server" />
  </form>
</body>
</html>

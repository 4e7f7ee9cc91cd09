<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.DesignerTree" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>DesignerTree</title>
  <script type="text/javascript" src="../Design/tree.js"></script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Literal ID="ltlRootNode" runat="server" />
    <cms:Tree ID="Tree1" runat="server" RenderPage="DesignerTreeData.aspx" RenderFrame="treedata" />
    <script type="text/javascript">TreeID = 1; LoadingText = document.getElementById("TreeLoadingText").value; PageName = "DesignerTreeData.aspx"; ExpandNode("/", "/");</script>
  </form>
</body>
</html>

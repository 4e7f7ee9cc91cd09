<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.FileManagerTree" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>FileManagerTree</title>
  <script type="text/javascript" src="../Design/tree.js"></script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Literal ID="ltlRootNode" runat="server" />
    <cms:Tree ID="Tree1" runat="server" RenderPage="FileManagerTreeData.aspx" RenderFrame="treedata" />
    <script type="text/javascript">TreeID = 1; LoadingText = document.getElementById("TreeLoadingText").value; PageName = "FileManagerTreeData.aspx"; ExpandNode("/", "/");</script>
  </form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.CMSTreeMenu" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>CMSTreeMenu</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>CMSTreeMenu</h1>
<p>The tree menu of the menu items; the branch of /products/nokia is open.</p>
<cms:CMSTreeMenu id="CMSTreeMenu1" runat="server" SelectNodesPath="/%" HighlightedNodePath="/products/nokia" />
</form>
</body>
</html>

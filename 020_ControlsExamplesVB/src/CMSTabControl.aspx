<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.CMSTabControl" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>CMSTabControl</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>CMSTabControl</h1>
<p>Tabs of the first level menu items, Products selected:</p>
<cms:CMSTabControl id="CMSTabControl1" runat="server" SelectNodesPath="/%" HighlightedNodePath="/products" />
<p>Tabs of the menu items under /products:</p>
<cms:CMSTabControl id="CMSTabcontrol2" runat="server" SelectNodesPath="/products/%" HighlightedNodePath="/products/nokia" />
</form>
</body>
</html>

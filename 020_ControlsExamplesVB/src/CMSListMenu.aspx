<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.CMSListMenu" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>CMSListMenu</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>CMSListMenu</h1>
<p>The menu items as nested lists, styled by CSS: horizontal, vertical and drop-down.</p>
<h3>Horizontal (first level)</h3>
<cms:CMSListMenu id="Horizontal" runat="server" SelectNodesPath="/%" SelectNodesMaxRelativeLevel="1" CSSPrefix="Horizontal" />
<h3>Horizontal (second level under /products)</h3>
<cms:CMSListMenu id="Horizontal1" runat="server" SelectNodesPath="/products/%" SelectNodesMaxRelativeLevel="1" CSSPrefix="Horizontal" />
<h3>Horizontal (highlighted /products)</h3>
<cms:CMSListMenu id="Horizontal2" runat="server" SelectNodesPath="/%" SelectNodesMaxRelativeLevel="1" HighlightedNodePath="/products" CSSPrefix="Horizontal" />
<h3>Vertical</h3>
<cms:CMSListMenu id="Vertical" runat="server" SelectNodesPath="/%" CSSPrefix="Vertical" />
<h3>Drop-down</h3>
<cms:CMSListMenu id="DropDown" runat="server" SelectNodesPath="/%" CSSPrefix="DropDown" />
</form>
</body>
</html>

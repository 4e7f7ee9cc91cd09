<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.TestMenuItemOrder" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>TestMenuItemOrder</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>TestMenuItemOrder</h1>
<p>The menu items of every menu control in the order of MenuItemOrder.</p>
<cms:CMSMenu id="CMSMenu1" runat="server" SelectNodesPath="/%" />
<br style="clear:both" />
<cms:CMSTreeMenu id="CMSTreeMenu1" runat="server" SelectNodesPath="/%" />
<cms:CMSListMenu id="Horizontal" runat="server" SelectNodesPath="/%" SelectNodesMaxRelativeLevel="1" CSSPrefix="Horizontal" />
<cms:CMSTabControl id="CMSTabControl1" runat="server" SelectNodesPath="/%" />
<cms:CMSListMenu id="ListMenu" runat="server" SelectNodesPath="/%" />
</form>
</body>
</html>

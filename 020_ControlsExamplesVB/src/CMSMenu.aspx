<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.CMSMenu" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>CMSMenu</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>CMSMenu</h1>
<p>The DHTML menu of the menu items, laid out vertically; the Products item is highlighted.</p>
<cms:CMSMenu id="CMSMenu1" runat="server" SelectNodesPath="/%" />
</form>
</body>
</html>

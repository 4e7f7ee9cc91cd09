<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.CMSBreadCrumbs" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>CMSBreadCrumbs</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>CMSBreadCrumbs</h1>
<p>The path to the document /products/nokia/Nokia 6230i.</p>
<cms:CMSBreadCrumbs id="CMSBreadCrumbs1" runat="server" SelectNodesPath="/products/nokia/Nokia 6230i" BreadCrumbSeparator="&gt;" />
</form>
</body>
</html>

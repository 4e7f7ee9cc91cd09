<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.CMSViewer" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>CMSViewer</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>CMSViewer</h1>
<p>The article /home/featuredproduct (cms.article) through its XSL transformation cms.article.default.</p>
<cms:CMSViewer id="CMSViewer1" runat="server" SelectNodesPath="/home/featuredproduct" SelectNodesClassName="cms.article" />
</form>
</body>
</html>

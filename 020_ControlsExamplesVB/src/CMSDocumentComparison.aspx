<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.CMSDocumentComparison" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>CMSDocumentComparison</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>CMSDocumentComparison</h1>
<p>Choose products (cms.product) and add them to the comparison.</p>
<cms:CMSDocumentComparison id="CMSDocumentComparison1" runat="server" SelectNodesPath="/products/%" />
</form>
</body>
</html>

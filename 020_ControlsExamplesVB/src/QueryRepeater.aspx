<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.QueryRepeater" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>QueryRepeater</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>QueryRepeater</h1>
<p>Products by the query cms.product.selectlist through the transformation cms.product.preview:</p>
<cms:QueryRepeater id="QueryRepeater1" runat="server" QueryName="cms.product.selectlist" OrderBy="ProductName" TransformationName="cms.product.preview" />
</form>
</body>
</html>

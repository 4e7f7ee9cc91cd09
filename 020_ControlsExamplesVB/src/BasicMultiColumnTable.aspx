<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.BasicMultiColumnTable" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>BasicMultiColumnTable</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>BasicMultiColumnTable</h1>
<p>The products (cms.product) side by side.</p>
<cms:BasicMultiColumnTable id="BasicMultiColumnTable1" runat="server" TableFirstRowCellCSSClass="MulticolumnTableFirstRow" TableFirstColumnCellCssClass="MulticolumnTableFirstColumnCell" />
</form>
</body>
</html>

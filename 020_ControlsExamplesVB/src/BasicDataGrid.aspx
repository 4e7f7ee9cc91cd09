<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.BasicDataGrid" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>BasicDataGrid</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>BasicDataGrid</h1>
<p>Products read by the page through its own SqlConnection (CMSConnectionString).</p>
<cms:BasicDataGrid id="BasicDataGrid1" runat="server" />
</form>
</body>
</html>

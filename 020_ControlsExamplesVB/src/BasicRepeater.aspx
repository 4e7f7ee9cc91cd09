<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.BasicRepeater" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>BasicRepeater</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>BasicRepeater</h1>
<p>Products read by the page through its own SqlConnection (CMSConnectionString).</p>
<cms:BasicRepeater id="BasicRepeater1" runat="server">
  <ItemTemplate><b><%# Eval("ProductName") %></b> <%# Eval("ProductPrice") %><br /></ItemTemplate>
</cms:BasicRepeater>
</form>
</body>
</html>

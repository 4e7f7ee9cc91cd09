<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.BasicTabControl" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>BasicTabControl</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>BasicTabControl</h1>
<p>Tabs given by the page; each opens its page in a new window.</p>
<cms:BasicTabControl id="BasicTabControl1" runat="server" />
</form>
</body>
</html>

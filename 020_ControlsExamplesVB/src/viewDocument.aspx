<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.viewDocument" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>Document</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>Document</h1>
<cms:CMSViewer id="CMSViewer1" runat="server" />
</form>
</body>
</html>

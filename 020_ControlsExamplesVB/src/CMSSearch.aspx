<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.CMSSearch" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>CMSSearch</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>CMSSearch</h1>
<cms:CMSSearchDialog id="CMSSearchDialog1" runat="server" />
<cms:CMSSearchResults id="CMSSearchResults1" runat="server" TargetURL="viewDocument.aspx?idpath=" />
</form>
</body>
</html>

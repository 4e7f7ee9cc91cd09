<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.CMSSiteMap" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>CMSSiteMap</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>CMSSiteMap</h1>
<cms:CMSSiteMap id="CMSSiteMap1" runat="server" SelectNodesPath="/%" />
</form>
</body>
</html>

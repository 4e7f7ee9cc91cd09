<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.LogonForm" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>LogonForm</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>LogonForm</h1>
<p>Sign in as administrator (empty password).</p>
<cms:LogonForm id="LogonForm1" runat="server" RedirectTo="SignOutButton.aspx" />
</form>
</body>
</html>

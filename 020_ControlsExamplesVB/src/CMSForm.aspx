<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.CMSForm" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<%@ Register TagPrefix="cc2" Namespace="Kentico.CMS.Form" Assembly="Kentico.CMS.Form" %>
<html>
<head><title>CMSForm</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>CMSForm</h1>
<p>Editing the news document /news/Our online store is open with its form cms.news.default.
The changes are saved as the user signed in on the <a href="LogonForm.aspx">LogonForm</a> page.</p>
<cc2:CMSForm id="CMSForm1" runat="server" SelectPath="/news/Our online store is open" SelectPathType="AliasPath" FormName="cms.news.default" FormMode="Update" />
</form>
</body>
</html>

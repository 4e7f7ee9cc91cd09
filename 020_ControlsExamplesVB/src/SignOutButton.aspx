<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.SignOutButton" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>SignOutButton</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>SignOutButton</h1>
Signed in user: <asp:Label id="lblUserName" runat="server" /><br />
<cms:SignOutButton id="SignOutButton1" runat="server" Text="Sign out" RedirectToUrl="LogonForm.aspx" />
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.FreeTextBox" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<%@ Register TagPrefix="FTB" Namespace="FreeTextBoxControls" Assembly="FreeTextBox" %>
<html>
<head><title>FreeTextBox</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>FreeTextBox</h1>
<FTB:FreeTextBox id="txtBox1" runat="server" Text="&lt;p&gt;Welcome to the &lt;b&gt;Mobile Store&lt;/b&gt;.&lt;/p&gt;" />
<asp:Button id="btnShow" runat="server" Text="Show HTML" /><br />
<asp:Literal id="ltlText" runat="server" />
</form>
</body>
</html>

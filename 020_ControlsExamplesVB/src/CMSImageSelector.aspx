<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.CMSImageSelector" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>CMSImageSelector</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>CMSImageSelector</h1>
<asp:Label id="lblSelectImage" runat="server" Text="Select an image from the files folder:" /><br />
<cms:CMSImageSelector id="CMSImageSelector1" runat="server" FileManagerVirtualPath="~/cmsdesk/filemanager" ShowImagePreview="true" ImageWidth="100" />
<asp:Button id="Button1" runat="server" Text="Show selected path" /><br />
Selected path: <asp:Label id="lblSelectedPath" runat="server" />
</form>
</body>
</html>

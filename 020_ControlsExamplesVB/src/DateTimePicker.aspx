<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.DateTimePicker" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>DateTimePicker</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>DateTimePicker</h1>
<asp:Label id="Label1" runat="server" Text="Date and time:" />
<cms:DateTimePicker id="DateTimePicker1" runat="server" EditTime="true" SupportFolder="/cmsdesk/calendar" />
<asp:Button id="Button1" runat="server" Text="Show selected value" /><br />
Selected value: <asp:Label id="lblSelectedValue" runat="server" />
</form>
</body>
</html>

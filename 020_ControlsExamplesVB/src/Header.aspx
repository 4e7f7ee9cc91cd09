<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.Header" %>
<html>
<head><title>Controls examples</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>Controls examples</h1>
<p>Examples of the controls on the sample data of the Mobile Store. <a href="~/default.aspx" target="_top">All examples</a></p>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.BasicDataList" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>BasicDataList</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>BasicDataList</h1>
<p>Phones read by the page through its own SqlConnection (CMSConnectionString).</p>
<cms:BasicDataList id="BasicDataList1" runat="server" RepeatColumns="2">
  <ItemTemplate><b><%# Eval("PhoneName") %></b><br /><img src="<%# files + Eval("PhonePhotoPath") %>" alt="<%# Eval("PhoneName") %>" /></ItemTemplate>
</cms:BasicDataList>
</form>
</body>
</html>

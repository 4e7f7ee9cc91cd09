<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.QueryDataList" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>QueryDataList</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>QueryDataList</h1>
<p>Phones by the query mobilestore.phone.selectlist:</p>
<cms:QueryDataList id="QueryDataList1" runat="server" QueryName="mobilestore.phone.selectlist" OrderBy="PhoneName" RepeatColumns="2">
  <ItemTemplate><b><%# Eval("PhoneName") %></b><br /><img src="<%# files + Eval("PhonePhotoPath") %>" alt="<%# Eval("PhoneName") %>" /></ItemTemplate>
</cms:QueryDataList>
</form>
</body>
</html>

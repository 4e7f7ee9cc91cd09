<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.CMSDataList" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>CMSDataList</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>CMSDataList</h1>
<p>The phones (mobilestore.phone) under /products, in two columns.</p>
<cms:CMSDataList id="CMSDataList1" runat="server" SelectNodesPath="/products/%" SelectNodesClassName="mobilestore.phone" SelectNodesOrderBy="PhoneName" RepeatColumns="2">
  <ItemTemplate><b><%# Eval("PhoneName") %></b> <%# Eval("PhonePrice", "{0:0.00}") %> USD<br /><img src="<%# files + Eval("PhonePhotoPath") %>" alt="<%# Eval("PhoneName") %>" /></ItemTemplate>
</cms:CMSDataList>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.CMSDataGrid" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>CMSDataGrid</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>CMSDataGrid</h1>
<p>The products (cms.product) under /products, sortable by a click on the column header.</p>
<cms:CMSDataGrid id="CMSDataGrid1" runat="server" SelectNodesPath="/products/%" SelectNodesClassName="cms.product" AutoGenerateColumns="false" AllowSorting="true">
  <Columns>
    <asp:BoundColumn DataField="ProductName" HeaderText="Product" SortExpression="ProductName" />
    <asp:BoundColumn DataField="ProductPrice" HeaderText="Price" SortExpression="ProductPrice" />
  </Columns>
</cms:CMSDataGrid>
</form>
</body>
</html>

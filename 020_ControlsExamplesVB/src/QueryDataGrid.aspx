<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.QueryDataGrid" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>QueryDataGrid</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>QueryDataGrid</h1>
<p>Products by the query cms.product.selectlist:</p>
<cms:QueryDataGrid id="QueryDataGrid1" runat="server" QueryName="cms.product.selectlist" OrderBy="ProductName" AutoGenerateColumns="false">
  <Columns>
    <asp:BoundColumn DataField="ProductName" HeaderText="Product" />
    <asp:BoundColumn DataField="ProductPrice" HeaderText="Price" />
  </Columns>
</cms:QueryDataGrid>
<p>Users by the query cms.user.selectlist:</p>
<cms:QueryDataGrid id="QueryDataGrid2" runat="server" QueryName="cms.user.selectlist" OrderBy="UserName" AutoGenerateColumns="false">
  <Columns>
    <asp:BoundColumn DataField="UserName" HeaderText="User name" />
    <asp:BoundColumn DataField="FullName" HeaderText="Full name" />
  </Columns>
</cms:QueryDataGrid>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebProjectCS.Product_Category" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<%@ Register TagPrefix="site" TagName="Header" Src="Header.ascx" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<%= WebProjectCS.Functions.GetPageTags("/products") %>
</head>
<body>
<form id="form1" method="post" runat="server">
<site:Header id="Header1" runat="server" />
<table width="100%">
<tr>
<td valign="top" width="200">
<cms:CMSTreeMenu id="CMSTreeMenu1" runat="server" SelectNodesPath="/products/%" />
</td>
<td valign="top">
<cms:CMSBreadCrumbs id="CMSBreadCrumbs1" runat="server" />
<cms:CMSEditModeButtons id="editCurrentCategory" runat="server" SelectedNodeClassName="cms.menuitem" DisplayNewButton="false" Description="Category" />
<cms:CMSEditModeButtons id="editAddSubcategory" runat="server" SelectedNodeClassName="cms.menuitem" DisplayEditButton="false" DisplayDeleteButton="false" DisplayPropertiesButton="false" Description="New subcategory" />
<cms:CMSEditModeButtons id="editAddProduct" runat="server" SelectedNodeClassName="mobilestore.phone" DisplayEditButton="false" DisplayDeleteButton="false" DisplayPropertiesButton="false" Description="New product" />
<cms:CMSRepeater id="CMSRepeater1" runat="server" SelectNodesMaxRelativeLevel="1" TransformationName="cms.tree.link" />
<cms:CMSEditModeButtons id="editCurrentProduct" runat="server" DisplayNewButton="false" Description="Product" />
<cms:CMSViewer id="CMSViewer1" runat="server" />
</td>
</tr>
</table>
</form>
</body>
</html>

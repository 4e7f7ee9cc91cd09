<%@ Page Language="C#" AutoEventWireup="false" Inherits="WebProjectVB._default" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
<%= WebProjectVB.Functions.GetPageTags("/home") %>
</head>
<body>
<form id="form1" method="post" runat="server">
<h2>Featured product</h2>
<cms:CMSEditModeButtons id="CMSEditModeButtons1" runat="server" SelectedNodePath="/home/featuredproduct" SelectedNodeClassName="cms.article" DisplayNewButton="false" />
<cms:CMSViewer id="CMSViewer1" runat="server" SelectNodesPath="/home/featuredproduct" SelectNodesClassName="cms.article" />
<h2>News</h2>
<cms:CMSEditModeButtons id="CMSEditModeButtons2" runat="server" SelectedNodePath="/news" SelectedNodeClassName="cms.news" DisplayEditButton="false" DisplayDeleteButton="false" DisplayPropertiesButton="false" Description="Add news" />
<cms:QueryRepeater id="CMSRepeater1" runat="server" QueryName="cms.news.selectbypath" OrderBy="NewsReleaseDate DESC" TransformationName="cms.news.summary" />
<h2>Products</h2>
<cms:QueryDataList id="QueryDataList1" runat="server" QueryName="cms.product.selectlist" OrderBy="ProductName" TransformationName="cms.product.preview" RepeatColumns="2" />
</form>
</body>
</html>

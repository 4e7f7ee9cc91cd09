<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.CMSViewerTransformation" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>CMSViewerTransformation</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>CMSViewerTransformation</h1>
<p>The news titles (transformation cms.news.preview) link to the viewer of one document:</p>
<cms:CMSRepeater id="CMSRepeater1" runat="server" SelectNodesPath="/news/%" SelectNodesClassName="cms.news" SelectNodesOrderBy="NewsReleaseDate DESC" TransformationName="cms.news.preview" />
<p>All the news through the XSL transformation cms.news.default:</p>
<cms:CMSViewer id="CMSViewer1" runat="server" SelectNodesPath="/news/%" SelectNodesClassName="cms.news" SelectNodesOrderBy="NewsReleaseDate DESC" TransformationName="cms.news.default" ViewMode="MultipleItems" />
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.CMSRepeater" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>CMSRepeater</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>CMSRepeater</h1>
<p>The news (cms.news) through the transformation cms.news.preview.</p>
<cms:CMSRepeater id="CMSRepeater1" runat="server" SelectNodesPath="/news/%" SelectNodesClassName="cms.news" SelectNodesOrderBy="NewsReleaseDate DESC" TransformationName="cms.news.preview" />
<p>Items shown: <%= itemsCount %></p>
</form>
</body>
</html>

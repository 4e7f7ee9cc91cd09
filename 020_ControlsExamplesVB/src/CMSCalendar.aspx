<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.CMSCalendar" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>CMSCalendar</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>CMSCalendar</h1>
<p>News of cms.news placed on the days of their release date (NewsReleaseDate).</p>
<cms:CMSCalendar id="CMSCalendar1" runat="server" VisibleDate='<%# new System.DateTime(2006, 3, 1) %>'>
  <ItemTemplate><br /><%# MyEval(Container.DataItem, "NewsTitle") %></ItemTemplate>
</cms:CMSCalendar>
</form>
</body>
</html>

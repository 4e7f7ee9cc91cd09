<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB.BasicCalendar" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<html>
<head><title>BasicCalendar</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>BasicCalendar</h1>
<p>News of cms.news placed on the days of their release date (NewsReleaseDate).</p>
<cms:BasicCalendar id="BasicCalendar1" runat="server" VisibleDate='<%# new System.DateTime(2006, 3, 1) %>'>
  <ItemTemplate><br /><%# MyEval(Container.DataItem, "NewsTitle") %></ItemTemplate>
</cms:BasicCalendar>
</form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="ControlsExamplesVB._default" %>
<html>
<head><title>Controls examples</title>
<link href="ControlsExamples.css" rel="stylesheet" type="text/css" /></head>
<body>
<form id="Form1" method="post" runat="server">
<h1>Controls examples</h1>
<iframe src="Header.aspx" width="100%" height="90" frameborder="0"></iframe>
<ul>
  <li><a href="BasicCalendar.aspx">BasicCalendar</a></li>
  <li><a href="BasicDataGrid.aspx">BasicDataGrid</a></li>
  <li><a href="BasicDataList.aspx">BasicDataList</a></li>
  <li><a href="BasicMultiColumnTable.aspx">BasicMultiColumnTable</a></li>
  <li><a href="BasicRepeater.aspx">BasicRepeater</a></li>
  <li><a href="BasicTabControl.aspx">BasicTabControl</a></li>
  <li><a href="CMSBreadCrumbs.aspx">CMSBreadCrumbs</a></li>
  <li><a href="CMSCalendar.aspx">CMSCalendar</a></li>
  <li><a href="CMSDataGrid.aspx">CMSDataGrid</a></li>
  <li><a href="CMSDataList.aspx">CMSDataList</a></li>
  <li><a href="CMSDocumentComparison.aspx">CMSDocumentComparison</a></li>
  <li><a href="CMSForm.aspx">CMSForm</a></li>
  <li><a href="CMSImageSelector.aspx">CMSImageSelector</a></li>
  <li><a href="CMSListMenu.aspx">CMSListMenu</a></li>
  <li><a href="CMSMenu.aspx">CMSMenu</a></li>
  <li><a href="CMSRepeater.aspx">CMSRepeater</a></li>
  <li><a href="CMSSearch.aspx">CMSSearch</a></li>
  <li><a href="CMSSiteMap.aspx">CMSSiteMap</a></li>
  <li><a href="CMSTabControl.aspx">CMSTabControl</a></li>
  <li><a href="CMSTreeMenu.aspx">CMSTreeMenu</a></li>
  <li><a href="CMSViewer.aspx">CMSViewer</a></li>
  <li><a href="CMSViewerTransformation.aspx">CMSViewerTransformation</a></li>
  <li><a href="DateTimePicker.aspx">DateTimePicker</a></li>
  <li><a href="FreeTextBox.aspx">FreeTextBox</a></li>
  <li><a href="LogonForm.aspx">LogonForm</a></li>
  <li><a href="QueryDataGrid.aspx">QueryDataGrid</a></li>
  <li><a href="QueryDataList.aspx">QueryDataList</a></li>
  <li><a href="QueryRepeater.aspx">QueryRepeater</a></li>
  <li><a href="SignOutButton.aspx">SignOutButton</a></li>
  <li><a href="TestMenuItemOrder.aspx">TestMenuItemOrder</a></li>
  <li><a href="viewDocument.aspx?idpath=/4/5">viewDocument</a></li>
</ul>
</form>
</body>
</html>

<%@ Control Language="C#" AutoEventWireup="false" Inherits="WebProjectCS.Header" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<table id="DemoInfo" runat="server" width="100%">
  <tr><td>Sample site: <a href="~/cmsdesk/logon.aspx" runat="server">sign in to the CMS desk</a> (user administrator, empty password) to edit its pages.</td></tr>
</table>
<h1>Mobile Store</h1>
<cms:CMSTabControl id="CMSTabControl1" runat="server" SelectNodesPath="/%" />
<cms:CMSEditModeButtons id="CMSEditModeButtons1" runat="server" SelectedNodeClassName="cms.menuitem" DefaultSelectedNodePath="/" DisplayEditButton="false" DisplayDeleteButton="false" DisplayPropertiesButton="false" Description="New page" />

<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.BrowseAndEditEmptyPage" %>
<%@ Register TagPrefix="skm" Namespace="Kentico.CMS.skmMenuControl" Assembly="Kentico.CMS.skmMenuControl" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>BrowseAndEditEmptyPage</title>
  <script type="text/javascript">
    var modePages = { view: 'viewFrameset.aspx', edit: 'edit.aspx', properties: 'properties.aspx', lock: 'lock.aspx', history: 'history.aspx', publish: 'publish.aspx', permissions: 'DocumentPermissions.aspx', relationships: 'Relationships.aspx' };
    function SelectedIDPath() { return encodeURIComponent(document.getElementById('idpath').value); }
    function ChooseMode(mode) { parent.frames['details'].location.href = modePages[mode] + '?newwindow=true&idpath=' + SelectedIDPath() + '&culture=' + encodeURIComponent(document.getElementById('lstCultures').value)<%= closeAndUpdate %>; }
    function SetMode(mode) { }
    function SelectNode(idpath) { document.getElementById('idpath').value = idpath; }
    function ChangeCulture() { ChooseMode('edit'); }
    function UpdateContentAndClose(url) { if (top.opener) { top.opener.location.href = url; } top.close(); }
    function DeleteSelectedNode(destroy) { parent.frames['details'].location.href = 'TreeData.aspx?action=delete&closewindow=true&idpath=' + SelectedIDPath() + '&destroy=' + destroy + '&culture=' + encodeURIComponent(document.getElementById('lstCultures').value); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <input type="hidden" id="idpath" value="<%= HttpUtility.HtmlAttributeEncode(Request.QueryString["idpath"] + "") %>" />
    <input type="hidden" id="viewmode" value="" />
    <asp:Panel ID="pnlRefreshScript" runat="server"><script type="text/javascript">
      function ReloadSelectedNode() { UpdateContentAndClose(top.opener ? top.opener.location.href : ''); }
      function RefreshAfterInsert(idpath, parentIDPath) { ReloadSelectedNode(); }
    </script></asp:Panel>
    <asp:Panel ID="pnlEmptyScript" runat="server"><script type="text/javascript">
      function ReloadSelectedNode() { }
      function RefreshAfterInsert(idpath, parentIDPath) { }
    </script></asp:Panel>
    <skm:Menu ID="Menu2" runat="server" />
    <asp:Label ID="lblCulture" runat="server" />
    <asp:DropDownList ID="lstCultures" runat="server" />
    <asp:Literal ID="ltlDeleteScript" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
    <asp:Literal ID="ltlConfirmWindowClose" runat="server" />
  </form>
</body>
</html>

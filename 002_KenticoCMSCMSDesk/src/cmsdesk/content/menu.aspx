<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.Menu" %>
<%@ Register TagPrefix="skm" Namespace="Kentico.CMS.skmMenuControl" Assembly="Kentico.CMS.skmMenuControl" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>Menu</title>
  <script type="text/javascript">
    var defaultMode = 'view', clipboardAction = '', clipboardIDPath = '';
    var modePages = { view: 'viewframeset.aspx', edit: 'edit.aspx', listing: 'listing.aspx', properties: 'properties.aspx', lock: 'lock.aspx', history: 'history.aspx', publish: 'publish.aspx', permissions: 'DocumentPermissions.aspx', relationships: 'Relationships.aspx', products: 'products.aspx' };
    function SelectedIDPath() { return encodeURIComponent(document.getElementById('idpath').value); }
    function ShowDetails(page) { parent.frames['details'].location.href = page + '?idpath=' + SelectedIDPath() + '&culture=' + encodeURIComponent(document.getElementById('lstCultures').value); }
    function SetMode(mode) { document.getElementById('viewmode').value = mode; }
    function ChooseMode(mode) { SetMode(mode); ShowDetails(modePages[mode]); }
    function SelectNode(idpath) { document.getElementById('idpath').value = idpath; ChooseMode(document.getElementById('viewmode').value || defaultMode); }
    function SelectNodeWithoutSelectingMode(idpath) { document.getElementById('idpath').value = idpath; }
    function ReloadSelectedNode() { parent.frames['tree'].ReloadSelectedNode(); }
    function RefreshAfterInsert(idpath, parentIDPath) { parent.frames['tree'].location.href = 'tree.aspx?ExpandIDPath=' + encodeURIComponent(idpath); SelectNodeWithMode(idpath, 'edit'); }
    function SelectNodeWithMode(idpath, mode) { if (mode != '') { SetMode(mode); } SelectNode(idpath); }
    function SelectNodeWithModeExtra(idpath, mode, classname, url) { setTimeout(function () { SelectNodeWithoutSelectingMode(idpath); if (mode == 'new') { parent.frames['details'].location.href = 'Edit.aspx?idpath=' + SelectedIDPath() + '&action=insert&classname=' + encodeURIComponent(classname); } else if (mode == 'delete') { Delete(); } else { ChooseMode(mode); } }, 0); }
    function ChangeCulture() { document.cookie = 'CMSPreferredCulture=' + document.getElementById('lstCultures').value + '; path=/'; SelectNode(document.getElementById('idpath').value); }
    function NewItem() { ShowDetails('NewDoc.aspx'); }
    function Delete() { ShowDetails('delete.aspx'); }
    function Search() { ShowDetails('Search.aspx'); }
    function CopyToClipBoard() { clipboardAction = 'copy'; clipboardIDPath = document.getElementById('idpath').value; }
    function CutToClipBoard() { clipboardAction = 'move'; clipboardIDPath = document.getElementById('idpath').value; }
    function Paste() { if (clipboardAction != '') { parent.frames['treedata'].location.href = 'TreeData.aspx?action=' + clipboardAction + '&sourceIDPath=' + encodeURIComponent(clipboardIDPath) + '&idpath=' + SelectedIDPath(); clipboardAction = ''; } }
    function DeleteSelectedNode(destroy) { parent.frames['treedata'].location.href = 'TreeData.aspx?action=delete&idpath=' + SelectedIDPath() + '&destroy=' + destroy + '&culture=' + encodeURIComponent(document.getElementById('lstCultures').value); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <input type="hidden" id="idpath" value="<%= HttpUtility.HtmlAttributeEncode(Request.QueryString["idpath"] + "") %>" />
    <input type="hidden" id="viewmode" value="view" />
    <skm:Menu ID="Menu1" runat="server" />
    <skm:Menu ID="Menu2" runat="server" />
    <skm:Menu ID="Menu3" runat="server" />
    <asp:Literal ID="ltlDeleteScript" runat="server" />
    <asp:DropDownList ID="lstCultures" runat="server" />
    <asp:Label ID="lblCulture" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
    <asp:Literal ID="ltlStyle" runat="server" />
  </form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.FileManagerMenu" %>
<%@ Register TagPrefix="skm" Namespace="Kentico.CMS.skmMenuControl" Assembly="Kentico.CMS.skmMenuControl" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>FileManagerMenu</title>
  <script type="text/javascript">
    var defaultMode = 'listing', clipboardAction = '', clipboardIDPath = '';
    var modePages = { listing: 'FileManagerListing.aspx', view: 'FileViewFrameset.aspx', edit: 'FileManagerEdit.aspx', properties: 'FileManagerProperties.aspx' };
    function ShowDetails(page) { parent.frames['details'].location.href = page + '?idpath=' + document.getElementById('idpath').value + '&style=' + encodeURIComponent(document.getElementById('txtStyle').value) + '&ftbName=' + encodeURIComponent(document.getElementById('txtFtbName').value); }
    function ChooseMode(mode) { document.getElementById('viewmode').value = mode; ShowDetails(modePages[mode]); }
    function SelectNode(idpath) { document.getElementById('idpath').value = idpath; ChooseMode(document.getElementById('viewmode').value || defaultMode); }
    function NewItem() { ShowDetails('FileManagerNew.aspx'); }
    function CopyToClipBoard() { clipboardAction = 'copy'; clipboardIDPath = document.getElementById('idpath').value; }
    function CutToClipBoard() { clipboardAction = 'move'; clipboardIDPath = document.getElementById('idpath').value; }
    function Paste() { if (clipboardAction != '') { parent.frames['treedata'].location.href = 'FileManagerTreeData.aspx?action=' + clipboardAction + '&sourceIDPath=' + clipboardIDPath + '&idpath=' + document.getElementById('idpath').value; clipboardAction = ''; } }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <input type="hidden" id="idpath" value="" />
    <input type="hidden" id="viewmode" value="" />
    <skm:Menu ID="Menu1" runat="server" />
    <skm:Menu ID="Menu2" runat="server" />
    <asp:Label ID="lblAddress" runat="server" />
    <asp:Literal ID="ltlButton" runat="server" />
    <asp:Literal ID="ltlDeleteScript" runat="server" />
    <asp:TextBox ID="txtStyle" runat="server" />
    <asp:TextBox ID="txtFtbName" runat="server" />
  </form>
</body>
</html>

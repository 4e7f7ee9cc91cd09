<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.DesignerMenu" %>
<%@ Register TagPrefix="skm" Namespace="Kentico.CMS.skmMenuControl" Assembly="Kentico.CMS.skmMenuControl" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>DesignerMenu</title>
  <script type="text/javascript">
    function ShowDetails(action) { parent.frames['details'].location.href = 'DesignerRedirect.aspx?action=' + action + '&idpath=' + encodeURIComponent(document.getElementById('idpath').value); }
    function SelectNode(idpath) { document.getElementById('idpath').value = idpath; ShowDetails('select'); }
    function NewItem() { ShowDetails('new'); }
    function ReloadMetadata() { parent.frames['details'].location.href = 'ReloadMetadata.aspx'; }
    function ReloadSelectedNodeChildren() { parent.frames['tree'].ReloadSelectedNode(); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <input type="hidden" id="idpath" value="" />
    <skm:Menu ID="Menu1" runat="server" />
    <asp:Literal ID="ltlDeleteScript" runat="server" />
  </form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.AdministrationMenu" %>
<%@ Register TagPrefix="skm" Namespace="Kentico.CMS.skmMenuControl" Assembly="Kentico.CMS.skmMenuControl" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>AdministrationMenu</title>
  <script type="text/javascript">
    var selectedNode = '';
    var listPages = { '/users': 'UserList.aspx', '/roles': 'RoleList.aspx', '/permissions': 'permissionsframeset.aspx', '/recyclebin': 'RecycleBin.aspx', '/eventlog': 'eventloglist.aspx' };
    var newPages = { '/users': 'EditUser.aspx', '/roles': 'EditRole.aspx' };
    function SelectNode(nodeId) { selectedNode = nodeId; parent.frames['details'].location.href = listPages[nodeId]; }
    function NewItem() { if (newPages[selectedNode]) parent.frames['details'].location.href = newPages[selectedNode]; }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <skm:Menu ID="Menu1" runat="server" />
    <asp:Literal ID="ltlDeleteScript" runat="server" />
  </form>
</body>
</html>

<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.SelectNodeDialog" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>SelectNodeDialog</title>
  <script type="text/javascript">
    function selectNode(targetID, nodeID, path) { var d = window.top.opener.document; d.getElementById(targetID).value = nodeID; d.getElementById(targetID + '_name').value = path; window.top.opener.focus(); window.top.close(); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblNodeName" runat="server" />
    <asp:Label ID="lblNodeNameValue" runat="server" />
    <asp:Literal ID="ltlButton" runat="server" />
  </form>
</body>
</html>

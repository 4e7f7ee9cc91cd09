<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.SelectNodeMenu" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>SelectNodeMenu</title>
  <script type="text/javascript">
    function ChangeCulture() { SelectNode(document.getElementById('idpath').value); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <input type="hidden" id="idpath" value="" />
    <input type="hidden" id="targetID" value="<%= HttpUtility.HtmlAttributeEncode(Request.QueryString["targetID"] + "") %>" />
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
    <asp:Literal ID="ltlScript2" runat="server" />
    <asp:Label ID="lblCulture" runat="server" />
    <asp:DropDownList ID="lstCultures" runat="server" />
  </form>
</body>
</html>

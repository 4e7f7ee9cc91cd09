<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ResourceEdit" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>ResourceEdit</title>
  <script type="text/javascript">
    function Cancel() { location.href = 'ResourceList.aspx'; }
    function RefreshTree() { parent.frames['tree'].ReloadSelectedNode(); }
    function RefreshTreeAfterInsert() { parent.frames['tree'].ReloadSelectedNode(); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Label ID="lblResourceID" runat="server" />
    <asp:Label ID="lblResourceIDValue" runat="server" />
    <asp:Label ID="lblResourceDisplayName" runat="server" />
    <asp:TextBox ID="txtResourceDisplayName" runat="server" />
    <asp:Label ID="lblResourceName" runat="server" />
    <asp:TextBox ID="txtResourceName" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Button ID="btnCancel" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
    <asp:CheckBox ID="chkShowInToolsMenu" runat="server" AutoPostBack="True" />
    <asp:Label ID="lblResourceURL" runat="server" />
    <asp:TextBox ID="txtResourceURL" runat="server" />
    <asp:Label ID="lblShowInToolsMenu" runat="server" />
  </form>
</body>
</html>

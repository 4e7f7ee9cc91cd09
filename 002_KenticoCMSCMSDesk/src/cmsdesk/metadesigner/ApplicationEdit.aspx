<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.ApplicationEdit" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>ApplicationEdit</title>
  <script type="text/javascript">
    function Cancel() { location.href = 'ApplicationList.aspx'; }
    function RefreshTree() { parent.frames['tree'].ReloadSelectedNode(); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:TextBox ID="TextBox1" runat="server" />
    <asp:TextBox ID="TextBox2" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Button ID="btnCancel" runat="server" />
    <asp:TextBox ID="txtApplicationDisplayName" runat="server" />
    <asp:TextBox ID="txtApplicationName" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
    <asp:Label ID="lblApplicationID" runat="server" />
    <asp:Label ID="lblApplicationIDValue" runat="server" />
    <asp:Label ID="lblApplicationDisplayName" runat="server" />
    <asp:Label ID="lblApplicationName" runat="server" />
  </form>
</body>
</html>

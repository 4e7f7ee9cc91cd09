<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.AddUser" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>AddUser</title>
  <script type="text/javascript">
    function CloseAndRefresh() { opener.location.replace(opener.location.href); window.close(); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:TextBox ID="txtSearch" runat="server" />
    <asp:Button ID="btnSearch" runat="server" />
    <asp:ListBox ID="lstItems" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Button ID="btnCancel" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
  </form>
</body>
</html>

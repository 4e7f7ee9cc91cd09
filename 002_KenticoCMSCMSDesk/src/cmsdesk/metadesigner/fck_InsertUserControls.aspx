<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.fck_InsertUserControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>fck_InsertUserControls</title>
  <script type="text/javascript">
    function insertUserControl(text) { window.opener.SetUrl(text); window.close(); }
    function Cancel() { window.close(); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Button ID="btnOK" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
    <asp:Label ID="lblSelectUserControl" runat="server" />
    <asp:ListBox ID="lstUserControls" runat="server" AutoPostBack="True" />
    <asp:Label ID="lblUserControlName" runat="server" />
    <asp:Literal ID="ltlUserControlDescription" runat="server" />
    <asp:Label ID="lblUserControlParametrName" runat="server" />
    <asp:TextBox ID="txtUserControlParametr" runat="server" />
    <input type="hidden" id="hidUserControlParametrName" runat="server" />
  </form>
</body>
</html>

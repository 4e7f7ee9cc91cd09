<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.SettingsEdit" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>SettingsEdit</title>
  <script type="text/javascript">
    function Cancel(classId) { location.href = 'SettingsList.aspx?classid=' + classId; }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblKey" runat="server" />
    <asp:TextBox ID="txtKey" runat="server" />
    <asp:Label ID="lblValue" runat="server" />
    <asp:TextBox ID="txtValue" runat="server" />
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Button ID="btnCancel" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
  </form>
</body>
</html>

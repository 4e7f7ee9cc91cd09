<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.QueryEdit" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>QueryEdit</title>
  <script type="text/javascript">
    function Cancel(classId) { location.href = 'QueryList.aspx?classid=' + classId; }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Button ID="btnCancel" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
    <asp:Label ID="lblQueryName" runat="server" />
    <asp:Label ID="lblQueryText" runat="server" />
    <asp:TextBox ID="txtQueryText" runat="server" TextMode="MultiLine" />
    <asp:Label ID="lblQueryType" runat="server" />
    <asp:ListBox ID="lstQueryType" runat="server" />
    <asp:Label ID="lblRequiresTransaction" runat="server" />
    <asp:CheckBox ID="chkRequiresTransaction" runat="server" />
    <asp:TextBox ID="txtQueryID" runat="server" />
  </form>
</body>
</html>

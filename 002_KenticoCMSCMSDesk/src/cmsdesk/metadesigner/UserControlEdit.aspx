<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.UserControlEdit" %>
<%@ Register TagPrefix="FCKeditorV2" Namespace="Kentico.FCKeditorV2" Assembly="Kentico.FCKeditorV2" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>UserControlEdit</title>
  <script type="text/javascript">
    function Cancel() { location.href = 'UserControlList.aspx'; }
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
    <asp:Label ID="lblUserControlName" runat="server" />
    <asp:TextBox ID="txtUserControlName" runat="server" />
    <asp:TextBox ID="txtUserControlFileName" runat="server" />
    <asp:Label ID="lblUserControlDescription" runat="server" />
    <FCKeditorV2:FCKeditor ID="txtUserControlDescription" runat="server" />
    <asp:Label ID="lblUserControlFileName" runat="server" />
    <asp:Label ID="lblUserControlParameterName" runat="server" />
    <asp:TextBox ID="txtUserControlParameterName" runat="server" />
  </form>
</body>
</html>

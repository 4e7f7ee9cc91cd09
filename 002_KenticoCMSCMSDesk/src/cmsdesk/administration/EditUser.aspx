<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.EditUser" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>EditUser</title>
  <script type="text/javascript">
    function GoBack() { location.href = 'UserList.aspx'; }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblPreferredUICultureCode" runat="server" />
    <asp:Label ID="lblStartingAliasPath" runat="server" />
    <asp:TextBox ID="txtStartingAliasPath" runat="server" />
    <asp:TextBox ID="txtPreferredUICultureCode" runat="server" />
    <asp:Label ID="lblPreferredContentCultureCode" runat="server" />
    <asp:TextBox ID="txtPreferredContentCultureCode" runat="server" />
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Label ID="lblUserID" runat="server" />
    <asp:Label ID="lblUserName" runat="server" />
    <asp:Label ID="lblFullName" runat="server" />
    <asp:Label ID="lblFirstName" runat="server" />
    <asp:Label ID="lblMiddleName" runat="server" />
    <asp:Label ID="lblLastName" runat="server" />
    <asp:Label ID="lblUserIDValue" runat="server" />
    <asp:TextBox ID="txtUserName" runat="server" />
    <asp:TextBox ID="txtFullName" runat="server" />
    <asp:TextBox ID="txtFirstName" runat="server" />
    <asp:TextBox ID="txtMiddleName" runat="server" />
    <asp:TextBox ID="txtLastName" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Label ID="lblEmail" runat="server" />
    <asp:TextBox ID="txtEmail" runat="server" />
    <asp:Button ID="btnCancel" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
    <asp:Label ID="lblPassword" runat="server" />
    <asp:TextBox ID="txtPassword" runat="server" TextMode="Password" />
    <asp:Label ID="lblPassword2" runat="server" />
    <asp:TextBox ID="txtPassword2" runat="server" TextMode="Password" />
  </form>
</body>
</html>

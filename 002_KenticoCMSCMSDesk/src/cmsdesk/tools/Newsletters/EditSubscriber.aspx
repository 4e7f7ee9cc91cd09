<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.EditSubscriber" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>EditSubscriber</title>
  <script type="text/javascript">
    function GoBack() { location.href = 'SubscriberList.aspx'; }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Label ID="lblSubscriberID" runat="server" />
    <asp:Label ID="lblSubscriberIDValue" runat="server" />
    <asp:Label ID="lblEmail" runat="server" />
    <asp:Label ID="lblFirstName" runat="server" />
    <asp:Label ID="lblLastName" runat="server" />
    <asp:Label ID="lblFullName" runat="server" />
    <asp:TextBox ID="txtEmail" runat="server" />
    <asp:TextBox ID="txtFirstName" runat="server" />
    <asp:TextBox ID="txtLastName" runat="server" />
    <asp:TextBox ID="txtFullName" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Button ID="btnCancel" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
  </form>
</body>
</html>

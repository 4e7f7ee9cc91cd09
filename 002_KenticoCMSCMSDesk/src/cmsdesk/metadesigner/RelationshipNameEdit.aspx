<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.RelationshipNameEdit" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>RelationshipNameEdit</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Label ID="lblRelationshipNameID" runat="server" />
    <asp:Label ID="lblRelationshipNameIDValue" runat="server" />
    <asp:Label ID="lblRelationshipDisplayName" runat="server" />
    <asp:Label ID="lblRelationshipName" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Button ID="btnCancel" runat="server" />
    <asp:TextBox ID="txtRelationshipDisplayName" runat="server" />
    <asp:TextBox ID="txtRelationshipName" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
  </form>
</body>
</html>

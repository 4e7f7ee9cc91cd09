<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.Products" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>Products</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:CheckBox ID="chkProduct" runat="server" />
    <asp:Label ID="lblProductName" runat="server" />
    <asp:TextBox ID="txtProductName" runat="server" />
    <asp:Label ID="lblProductPrice" runat="server" />
    <asp:TextBox ID="txtProductPrice" runat="server" />
    <asp:Label ID="lblProductCode" runat="server" />
    <asp:TextBox ID="txtProductCode" runat="server" />
    <asp:Label ID="lblProductVatRate" runat="server" />
    <asp:TextBox ID="txtProductVatRate" runat="server" />
    <asp:Label ID="lblProductIsActive" runat="server" />
    <asp:CheckBox ID="chkProductIsActive" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
    <asp:Label ID="lblProductID" runat="server" />
    <asp:Label ID="lblProductIDValue" runat="server" />
  </form>
</body>
</html>

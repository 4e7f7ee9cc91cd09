<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.EditOrder" %>
<%@ Register TagPrefix="uc" TagName="CMSDeskCommerceAddress" Src="~/cmsdesk/tools/Ecommerce/Orders/CommerceAddress.ascx" %>
<%@ Register TagPrefix="uc" TagName="CMSDeskCommerceCart" Src="~/cmsdesk/tools/Ecommerce/Orders/CommerceCart.ascx" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>EditOrder</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Label ID="lblStatus" runat="server" />
    <asp:DropDownList ID="drpStatus" runat="server" />
    <asp:Button ID="btnStatus" runat="server" />
    <asp:Label ID="lblInfo" runat="server" />
    <asp:Label ID="lblError" runat="server" />
    <asp:Label ID="lblInvoiceAddress" runat="server" />
    <asp:Label ID="lblShippingAddress" runat="server" />
    <asp:Label ID="lblOrderItems" runat="server" />
    <asp:Button ID="btnOK" runat="server" />
    <asp:Button ID="btnCancel" runat="server" />
    <uc:CMSDeskCommerceAddress ID="ucInvoiceAddress" runat="server" />
    <uc:CMSDeskCommerceAddress ID="ucShippingAddress" runat="server" />
    <uc:CMSDeskCommerceCart ID="CommerceCart1" runat="server" />
  </form>
</body>
</html>

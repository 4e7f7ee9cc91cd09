<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.CustomerList" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>CustomerList</title>
  <script type="text/javascript">
    function ConfirmDelete() { return confirm(document.getElementById('confirmationText').value); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <cms:QueryDataGrid ID="QueryDataGrid1" runat="server" AutoGenerateColumns="false" OnDeleteCommand="DeleteItem" QueryName="com.customer.selectlist">
      <Columns>
        <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="btnDelete" runat="server" CommandName="Delete" CommandArgument='<%# Eval("CustomerID") %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/delete.gif" AlternateText="Delete" /> <asp:HyperLink ID="lnkEdit" runat="server" NavigateUrl='<%# "EditCustomer.aspx?id=" + Eval("CustomerID") %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/edit.gif" Text="Edit" ToolTip='<%# editHint %>' /> <asp:HyperLink ID="lnkOrders" runat="server" NavigateUrl='<%# "../Orders/OrderList.aspx?customerid=" + Eval("CustomerID") %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/orders.gif" Text="Orders" ToolTip='<%# viewOrdersHint %>' /></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="CustomerLastName" />
        <asp:BoundColumn DataField="CustomerCompany" />
        <asp:BoundColumn DataField="CountryName" />
        <asp:BoundColumn DataField="StateName" />
        <asp:BoundColumn DataField="Email" />
      </Columns>
    </cms:QueryDataGrid>
    <asp:Literal ID="ltlConfirmScript" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
  </form>
</body>
</html>

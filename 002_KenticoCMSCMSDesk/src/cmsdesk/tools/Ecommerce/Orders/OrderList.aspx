<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.OrderList" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>OrderList</title>
  <script type="text/javascript">
    function ConfirmDelete() { return confirm(document.getElementById('confirmationText').value); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Label ID="lblHeader" runat="server" />
    <cms:QueryDataGrid ID="QueryDataGrid1" runat="server" AutoGenerateColumns="false" OnDeleteCommand="DeleteItem" QueryName="com.order.selectlist">
      <Columns>
        <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="btnDelete" runat="server" CommandName="Delete" CommandArgument='<%# Eval("OrderID") %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/delete.gif" AlternateText="Delete" /> <asp:HyperLink ID="lnkEdit" runat="server" NavigateUrl='<%# "EditOrder.aspx?id=" + Eval("OrderID") %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/edit.gif" Text="Edit" ToolTip='<%# editHint %>' /> <asp:ImageButton ID="btnComplete" Visible='<%# NotCompleted(Eval("OrderStatusID")) %>' runat="server" CommandName="Complete" CommandArgument='<%# Eval("OrderID") %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/complete.gif" AlternateText="Complete" /></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="OrderID" />
        <asp:BoundColumn DataField="CustomerLastName" />
        <asp:BoundColumn DataField="OrderDate" />
        <asp:BoundColumn DataField="TotalPrice" />
        <asp:BoundColumn DataField="StatusOrderDisplayName" />
      </Columns>
    </cms:QueryDataGrid>
    <asp:Literal ID="ltlConfirmScript" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
  </form>
</body>
</html>

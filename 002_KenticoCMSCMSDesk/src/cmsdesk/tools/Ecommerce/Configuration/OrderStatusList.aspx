<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.OrderStatusList" %>
<%@ Register TagPrefix="cms" Namespace="Kentico.CMS.CMSControls" Assembly="Kentico.CMS.CMSControls" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>OrderStatusList</title>
  <script type="text/javascript">
    function ConfirmDelete() { return confirm(document.getElementById('confirmationText').value); }
  </script>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <asp:Button ID="btnNew" runat="server" />
    <asp:Label ID="lblHeader" runat="server" />
    <cms:QueryDataGrid ID="QueryDataGrid1" runat="server" AutoGenerateColumns="false" OnDeleteCommand="DeleteItem" QueryName="com.orderstatus.selectlist">
      <Columns>
        <asp:TemplateColumn><ItemTemplate><asp:ImageButton ID="btnDelete" runat="server" CommandName="Delete" CommandArgument='<%# Eval("StatusOrderID") %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/delete.gif" AlternateText="Delete" /> <asp:HyperLink ID="lnkEdit" runat="server" NavigateUrl='<%# "EditOrderStatus.aspx?id=" + Eval("StatusOrderID") %>' ImageUrl="~/cmsdesk/Design/Controls/Grid/edit.gif" Text="Edit" ToolTip='<%# editHint %>' /></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="StatusOrderDisplayName" />
        <asp:BoundColumn DataField="StatusOrderCodeName" />
        <asp:BoundColumn DataField="StatusOrderIsClosed" />
        <asp:TemplateColumn />
      </Columns>
    </cms:QueryDataGrid>
    <asp:Literal ID="ltlConfirmScript" runat="server" />
    <asp:Literal ID="ltlScript" runat="server" />
  </form>
</body>
</html>

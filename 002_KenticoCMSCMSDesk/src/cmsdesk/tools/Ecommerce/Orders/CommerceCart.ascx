<%@ Control Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.CMSDeskCommerceCart" %>
<asp:Panel ID="pnlContent" runat="server">
<asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="false" DataKeyField="OrderItemID">
      <Columns>
        <asp:BoundColumn DataField="ProductName" />
        <asp:TemplateColumn><ItemTemplate> <asp:TextBox ID="txtUnits" runat="server" Columns="4" Text='<%# Eval("Units") %>' /></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="UnitPrice" />
        <asp:BoundColumn DataField="Subtotal" />
        <asp:BoundColumn DataField="VatRate" />
        <asp:TemplateColumn><ItemTemplate> <asp:CheckBox ID="chkRemove" runat="server" /></ItemTemplate></asp:TemplateColumn>
      </Columns>
    </asp:DataGrid>
<asp:Label ID="lblShipping" runat="server" />
<asp:Label ID="lblShippingCost" runat="server" />
<asp:Panel ID="pnlVatContent" runat="server">
      <asp:Label ID="lblVat" runat="server" />
      <asp:Panel ID="pnlVatSummary" runat="server"></asp:Panel>
    </asp:Panel>
<asp:Label ID="lblRoundedAmount" runat="server" />
<asp:Label ID="lblRoundedAmountCost" runat="server" />
<asp:Label ID="lblTotal" runat="server" />
<asp:Label ID="lblTotalCost" runat="server" />
<asp:Button ID="btnRecalculate" runat="server" />
    </asp:Panel>
<asp:Label ID="lblInfo" runat="server" />

<%@ Control Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.CMSDeskCommerceAddress" %>
<asp:Label ID="lblName" runat="server" />
<asp:TextBox ID="txtName" runat="server" />
<asp:Label ID="lblPhone" runat="server" />
<asp:TextBox ID="txtPhone" runat="server" />
<asp:Label ID="lblAddress1" runat="server" />
<asp:TextBox ID="txtAddress1" runat="server" />
<asp:Label ID="lblAddress2" runat="server" />
<asp:TextBox ID="txtAddress2" runat="server" />
<asp:Label ID="lblCity" runat="server" />
<asp:TextBox ID="txtCity" runat="server" />
<asp:Label ID="lblZip" runat="server" />
<asp:TextBox ID="txtZip" runat="server" />
<asp:Label ID="lblCountry" runat="server" />
<asp:DropDownList ID="drpCountry" runat="server" />
<asp:PlaceHolder ID="pnlState" runat="server">
      <asp:Label ID="lblState" runat="server" />
      <asp:DropDownList ID="drpState" runat="server" />
    </asp:PlaceHolder>

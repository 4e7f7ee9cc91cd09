<%@ Control Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.CMS_MenuItemType" %>
<asp:DropDownList ID="drpMenuItemType" runat="server" AutoPostBack="True" />
<asp:Panel ID="pnlPageTemplate" runat="server">
      <asp:Label ID="lblPageTemplate" runat="server" />
      <asp:TextBox ID="txtPageTemplate" runat="server" />
      <input type="hidden" id="hidPageTemplateAspx" runat="server" />
      <asp:Literal ID="ltlSelectTemplate" runat="server" />
      <asp:Label ID="lblPageTitle" runat="server" />
      <asp:TextBox ID="txtPageTitle" runat="server" />
      <asp:Label ID="lblPageDescription" runat="server" />
      <asp:TextBox ID="txtPageDescription" runat="server" />
      <asp:Label ID="lblPageKeywords" runat="server" />
      <asp:TextBox ID="txtPageKeywords" runat="server" />
    </asp:Panel>
<asp:Panel ID="pnlPageURL" runat="server">
      <asp:Label ID="lblMenuItemURL" runat="server" />
      <asp:TextBox ID="txtMenuItemURL" runat="server" />
    </asp:Panel>
<asp:Panel ID="pnlJavaScript" runat="server">
      <asp:Label ID="lblMenuItemJavaScript" runat="server" />
      <asp:TextBox ID="txtMenuItemJavaScript" runat="server" />
    </asp:Panel>
<asp:Label ID="lblError" runat="server" />

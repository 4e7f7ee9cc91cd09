<%@ Control Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.TemplateWizard_Names" %>
<asp:Label ID="lblDisplayName" runat="server" />
<asp:Label ID="lblCodeName" runat="server" />
<asp:TextBox ID="txtDisplayName" runat="server" />
<asp:TextBox ID="txtCodeName" runat="server" />
<asp:Label ID="lblError" runat="server" />
<asp:Label ID="lblApplicationCodeName" runat="server" />

<%@ Control Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.TemplateWizard_Table" %>
<asp:Label ID="lblError" runat="server" />
<asp:RadioButton ID="radCustom" runat="server" />
<asp:RadioButton ID="radContainer" runat="server" />
<asp:Label ID="lblTableName" runat="server" />
<asp:Label ID="lblPKName" runat="server" />
<asp:TextBox ID="txtTableName" runat="server" />
<asp:TextBox ID="txtPKName" runat="server" />

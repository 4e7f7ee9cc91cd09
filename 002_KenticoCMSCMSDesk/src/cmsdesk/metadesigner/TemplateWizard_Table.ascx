<%@ Control Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.TemplateWizard_Table" %>
<asp:Label ID="lblError" runat="server" />
<asp:RadioButton ID="radCustom" runat="server" GroupName="TableType" Checked="True" />
<asp:RadioButton ID="radContainer" runat="server" GroupName="TableType" />
<asp:Label ID="lblTableName" runat="server" />
<asp:Label ID="lblPKName" runat="server" />
<asp:TextBox ID="txtTableName" runat="server" />
<asp:TextBox ID="txtPKName" runat="server" />

<%@ Control Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.TemplateWizard_ParentTemplates" %>
<asp:Label ID="lblSelectParentClasses" runat="server" />
<asp:ListBox ID="lstParentClasses" runat="server" SelectionMode="Multiple" />

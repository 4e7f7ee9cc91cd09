<%@ Control Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.TemplateWizard_NodeName" %>
<asp:Label ID="lblSelectField" runat="server" />
<asp:DropDownList ID="lstFields" runat="server" />
<asp:Label ID="lblUseVersioningAndWorkflow" runat="server" />
<asp:CheckBox ID="chkUseVersioning" runat="server" AutoPostBack="True" />
<asp:Label ID="lblWorkflow" runat="server" />
<asp:DropDownList ID="drpWorkflow" runat="server" />

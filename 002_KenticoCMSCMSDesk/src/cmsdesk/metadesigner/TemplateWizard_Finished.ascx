<%@ Control Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.TemplateWizard_Finished" %>
<asp:Label ID="lblIntro" runat="server" />
<asp:Label ID="lblNextSteps" runat="server" />
<asp:Literal ID="ltlScript" runat="server" />
<asp:Literal ID="ltlSteps" runat="server" />

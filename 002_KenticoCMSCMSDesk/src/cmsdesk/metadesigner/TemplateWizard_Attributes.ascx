<%@ Control Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.TemplateWizard_Attributes" %>
<%@ Register TagPrefix="uc" TagName="TemplateDesigner" Src="~/cmsdesk/metadesigner/templatedesigner.ascx" %>
<uc:TemplateDesigner ID="TemplateDesigner1" runat="server" />

<%@ Page Language="C#" AutoEventWireup="false" Inherits="Kentico.CMS.CMSDesk.TemplateWizard" %>
<%@ Register TagPrefix="uc" TagName="TemplateWizard_Attributes" Src="~/cmsdesk/metadesigner/TemplateWizard_Attributes.ascx" %>
<%@ Register TagPrefix="uc" TagName="TemplateWizard_Finished" Src="~/cmsdesk/metadesigner/TemplateWizard_Finished.ascx" %>
<%@ Register TagPrefix="uc" TagName="TemplateWizard_Names" Src="~/cmsdesk/metadesigner/TemplateWizard_Names.ascx" %>
<%@ Register TagPrefix="uc" TagName="TemplateWizard_NodeName" Src="~/cmsdesk/metadesigner/TemplateWizard_NodeName.ascx" %>
<%@ Register TagPrefix="uc" TagName="TemplateWizard_ParentTemplates" Src="~/cmsdesk/metadesigner/TemplateWizard_ParentTemplates.ascx" %>
<%@ Register TagPrefix="uc" TagName="TemplateWizard_Table" Src="~/cmsdesk/metadesigner/TemplateWizard_Table.ascx" %>
<!DOCTYPE HTML PUBLIC "-//W3C//DTD HTML 4.01 Transitional//EN">
<html>
<head>
  <title>TemplateWizard</title>
</head>
<body>
  <form id="form1" method="post" runat="server">
    <uc:TemplateWizard_Names ID="TemplateWizard_Names1" runat="server" />
    <uc:TemplateWizard_Attributes ID="TemplateWizard_Attributes1" runat="server" />
    <uc:TemplateWizard_ParentTemplates ID="TemplateWizard_ParentTemplates1" runat="server" />
    <uc:TemplateWizard_Table ID="TemplateWizard_Table1" runat="server" />
    <uc:TemplateWizard_Finished ID="TemplateWizard_Finished1" runat="server" />
    <asp:Label ID="lblErrorPermissions" runat="server" />
    <uc:TemplateWizard_NodeName ID="TemplateWizard_NodeName1" runat="server" />
    <asp:Label ID="lblHeader" runat="server" />
    <asp:Button ID="btnNext" runat="server" />
    <asp:Label ID="lblStepHeader" runat="server" />
    <asp:Label ID="lblStepDescription" runat="server" />
  </form>
</body>
</html>
